' Stand-in for the external sign-in service of a foreign domain, which can't be had here. It
' checks a login against <mail config>\ExternalAccounts.txt, one "login password" line each.

''' <summary>
''' Signs in users of domains that no post office serves.
''' </summary>
Public Class ExternalSignIn

    ''' <summary>
    ''' True where sLogin is listed with sPassword.
    ''' </summary>
    Public Shared Function Authenticate(ByVal sLogin As String, ByVal sPassword As String) As Boolean
        Dim sFile As String = GetMailConfigDirectory("") & "\ExternalAccounts.txt"
        If String.IsNullOrEmpty(sLogin) OrElse String.IsNullOrEmpty(sPassword) OrElse Not IO.File.Exists(sFile) Then
            Return False
        End If
        For Each sLine As String In IO.File.ReadAllLines(sFile)
            Dim sParts() As String = sLine.Trim().Split(" "c)
            If sParts.Length = 2 AndAlso String.Equals(sParts(0), sLogin, StringComparison.OrdinalIgnoreCase) AndAlso sParts(1) = sPassword Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
