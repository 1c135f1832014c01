Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' A client stream to the service, read with the service's own XMPPStream.
''' </summary>
Public Class XmppTestClient
    Implements IDisposable

    Public Const StreamHeader As String = "<stream:stream to='example.com' xmlns='jabber:client' xmlns:stream='http://etherx.jabber.org/streams' version='1.0'>"
    Private ReadOnly oClient As TcpClient
    Private ReadOnly oStream As XMPPStream

    Public Sub New()
        TestService.EnsureStarted()
        oClient = New TcpClient("127.0.0.1", XMPPConfig.GetClientPort()) With {.ReceiveTimeout = 10000}
        oStream = New XMPPStream(oClient)
    End Sub

    Public Sub Send(ByVal sText As String)
        oStream.SendToClient(sText, True, False)
    End Sub

    ''' <summary>
    ''' The next stanza, or stream header, that the service sent.
    ''' </summary>
    Public Function Read() As String
        Assert.NotEqual(XMPPStream.StanzaState.Closed, oStream.ReadCompleteStanza())
        Return oStream.CurrentStanza
    End Function

    ''' <summary>
    ''' The first stanza from now on that holds sText.
    ''' </summary>
    Public Function ReadUntil(ByVal sText As String) As String
        Do
            Dim sStanza As String = Read()
            If sStanza.Contains(sText) Then
                Return sStanza
            End If
        Loop
    End Function

    ''' <summary>
    ''' Sends sStanza and gives the first answer that holds sText.
    ''' </summary>
    Public Function Ask(ByVal sStanza As String, ByVal sText As String) As String
        Send(sStanza)
        Return ReadUntil(sText)
    End Function

    ''' <summary>
    ''' Opens the stream and gives the features.
    ''' </summary>
    Public Function OpenStream() As String
        Send(StreamHeader)
        Assert.Contains("<stream:stream", Read())
        Return Read()
    End Function

    Public Shared Function PlainAuth(ByVal sLogin As String, ByVal sPassword As String) As String
        Return "<auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='PLAIN'>" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(ChrW(0) & sLogin & ChrW(0) & sPassword)) & "</auth>"
    End Function

    ''' <summary>
    ''' The next SASL success or failure.
    ''' </summary>
    Public Function ReadSaslResult() As String
        Do
            Dim sAnswer As String = Read()
            If sAnswer.StartsWith("<success") OrElse sAnswer.StartsWith("<failure") Then
                Return sAnswer
            End If
        Loop
    End Function

    Public Function LoginPlain(ByVal sLogin As String, ByVal sPassword As String) As String
        Send(PlainAuth(sLogin, sPassword))
        Return ReadSaslResult()
    End Function

    ''' <summary>
    ''' The text of an element given as XML.
    ''' </summary>
    Public Shared Function TextOf(ByVal sElement As String) As String
        Return Parse(sElement).InnerText
    End Function

    Public Shared Function Parse(ByVal sElement As String) As Xml.XmlElement
        Dim oDoc As New Xml.XmlDocument
        oDoc.LoadXml(sElement)
        Return oDoc.DocumentElement
    End Function

    Public Shared Function BindRequest(ByVal sResource As String) As String
        Return "<iq type='set' id='bind1'><bind xmlns='urn:ietf:params:xml:ns:xmpp-bind'><resource>" & sResource & "</resource></bind></iq>"
    End Function

    ''' <summary>
    ''' Logs in with PLAIN, restarts the stream and binds sResource.
    ''' </summary>
    Public Shared Function Connect(ByVal sLogin As String, ByVal sPassword As String, ByVal sResource As String) As XmppTestClient
        Dim oRtn As New XmppTestClient
        oRtn.OpenStream()
        Assert.StartsWith("<success", oRtn.LoginPlain(sLogin, sPassword))
        Assert.Contains("xmpp-bind", oRtn.OpenStream())
        Assert.Contains("<jid>" & sLogin & "@example.com/" & sResource & "</jid>", oRtn.Ask(BindRequest(sResource), "<jid>"))
        Return oRtn
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oClient.Close()
    End Sub
End Class
