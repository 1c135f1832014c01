Imports System.Net
Imports System.Net.Http
Imports Xunit

''' <summary>
''' Tests in-band byte streams between two client streams and from a client to a BOSH session, where
''' the file is stored and announced as a link. It also tests the HTTP storage endpoint under
''' XMPPConfig.GetHttpPrefix with Basic credentials. oBytes is the payload for all of these, so
''' downloads can be compared byte for byte.
''' </summary>
Public Class XMPPTransferTests
    ''' <summary>
    ''' 300 bytes run 0 to 255 and then 0 to 43, so every byte value appears. With a block size of
    ''' 200 this gives two data blocks of 200 and 100 bytes.
    ''' </summary>
    Private Shared ReadOnly oBytes As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray()

    ''' <summary>
    ''' The IBB open, two data blocks and close, from sFrom to sTo.
    ''' </summary>
    Private Shared Function IBBStanzas(ByVal sFrom As String, ByVal sTo As String) As String()
        Dim sHead As String = "<iq type='set' from='" & sFrom & "' to='" & sTo & "' id='"
        ' Ids t0 to t3 let each answer be matched to its stanza, and seq counts the data blocks
        ' from 0.
        Return {sHead & "t0'><open xmlns='http://jabber.org/protocol/ibb' sid='f1' block-size='200' stanza='iq'/></iq>",
                sHead & "t1'><data xmlns='http://jabber.org/protocol/ibb' sid='f1' seq='0'>" & Convert.ToBase64String(oBytes, 0, 200) & "</data></iq>",
                sHead & "t2'><data xmlns='http://jabber.org/protocol/ibb' sid='f1' seq='1'>" & Convert.ToBase64String(oBytes, 200, 100) & "</data></iq>",
                sHead & "t3'><close xmlns='http://jabber.org/protocol/ibb' sid='f1'/></iq>"}
    End Function

    <Fact>
    Public Sub InBandFileIsForwardedToAClientStream()
        Using oRomeo As XmppTestClient = XmppTestClient.Connect("romeo", "montague", "ibb"),
              oJuliet As XmppTestClient = XmppTestClient.Connect("juliet", "capulet", "ibb")
            Dim sStanzas() As String = IBBStanzas("romeo@example.com/ibb", "juliet@example.com/ibb")
            ' Runs in lock-step: each stanza is forwarded, acknowledged by the receiver and its
            ' result read by the sender before the next is sent.
            For i As Integer = 0 To sStanzas.Length - 1
                oRomeo.Send(sStanzas(i))
                Dim oGot As Xml.XmlElement = XmppTestClient.Parse(oJuliet.ReadUntil("t" & i))
                Assert.Equal("romeo@example.com/ibb", oGot.GetAttribute("from"))
                Assert.Equal(XmppTestClient.Parse(sStanzas(i)).InnerXml, oGot.InnerXml)
                oJuliet.Send("<iq type='result' id='t" & i & "' to='romeo@example.com/ibb'/>")
                ' The result that reaches the sender is expected with double-quoted attributes,
                ' unlike the text the receiver sent, so it passes through the service
                ' re-serialized.
                Assert.Contains("type=""result""", oRomeo.ReadUntil("t" & i))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub InBandFileToBoshIsStoredAndLinked()
        ' The BOSH session is bound first so that the target resource exists when the transfer
        ' starts.
        Dim oJuliet As BoshTestClient = BoshTestClient.Connect("juliet", "capulet", "web")
        Using oRomeo As XmppTestClient = XmppTestClient.Connect("romeo", "montague", "ibbweb")
            Dim sStanzas() As String = IBBStanzas("romeo@example.com/ibbweb", "juliet@example.com/web")
            For i As Integer = 0 To sStanzas.Length - 1
                ' With a BOSH target the service itself answers each stanza with a result.
                Assert.Contains("type='result'", oRomeo.Ask(sStanzas(i), "id='t" & i & "'"))
            Next
        End Using
        ' An empty poll returns the announcement, and the URL after the prefix must serve exactly
        ' the 300 bytes sent.
        Dim sText As String = oJuliet.Post("").InnerText
        Assert.StartsWith("You received a file: ", sText)
        Assert.Equal(oBytes, BoshTestClient.Http.GetByteArrayAsync(sText.Substring("You received a file: ".Length)).Result)
    End Sub

    Private Shared Function Send(ByVal sMethod As String, ByVal sPath As String, Optional ByVal sCredentials As String = Nothing) As HttpResponseMessage
        ' Only PUT carries the payload. Credentials are "user:password" encoded in base64 as
        ' Basic.
        Dim oRequest As New HttpRequestMessage(New HttpMethod(sMethod), XMPPConfig.GetHttpPrefix() & "storage/" & sPath)
        If sMethod = "PUT" Then
            oRequest.Content = New ByteArrayContent(oBytes)
        End If
        If sCredentials IsNot Nothing Then
            oRequest.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(sCredentials)))
        End If
        Return BoshTestClient.Http.SendAsync(oRequest).Result
    End Function

    <Fact>
    Public Sub StorageStoresWithCredentialsAndRefusesTheRest()
        TestService.EnsureStarted()
        Assert.Equal(HttpStatusCode.Created, Send("PUT", "docs/a.txt", "romeo:montague").StatusCode)
        ' Reading back needs no credentials.
        Assert.Equal(oBytes, Send("GET", "docs/a.txt").Content.ReadAsByteArrayAsync().Result)
        ' A wrong password and no credentials both get 401 with a challenge header.
        For Each sCredentials As String In {"romeo:wrong", Nothing}
            Dim oResponse As HttpResponseMessage = Send("PUT", "docs/b.txt", sCredentials)
            Assert.Equal(HttpStatusCode.Unauthorized, oResponse.StatusCode)
            Assert.NotEmpty(oResponse.Headers.WwwAuthenticate)
        Next
        ' A path holding ".." is forbidden, and DELETE is forbidden even with valid credentials.
        Assert.Equal(HttpStatusCode.Forbidden, Send("PUT", "docs/a..b", "romeo:montague").StatusCode)
        Assert.Equal(HttpStatusCode.Forbidden, Send("DELETE", "docs/a.txt", "romeo:montague").StatusCode)
        Assert.Equal(HttpStatusCode.OK, Send("OPTIONS", "docs/a.txt").StatusCode)
        ' Settings are shared, so Finally restores authentication for the other tests even when
        ' the assert fails.
        XMPPConfig.Settings("UploadAuthentication") = "0"
        Try
            Assert.Equal(HttpStatusCode.Created, Send("PUT", "docs/c.txt").StatusCode)
        Finally
            XMPPConfig.Settings("UploadAuthentication") = "1"
        End Try
    End Sub
End Class
