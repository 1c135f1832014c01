Imports CylaTia.Services.XMPP.Xmpp.Client
Imports Xunit

Public Class XMPPAuthTests

    <Fact>
    Public Sub PlainLoginBindsTheResourceAndRefusesASecondAuth()
        Using oClient As XmppTestClient = XmppTestClient.Connect("romeo", "montague", "orchard")
            Assert.NotNull(XMPPStream.GetResourceStream("romeo@example.com/orchard"))
            Assert.StartsWith("<failure", oClient.LoginPlain("romeo", "montague"))
        End Using
    End Sub

    <Theory>
    <InlineData("romeo", "wrong")>
    <InlineData("romeo", "")>
    <InlineData("romeo@other.example", "montague")>
    Public Sub PlainLoginFails(ByVal sLogin As String, ByVal sPassword As String)
        Using oClient As New XmppTestClient
            oClient.OpenStream()
            Assert.StartsWith("<failure", oClient.LoginPlain(sLogin, sPassword))
        End Using
    End Sub

    <Theory>
    <InlineData("capulet", "<success")>
    <InlineData("montague", "<failure")>
    Public Sub DigestMD5Login(ByVal sPassword As String, ByVal sResult As String)
        Using oClient As New XmppTestClient
            oClient.OpenStream()
            Dim oChallenge As SaslChallenge = SaslChallenge.Parse(XmppTestClient.TextOf(oClient.Ask("<auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='DIGEST-MD5'/>", "<challenge")))
            Assert.Equal("example.com", oChallenge.Realm)
            Assert.Equal("auth", oChallenge.Qop)
            Dim oProcessor As New MD5Processor("juliet", sPassword, oChallenge.Realm, oChallenge.Nonce, "0a4f113b", oChallenge.Qop, "xmpp/example.com", Nothing)
            Dim sResponse As String = "username=""juliet"",realm=""" & oChallenge.Realm & """,nonce=""" & oChallenge.Nonce &
                """,cnonce=""0a4f113b"",nc=00000001,qop=auth,digest-uri=""xmpp/example.com"",response=" & oProcessor.GetResponse() & ",charset=utf-8"
            oClient.Send("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'>" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(sResponse)) & "</response>")
            If sResult = "<success" Then
                Dim sRspAuth As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(XmppTestClient.TextOf(oClient.ReadUntil("<challenge"))))
                Assert.Equal("rspauth=" & oProcessor.GetFinalResponse(), sRspAuth)
                oClient.Send("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'/>")
            End If
            Assert.StartsWith(sResult, oClient.ReadSaslResult())
        End Using
    End Sub

    <Fact>
    Public Sub DigestResponseMatchesTheExampleOfRfc2831()
        Dim oProcessor As New MD5Processor("chris", "secret", "elwood.innosoft.com", "OA6MG9tEQGm2hh", "OA6MHXh6VqTrRk", "auth", "imap/elwood.innosoft.com", Nothing)
        Assert.Equal("d388dad90d4bbd760a152321f2143af7", oProcessor.GetResponse())
        Assert.Equal("ea40f60335c427b5527b84dbabcdfffd", oProcessor.GetFinalResponse())
    End Sub
End Class
