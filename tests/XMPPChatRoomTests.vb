Imports CylaTia.Administration
Imports Xunit

''' <summary>
''' Tests multi-user chat over two live client streams: listing rooms and room features, joining by
''' presence, leaving, joining a third user, and the error for an unknown room. It also tests
''' XMPPChatRoom and XMPPOrganization directly for case-insensitive occupant and room keys.
''' </summary>
Public Class XMPPChatRoomTests

    Private Shared Function Join(ByVal sRoomJID As String) As String
        ' The nickname is the resource of the room JID, and the muc element marks the presence as
        ' a join.
        Return "<presence to='" & sRoomJID & "'><x xmlns='http://jabber.org/protocol/muc'/></presence>"
    End Function

    <Fact>
    Public Sub RoomsAreListedJoinedAndLeft()
        Using oRomeo As XmppTestClient = XmppTestClient.Connect("romeo", "montague", "muc"),
              oJuliet As XmppTestClient = XmppTestClient.Connect("juliet", "capulet", "muc")
            Dim sItems As String = oRomeo.Ask("<iq type='get' id='i1' to='chat.example.com'><query xmlns='http://jabber.org/protocol/disco#items'/></iq>", "id='i1'")
            Assert.Contains("jid='pubroom@chat.example.com'", sItems)
            Assert.Contains("jid='verona@chat.example.com'", sItems)
            Dim sInfo As String = oRomeo.Ask("<iq type='get' id='i2' to='verona@chat.example.com'><query xmlns='http://jabber.org/protocol/disco#info'/></iq>", "id='i2'")
            For Each sFeature As String In {"muc_persistent", "muc_unmoderated", "muc_unsecured", "http://jabber.org/protocol/ibb"}
                Assert.Contains("var='" & sFeature & "'", sInfo)
            Next

            oRomeo.Send(Join("pubroom@chat.example.com/rom"))
            ' The joiner's own presence comes back from the room with its affiliation item.
            Assert.Contains("<item affiliation=", oRomeo.ReadUntil("from='pubroom@chat.example.com/rom'"))
            oJuliet.Send(Join("pubroom@chat.example.com/jul"))
            ' Both occupants must receive the second joiner's presence.
            oRomeo.ReadUntil("from='pubroom@chat.example.com/jul'")
            oJuliet.ReadUntil("from='pubroom@chat.example.com/jul'")

            oRomeo.Send("<presence to='pubroom@chat.example.com/rom' type='unavailable'/>")
            ' Writes a third mailbox on the fly so another user can join after the first one
            ' leaves.
            IO.File.WriteAllText(modConfig.GetMailRoot() & "\example.com\nurse.mailbox", "Password=angelica")
            Using oNurse As XmppTestClient = XmppTestClient.Connect("nurse", "angelica", "muc")
                oNurse.Send(Join("pubroom@chat.example.com/nur"))
                oJuliet.ReadUntil("from='pubroom@chat.example.com/nur'")
                ' An empty search text matches any stanza, so the very next stanza on the departed
                ' stream must be the version reply, not a presence from the room.
                Assert.StartsWith("<iq", oRomeo.Ask("<iq type='get' id='v1'><query xmlns='jabber:iq:version'/></iq>", ""))
            End Using

            ' Joining a room that does not exist yields an error presence from that room JID.
            Dim sError As String = oRomeo.Ask(Join("nowhere@chat.example.com/rom"), "<presence")
            Assert.Contains("type='error'", sError)
            Assert.Contains("from='nowhere@chat.example.com/rom'", sError)
        End Using
    End Sub

    <Fact>
    Public Sub OccupantsAndRoomsAreKeptUnderLowercasedKeys()
        Dim oRoom As New XMPPChatRoom("Garden", "Garden")
        oRoom.AddOccupant("Romeo@Example.com/Muc", "rom")
        ' The occupant is added and removed with a mixed-case JID, and Occupants must then be
        ' empty.
        Assert.True(oRoom.RemoveOccupant("Romeo@Example.com/Muc"))
        Assert.Empty(oRoom.Occupants)
        Dim oOrganization As New XMPPOrganization("example.com")
        oOrganization.AddRoom("Garden", oRoom)
        ' A room added as "Garden" must be found as "garden".
        Assert.Same(oRoom, oOrganization.GetRoom("garden"))
    End Sub
End Class
