Imports CylaTia.Administration
Imports CylaTia.Services.XMPP.Xmpp.Client
Imports Xunit

''' <summary>
''' Tests SASL login on the client stream: PLAIN on a fresh and an already authenticated stream, and
''' DIGEST-MD5 against the service with correct, wrong and foreign inputs. Each test opens its own
''' XmppTestClient, whose constructor starts the service, so AddBenvolio can write into the mail
''' root. The DIGEST-MD5 cases share oNonces to check that every challenge carries a nonce not seen
''' before. A local digest calculator builds each response and checks the service's rspauth.
''' </summary>
Public Class XMPPAuthTests
    ''' <summary>
    ''' Shared so it spans all DigestMD5Login cases in the run, which makes the freshness check
    ''' compare nonces across cases.
    ''' </summary>
    Private Shared ReadOnly oNonces As New List(Of String)

    ''' <summary>
    ''' A mailbox whose password is not ASCII; the service must be started.
    ''' </summary>
    Private Shared Sub AddBenvolio()
        ' WriteAllText overwrites the file, so repeated calls from several tests leave the same
        ' single mailbox.
        IO.File.WriteAllText(modConfig.GetMailRoot() & "\example.com\benvolio.mailbox", "Password=épée")
    End Sub

    <Fact>
    Public Sub PlainLoginBindsTheResourceAndRefusesASecondAuth()
        ' Connect asserts the PLAIN success and the bind, so reaching this line means both worked.
        Using oClient As XmppTestClient = XmppTestClient.Connect("romeo", "montague", "orchard")
            Assert.NotNull(XMPPStream.GetResourceStream("romeo@example.com/orchard"))
            ' A second auth on a stream that is already authenticated is expected to fail.
            Assert.StartsWith("<failure", oClient.LoginPlain("romeo", "montague"))
            AddBenvolio()
            ' PlainAuth encodes the password as UTF-8, so this checks that a non-ASCII password
            ' matches the stored one.
            XmppTestClient.Connect("benvolio", "épée", "orchard").Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Cases cover a wrong password, an empty password and a login in a domain other than
    ''' example.com.
    ''' </summary>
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

    ''' <summary>
    ''' sNonce is the nonce that the client answers with, "" for the one that the service issued.
    ''' </summary>
    <Theory>
    <InlineData("juliet", "capulet", "", "<success")>
    <InlineData("juliet", "montague", "", "<failure")>
    <InlineData("juliet", "capulet", "0123456789", "<failure")>
    <InlineData("benvolio", "èpèe", "", "<failure")>
    Public Sub DigestMD5Login(ByVal sLogin As String, ByVal sPassword As String, ByVal sNonce As String, ByVal sResult As String)
        Using oClient As New XmppTestClient
            AddBenvolio()
            oClient.OpenStream()
            ' TextOf gives the base64 text of the challenge element, which Parse decodes into its
            ' fields.
            Dim oChallenge As SaslChallenge = SaslChallenge.Parse(XmppTestClient.TextOf(oClient.Ask("<auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='DIGEST-MD5'/>", "<challenge")))
            Assert.Equal("example.com", oChallenge.Realm)
            Assert.Equal("auth", oChallenge.Qop)
            Assert.DoesNotContain(oChallenge.Nonce, oNonces)
            oNonces.Add(oChallenge.Nonce)
            ' The "0123456789" case answers with a nonce the service never issued, which must fail
            ' even with the right password.
            If sNonce = "" Then
                sNonce = oChallenge.Nonce
            End If
            ' The cnonce and digest-uri here must match those written into the response below, or
            ' the service's recomputed digest will differ.
            Dim oProcessor As New MD5Processor(sLogin, sPassword, oChallenge.Realm, sNonce, "0a4f113b", oChallenge.Qop, "xmpp/example.com", Nothing)
            Dim sResponse As String = "username=""" & sLogin & """,realm=""" & oChallenge.Realm & """,nonce=""" & sNonce &
                """,cnonce=""0a4f113b"",nc=00000001,qop=auth,digest-uri=""xmpp/example.com"",response=" & oProcessor.GetResponse() & ",charset=utf-8"
            ' The "èpèe" case differs from the stored "épée" only in accents, so its failure shows
            ' the digest covers the exact characters.
            oClient.Send("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'>" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(sResponse)) & "</response>")
            ' On success the service first sends a challenge holding rspauth, and the client must
            ' acknowledge it with an empty response before the success arrives.
            If sResult = "<success" Then
                Dim sRspAuth As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(XmppTestClient.TextOf(oClient.ReadUntil("<challenge"))))
                Assert.Equal("rspauth=" & oProcessor.GetFinalResponse(), sRspAuth)
                oClient.Send("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'/>")
            End If
            ' ReadSaslResult skips any other stanza until a success or failure arrives.
            Assert.StartsWith(sResult, oClient.ReadSaslResult())
        End Using
    End Sub

    <Fact>
    Public Sub DigestChallengeIsReadAndResponseMatchesTheExampleOfRfc2831()
        ' The challenge is base64-encoded as the service sends it and includes a space after a
        ' comma and unquoted values, which the parser must tolerate.
        Dim oChallenge As SaslChallenge = SaslChallenge.Parse(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(
            "realm=""elwood.innosoft.com"",nonce=""OA6MG9tEQGm2hh=="",qop=""auth,auth-int"", algorithm=md5-sess,charset=utf-8,stale=true")))
        Assert.Equal("OA6MG9tEQGm2hh==", oChallenge.Nonce)
        Assert.Equal("auth,auth-int", oChallenge.Qop)
        Assert.Equal("md5-sess", oChallenge.Algorithm)
        ' Fixed inputs with known expected hex digests check the calculator apart from the
        ' service.
        Dim oProcessor As New MD5Processor("chris", "secret", "elwood.innosoft.com", "OA6MG9tEQGm2hh", "OA6MHXh6VqTrRk", "auth", "imap/elwood.innosoft.com", Nothing)
        Assert.Equal("d388dad90d4bbd760a152321f2143af7", oProcessor.GetResponse())
        Assert.Equal("ea40f60335c427b5527b84dbabcdfffd", oProcessor.GetFinalResponse())
    End Sub
End Class
