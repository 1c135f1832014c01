Imports CylaTia.Administration
Imports Xunit

''' <summary>
''' Tests login over the BOSH HTTP binding through BoshTestClient: a bound session stream, PLAIN
''' failures, prebind session files matched by SID and RID, mailbox tokens that expire, and foreign
''' users. xUnit builds a new instance per test, so the constructor starts the service before each
''' one.
''' </summary>
Public Class XMPPBOSHTests

    Public Sub New()
        TestService.EnsureStarted()
    End Sub

    ''' <summary>
    ''' An empty post first creates the session when there is no Sid yet. The second post carries
    ''' the PLAIN auth with the given rid, and the local name of the body's first child ("success"
    ''' or "failure") is the result.
    ''' </summary>
    Private Shared Function SaslResult(ByVal oClient As BoshTestClient, ByVal sLogin As String, ByVal sPassword As String, Optional ByVal sRid As String = "1") As String
        If oClient.Sid Is Nothing Then
            oClient.Post("")
        End If
        Return oClient.Post(XmppTestClient.PlainAuth(sLogin, sPassword), " rid='" & sRid & "'").FirstChild.LocalName
    End Function

    <Fact>
    Public Sub PlainLoginOverBoshBindsTheSessionStream()
        BoshTestClient.Connect("romeo", "montague", "bosh")
        Dim oStream As XMPPStream = XMPPStream.GetResourceStream("romeo@example.com/bosh")
        ' A stream bound over BOSH is expected to have this flag set.
        Assert.True(oStream.bActAsSurrogateForDiscoveryResult)
        Assert.Equal("failure", SaslResult(New BoshTestClient, "romeo", "wrong"))
        ' Auth posted on a client with no session must fail even with the right password.
        Assert.Contains("<failure", New BoshTestClient().Post(XmppTestClient.PlainAuth("romeo", "montague")).InnerXml)
    End Sub

    <Theory>
    <InlineData("7", "success")>
    <InlineData("8", "failure")>
    Public Sub PreBindSessionFileLogsInBySessionAndRid(ByVal sRid As String, ByVal sResult As String)
        ' The SID comes from the RID so each case writes its own file.
        Dim sSid As String = "prebind" & sRid
        Dim sFolder As String = modConfig.GetMailConfigDirectory("") & "\Auth\Chat\Sessions"
        IO.Directory.CreateDirectory(sFolder)
        ' The file always records rid 7, so the "7" case succeeds and the "8" case fails: both SID
        ' and RID must match. The password sent is ignored here.
        IO.File.WriteAllText(sFolder & "\" & sSid & ".xml", "<session><credentials><credential type='pre' sid='" & sSid &
            "' rid='7' mailbox='romeo' postoffice='example.com' jid='romeo@example.com'/></credentials></session>")
        Assert.Equal(sResult, SaslResult(New BoshTestClient(sSid), "romeo@example.com", "null", sRid))
    End Sub

    ''' <summary>
    ''' The mailbox token holds no RID: its SID and its age decide.
    ''' </summary>
    <Theory>
    <InlineData(3700, "token3700", "failure", "")>
    <InlineData(60, "token60", "success", "token60")>
    <InlineData(60, "other60", "failure", "token60")>
    Public Sub MailboxTokenLogsInItsSessionUntilItExpires(ByVal iAge As Integer, ByVal sSid As String, ByVal sResult As String, ByVal sLeft As String)
        Dim oMailbox As New Mailbox With {.MailboxName = "romeo", .Postoffice = "example.com"}
        oMailbox.SetMailboxStringValue("XMPPValidationSID", "token" & iAge)
        ' The stored time is Unix seconds minus iAge, so the token is 60 or 3700 seconds old; the
        ' first is accepted and the second is expired.
        oMailbox.SetMailboxStringValue("XMPPValidationTime", CStr(CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds) - iAge))
        Assert.Equal(sResult, SaslResult(New BoshTestClient(sSid), "romeo@example.com", "null", "7"))
        ' The expired case expects an empty value rather than "unset", so the token is blanked. A
        ' mismatched SID leaves it in place.
        Assert.Equal(sLeft, oMailbox.GetMailboxStringValue("XMPPValidationSID", "unset", True))
    End Sub

    <Fact>
    Public Sub ForeignUserLogsInOnlyOverBoshAndOnlyWhenListed()
        BoshTestClient.Connect("tybalt@other.example", "princeofcats", "street")
        ' The same password is refused for a different foreign user, so acceptance depends on the
        ' user, not on the password alone.
        Assert.Equal("failure", SaslResult(New BoshTestClient, "mercutio@other.example", "princeofcats"))
        Using oClient As New XmppTestClient
            oClient.OpenStream()
            ' The user accepted over BOSH is refused on a plain client stream.
            Assert.StartsWith("<failure", oClient.LoginPlain("tybalt@other.example", "princeofcats"))
        End Using
    End Sub
End Class
