Imports System.Net
Imports System.Xml

''' <summary>
''' A BOSH session (XEP-0124/0206) by sid, with its own stream, and the handling of POSTs to the
''' HTTP prefix /http-bind/. Each answer comes at once with what the stream kept since the last.
''' </summary>
Public Class XMPPBOSH
    Public Enum BOSHAuthResult
        Failure
        LocalUser
        ForeignUser
    End Enum

    Public Enum AuthenticationMethods
        SASL
    End Enum

    Private Shared ReadOnly Sessions As New Dictionary(Of String, XMPPBOSH)
    Public SessionId As String
    ''' <summary>
    ''' The page that opened the session (Referer header), else the session's first request URL.
    ''' </summary>
    Public Referrer As String
    Public oXMPPStream As XMPPStream

    Public Shared Function GetSession(ByVal sSid As String) As XMPPBOSH
        Dim oRtn As XMPPBOSH = Nothing
        SyncLock Sessions
            Sessions.TryGetValue(If(sSid, ""), oRtn)
        End SyncLock
        Return oRtn
    End Function

    ''' <summary>
    ''' The URL of a stored file on /http-bind/storage/ of the referrer's host.
    ''' </summary>
    Public Shared Function GetStorageURL(ByVal sReferrer As String, ByVal sTargetPath As String, ByVal sFileName As String) As String
        Return New Uri(sReferrer).GetLeftPart(UriPartial.Authority) & "/http-bind/storage/" & Uri.EscapeDataString(sTargetPath) & "/" & Uri.EscapeDataString(sFileName)
    End Function

    ''' <summary>
    ''' A body without sid, or with a sid that the service does not hold yet, starts a session;
    ''' the body's stanzas go to the session's XMPPRequest.
    ''' </summary>
    Public Shared Sub ProcessRequest(ByVal oContext As HttpListenerContext)
        Dim oDoc As New XmlDocument With {.XmlResolver = Nothing}
        Using oReader As New IO.StreamReader(oContext.Request.InputStream, Text.Encoding.UTF8)
            oDoc.LoadXml(oReader.ReadToEnd())
        End Using
        Dim oBody As XmlElement = oDoc.DocumentElement
        Dim sSid As String = XMPPRequest.GetAttribute(oBody, "sid")
        Dim sSessionAttributes As String = ""
        Dim oBOSH As XMPPBOSH = GetSession(sSid)
        Dim bNewSession As Boolean = oBOSH Is Nothing
        If bNewSession Then
            oBOSH = New XMPPBOSH With {.SessionId = If(sSid = "", Guid.NewGuid().ToString("N"), sSid),
                .Referrer = If(oContext.Request.UrlReferrer, oContext.Request.Url).ToString()}
            oBOSH.oXMPPStream = New XMPPStream(oBOSH) With {.Domain = XMPPRequest.GetAttribute(oBody, "to").ToLower()}
            SyncLock Sessions
                Sessions(oBOSH.SessionId) = oBOSH
            End SyncLock
        End If

        Dim oRequest As New XMPPBOSHRequest With {.RequestId = XMPPRequest.GetAttribute(oBody, "rid"), .BOSHRequest = New XMPPRequest(oBOSH.oXMPPStream, True)}
        If bNewSession Then
            sSessionAttributes = " wait='60' requests='2' hold='1' ver='1.6' xmpp:version='1.0'" & XMPPStream.WriteXMLAttribute("from", oRequest.BOSHRequest.GetDomainName())
        End If
        If sSid = "" OrElse XMPPRequest.GetAttribute(oBody, "xmpp:restart") = "true" Then
            oBOSH.oXMPPStream.SendToClient(oRequest.BOSHRequest.GetStreamFeatures(), True, True)
        End If
        For Each oStanza As XmlElement In oBody.ChildNodes.OfType(Of XmlElement)().ToList()
            oRequest.BOSHRequest.ProcessStanza(oStanza)
        Next
        XMPPService.WriteResponse(oContext.Response, "<body xmlns='http://jabber.org/protocol/httpbind' xmlns:xmpp='urn:xmpp:xbosh' xmlns:stream='http://etherx.jabber.org/streams'" &
            XMPPStream.WriteXMLAttribute("sid", oBOSH.SessionId) & sSessionAttributes & ">" & oBOSH.oXMPPStream.TakeOutput() & "</body>",
            "text/xml; charset=utf-8", Nothing, Nothing)
    End Sub
End Class
