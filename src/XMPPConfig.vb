''' <summary>
''' The service's settings, read once from the program's App.config.
''' </summary>
Public Class XMPPConfig

    Public Shared ReadOnly Settings As New Specialized.NameValueCollection(Configuration.ConfigurationManager.AppSettings)

    ''' <summary>
    ''' True when the setting "AllowRTP" is on (0 by default).
    ''' </summary>
    Public Shared ReadOnly AllowRTP As New Lazy(Of Boolean)(Function() AllowFeature("AllowRTP", 0))

    Public Shared Function GetSetting(ByVal sName As String, ByVal sDefault As String) As String
        Dim sRtn As String = Settings(sName)
        If String.IsNullOrEmpty(sRtn) Then
            sRtn = sDefault
        End If
        Return sRtn
    End Function

    Public Shared Function GetDefaultDomainName() As String
        Return GetSetting("Domain", "localhost").ToLower()
    End Function

    Public Shared Function GetClientPort() As Integer
        Return CInt(GetSetting("ClientPort", "5222"))
    End Function

    ''' <summary>
    ''' The HTTP prefix that ends in /http-bind/: BOSH, with storage under it.
    ''' </summary>
    Public Shared Function GetHttpPrefix() As String
        Return GetSetting("HttpPrefix", "http://127.0.0.1:5280/http-bind/")
    End Function

    ''' <summary>
    ''' The JID of a service of the stream's domain, such as chat.example.com.
    ''' </summary>
    Public Shared Function GetServiceJID(ByVal oXMPPStream As XMPPStream, ByVal sService As String) As String
        Dim sDomain As String = ""
        If oXMPPStream IsNot Nothing Then
            sDomain = oXMPPStream.Domain
        End If
        If String.IsNullOrEmpty(sDomain) Then
            sDomain = GetDefaultDomainName()
        End If
        Return sService & "." & sDomain
    End Function

    ''' <summary>
    ''' True when the setting sName, else iDefault, is not 0.
    ''' </summary>
    Public Shared Function AllowFeature(ByVal sName As String, ByVal iDefault As Integer) As Boolean
        Return CInt(GetSetting(sName, CStr(iDefault))) <> 0
    End Function

    ''' <summary>
    ''' 0 lets HTTP storage uploads in without credentials.
    ''' </summary>
    Public Shared Function GetUploadAuthentication() As Integer
        Return CInt(GetSetting("UploadAuthentication", "1"))
    End Function
End Class
