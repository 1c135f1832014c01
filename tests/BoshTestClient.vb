Imports System.Net.Http
Imports System.Xml
Imports Xunit

''' <summary>
''' A BOSH session with the service over HTTP.
''' </summary>
Public Class BoshTestClient
    Public Shared ReadOnly Http As New HttpClient
    Public Sid As String

    Public Sub New(Optional ByVal sSid As String = Nothing)
        TestService.EnsureStarted()
        Sid = sSid
    End Sub

    ''' <summary>
    ''' Posts a body holding sStanzas (a new session while Sid is Nothing) and gives the answer.
    ''' </summary>
    Public Function Post(ByVal sStanzas As String, Optional ByVal sAttributes As String = " rid='1'") As XmlElement
        Dim sBody As String = "<body xmlns='http://jabber.org/protocol/httpbind' xmlns:xmpp='urn:xmpp:xbosh'" &
            If(Sid Is Nothing, " to='example.com'", " sid='" & Sid & "'") & sAttributes & ">" & sStanzas & "</body>"
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(Http.PostAsync(XMPPConfig.GetHttpPrefix(), New StringContent(sBody)).Result.Content.ReadAsStringAsync().Result)
        Sid = oDoc.DocumentElement.GetAttribute("sid")
        Return oDoc.DocumentElement
    End Function

    ''' <summary>
    ''' Creates a session, logs in with PLAIN, restarts and binds sResource.
    ''' </summary>
    Public Shared Function Connect(ByVal sLogin As String, ByVal sPassword As String, ByVal sResource As String) As BoshTestClient
        Dim oRtn As New BoshTestClient
        Assert.Contains("<mechanism>PLAIN</mechanism>", oRtn.Post("").InnerXml)
        Assert.Equal("success", oRtn.Post(XmppTestClient.PlainAuth(sLogin, sPassword)).FirstChild.LocalName)
        Assert.Contains("xmpp-bind", oRtn.Post("", " rid='2' xmpp:restart='true'").InnerXml)
        Assert.Contains("<jid>" & sLogin & If(sLogin.Contains("@"), "", "@example.com") & "/" & sResource & "</jid>", oRtn.Post(XmppTestClient.BindRequest(sResource)).InnerXml)
        Return oRtn
    End Function
End Class
