' Stand-in for the mail server's administration library (CylaTia.Administration), which can't
' be had here. A group is the file <mail root>\<post office>\<group>.group, its members one per
' line.

''' <summary>
''' A group of mailboxes of a post office.
''' </summary>
Public Class Group
    Public GroupName As String

    ''' <summary>
    ''' The groups of sPostoffice whose names start with sFilter ("" for all). This stand-in has
    ''' one page of results, so iPage is not used.
    ''' </summary>
    Public Shared Function ListGroups(ByVal sPostoffice As String, ByVal sFilter As String, ByVal iPage As Integer) As List(Of Group)
        Dim oRtn As New List(Of Group)
        Dim sFolder As String = GetMailRoot() & "\" & sPostoffice
        If IO.Directory.Exists(sFolder) Then
            For Each sFile As String In IO.Directory.GetFiles(sFolder, "*.group").OrderBy(Function(s) s)
                Dim sName As String = IO.Path.GetFileNameWithoutExtension(sFile)
                If sName.StartsWith(If(sFilter, ""), StringComparison.OrdinalIgnoreCase) Then
                    oRtn.Add(New Group With {.GroupName = sName})
                End If
            Next
        End If
        Return oRtn
    End Function
End Class
