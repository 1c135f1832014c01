' Stand-in for the mail server's administration library (CylaTia.Administration), which can't
' be had here. A mailbox is the file <mail root>\<post office>\<mailbox>.mailbox, one
' Name=Value line per named value (the password is the value Password).

''' <summary>
''' A mailbox of a post office, with its named values.
''' </summary>
Public Class Mailbox
    Public MailboxName As String
    Public Postoffice As String

    Private Shared ReadOnly oFileLock As New Object

    Private Function GetFileName() As String
        Return GetMailRoot() & "\" & Postoffice & "\" & MailboxName & ".mailbox"
    End Function

    Private Function ReadValues() As Dictionary(Of String, String)
        Dim oValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If IO.File.Exists(GetFileName()) Then
            For Each sLine As String In IO.File.ReadAllLines(GetFileName())
                Dim iPos As Integer = sLine.IndexOf("="c)
                If iPos > 0 Then
                    oValues(sLine.Substring(0, iPos).Trim()) = sLine.Substring(iPos + 1)
                End If
            Next
        End If
        Return oValues
    End Function

    ''' <summary>
    ''' The value stored under sName, or sDefault. The file is read on each call, so bRefresh
    ''' changes nothing here.
    ''' </summary>
    Public Function GetMailboxStringValue(ByVal sName As String, ByVal sDefault As String, ByVal bRefresh As Boolean) As String
        Dim sRtn As String = Nothing
        SyncLock oFileLock
            If Not ReadValues().TryGetValue(sName, sRtn) Then
                sRtn = sDefault
            End If
        End SyncLock
        Return sRtn
    End Function

    Public Function SetMailboxStringValue(ByVal sName As String, ByVal sValue As String) As Boolean
        SyncLock oFileLock
            Dim oValues As Dictionary(Of String, String) = ReadValues()
            oValues(sName) = sValue
            IO.File.WriteAllLines(GetFileName(), oValues.Select(Function(oPair) oPair.Key & "=" & oPair.Value).ToArray())
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' The mailboxes of sPostoffice by name, at most iMax of them unless iMax is negative; an
    ''' empty list where no such post office is.
    ''' </summary>
    Public Shared Function ListMailboxes(ByVal sPostoffice As String, ByVal iMax As Integer) As List(Of Mailbox)
        Dim oRtn As New List(Of Mailbox)
        Dim sFolder As String = GetMailRoot() & "\" & sPostoffice
        If Not String.IsNullOrEmpty(sPostoffice) AndAlso IO.Directory.Exists(sFolder) Then
            For Each sFile As String In IO.Directory.GetFiles(sFolder, "*.mailbox").OrderBy(Function(s) s)
                If iMax >= 0 AndAlso oRtn.Count >= iMax Then
                    Exit For
                End If
                oRtn.Add(New Mailbox With {.MailboxName = IO.Path.GetFileNameWithoutExtension(sFile), .Postoffice = sPostoffice})
            Next
        End If
        Return oRtn
    End Function
End Class
