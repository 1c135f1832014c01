Imports System.Xml
Imports Xunit

''' <summary>
''' These tests share one running service and one copied mail store, and they log in as the sample
''' users romeo and juliet.
''' </summary>
Public Class XMPPArchiveTests

    ''' <summary>
    ''' Romeo's archive query with juliet: the forwarded messages, then the fin IQ.
    ''' </summary>
    Private Shared Function Query(ByVal oClient As XmppTestClient, ByVal sSet As String, Optional ByVal sStart As String = "") As List(Of XmlElement)
        Dim oRtn As New List(Of XmlElement)
        ' The form always filters on juliet. The start field is added only when sStart is given,
        ' and sSet is placed after the form inside the query.
        oClient.Send("<iq type='set' id='q1'><query xmlns='urn:xmpp:mam:2' queryid='f27'><x xmlns='jabber:x:data' type='submit'>" &
            "<field var='FORM_TYPE' type='hidden'><value>urn:xmpp:mam:2</value></field><field var='with'><value>juliet@example.com</value></field>" &
            If(sStart = "", "", "<field var='start'><value>" & sStart & "</value></field>") & "</x>" & sSet & "</query></iq>")
        ' Result messages arrive before the fin iq, so the list holds the forwarded message of
        ' each result and ends with the iq.
        Do
            Dim oStanza As XmlElement = XmppTestClient.Parse(oClient.Read())
            If oStanza.LocalName = "iq" Then
                oRtn.Add(oStanza)
                Return oRtn
            End If
            oRtn.Add(CType(oStanza.SelectSingleNode("//*[local-name()='forwarded']/*[local-name()='message']"), XmlElement))
        Loop
    End Function

    Private Shared Function Fin(ByVal oResults As List(Of XmlElement), ByVal sName As String) As String
        ' The leading "//" searches the whole document that the fin iq was parsed into, not only
        ' its children.
        Return oResults.Last().SelectSingleNode("//*[local-name()='" & sName & "']").InnerText
    End Function

    <Fact>
    Public Sub MessagesAreDeliveredArchivedAndQueriedByPage()
        Using oRomeo As XmppTestClient = XmppTestClient.Connect("romeo", "montague", "orchard"),
              oJuliet As XmppTestClient = XmppTestClient.Connect("juliet", "capulet", "balcony")
            ' The second body holds markup characters and quotes. It goes through FilterBody
            ' before being put into the XML, and the receiver's InnerText must equal the raw text.
            Dim sBodies() As String = {"one", "<b> & ""q""", "three", "four"}
            For i As Integer = 0 To 2
                oRomeo.Send("<message to='juliet@example.com/balcony' type='chat'><body>" & XMPPMessage.FilterBody(sBodies(i)) & "</body></message>")
                Dim oGot As XmlElement = XmppTestClient.Parse(oJuliet.ReadUntil("<message"))
                Assert.Equal("romeo@example.com/orchard", oGot.GetAttribute("from"))
                Assert.Equal(sBodies(i), oGot.InnerText)
            Next
            oJuliet.Send("<message to='romeo@example.com' type='chat'><body>four</body></message>")
            ' Reading romeo's copy here means the reads in Query start at the archive results.
            oRomeo.ReadUntil("<message")

            Dim oAll As List(Of XmlElement) = Query(oRomeo, "")
            ' Five entries are the four messages plus the fin iq, whose count is "4".
            Assert.Equal(5, oAll.Count)
            Assert.Equal(sBodies, oAll.Take(4).Select(Function(o) o.InnerText))
            ' Romeo's sent message is archived with his bare JID as sender and juliet's full JID
            ' as recipient.
            Assert.Equal("romeo@example.com", oAll(0).GetAttribute("from"))
            Assert.Equal("juliet@example.com/balcony", oAll(0).GetAttribute("to"))
            Assert.Equal("juliet@example.com/balcony", oAll(3).GetAttribute("from"))
            Assert.Equal("romeo@example.com", oAll(3).GetAttribute("to"))
            Assert.Equal("4", Fin(oAll, "count"))

            ' With max 2, the first page gives "one" and the second body. Its last id, passed as
            ' after, gives the remaining two. Take(Count - 1) drops the fin iq.
            Dim oPage As List(Of XmlElement) = Query(oRomeo, "<set xmlns='http://jabber.org/protocol/rsm'><max>2</max></set>")
            Assert.Equal({"one", sBodies(1)}, oPage.Take(oPage.Count - 1).Select(Function(o) o.InnerText))
            oPage = Query(oRomeo, "<set xmlns='http://jabber.org/protocol/rsm'><max>2</max><after>" & Fin(oPage, "last") & "</after></set>")
            Assert.Equal({"three", "four"}, oPage.Take(oPage.Count - 1).Select(Function(o) o.InnerText))

            ' A start one minute in the future matches nothing, so only the fin iq comes back,
            ' with count 0.
            Dim oNone As List(Of XmlElement) = Query(oRomeo, "", Date.UtcNow.AddMinutes(1).ToString("yyyy-MM-ddTHH:mm:ssZ"))
            Assert.Single(oNone)
            Assert.Equal("0", Fin(oNone, "count"))
        End Using
    End Sub

    <Fact>
    Public Sub DiscoListsTheArchiveGetGivesTheFormAndPrefsAreNotImplemented()
        Using oRomeo As XmppTestClient = XmppTestClient.Connect("romeo", "montague", "disco")
            ' A get returns the form with its with field, disco#info on the domain lists the mam:2
            ' feature, and a prefs set is answered with a feature-not-implemented error.
            Assert.Contains("var='with'", oRomeo.Ask("<iq type='get' id='f1'><query xmlns='urn:xmpp:mam:2'/></iq>", "id='f1'"))
            Assert.Contains("var='urn:xmpp:mam:2'", oRomeo.Ask("<iq type='get' id='d1' to='example.com'><query xmlns='http://jabber.org/protocol/disco#info'/></iq>", "id='d1'"))
            Dim sPrefs As String = oRomeo.Ask("<iq type='set' id='p1'><query xmlns='urn:xmpp:mam:2'><prefs default='roster'/></query></iq>", "id='p1'")
            Assert.Contains("type='error'", sPrefs)
            Assert.Contains("<feature-not-implemented", sPrefs)
        End Using
    End Sub
End Class
