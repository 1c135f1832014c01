Imports Xunit

''' <summary>
''' Checks the opening of a raw client stream: the header names the domain, the features offer PLAIN
''' and DIGEST-MD5, and an iq that the unauthenticated stream cannot serve gets an error echoing its
''' id.
''' </summary>
Public Class XMPPServiceTests

    <Fact>
    Public Sub ClientStreamGetsHeaderFeaturesAndErrorForUnknownIq()
        Using oClient As New XmppTestClient
            oClient.Send(XmppTestClient.StreamHeader)
            Assert.Contains("from='example.com'", oClient.Read())
            Dim sFeatures As String = oClient.Read()
            Assert.Contains("<mechanism>PLAIN</mechanism>", sFeatures)
            Assert.Contains("<mechanism>DIGEST-MD5</mechanism>", sFeatures)
            Dim sAnswer As String = oClient.Ask("<iq type='get' id='v1'><query xmlns='jabber:iq:version'/></iq>", "<iq")
            Assert.Contains("type='error'", sAnswer)
            Assert.Contains("id='v1'", sAnswer)
        End Using
    End Sub
End Class
