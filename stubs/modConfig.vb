' Stand-in for the mail server's administration library (CylaTia.Administration), which can't
' be had here. The mail root and the mail config directory come from the program's App.config.

''' <summary>
''' Where the mail store lies: settings MailRoot and MailConfigDirectory, relative to the
''' program's folder unless they are rooted.
''' </summary>
Public Module modConfig

    ''' <summary>
    ''' The folder that holds one folder per post office.
    ''' </summary>
    Public Function GetMailRoot() As String
        Return GetSettingPath("MailRoot")
    End Function

    ''' <summary>
    ''' The mail server's configuration folder, or the folder of sPostoffice within it.
    ''' </summary>
    Public Function GetMailConfigDirectory(ByVal sPostoffice As String) As String
        Dim sRtn As String = GetSettingPath("MailConfigDirectory")
        If Not String.IsNullOrEmpty(sPostoffice) Then
            sRtn &= "\" & sPostoffice
        End If
        Return sRtn
    End Function

    Private Function GetSettingPath(ByVal sName As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Configuration.ConfigurationManager.AppSettings(sName))
    End Function
End Module
