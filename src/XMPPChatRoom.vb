Imports System.Xml
Imports ARPDev.Core.Helper
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' A chat room with its occupants, its room type and the features it advertises for that type.
''' </summary>
<Xml.Serialization.XmlRoot("item", ElementName:="item", Namespace:="jabber:iq:roster", DataType:="string", IsNullable:=True)>
Public Class XMPPChatRoom
    '' For Separation and reference in the persistence (XML:database) so we set them correctly
    Public Enum RoomTypes As Integer
        HiddenRoom 'Not Public
        MembersOnlyRoom ' Only members can see
        ModeratedRoom ' Only certain can talk
        NonAnonRoom ' Indicates room's anonymity level
        OpenRoom ' Can't discover their full JID 
        PasswordProtectedRoom
        PersistentRoom ' Persist after all occupant leave
        PublicRoom '	Publicly listed
        SemiAnonRoom ' All can discover their full JID
        TemporaryRoom ' Will be destroyed if all occupants leave
        UnmoderatedRoom ' Any can talk
        UnsecuredRoom ' Can security be made even less
    End Enum
    '' See: http://xmpp.org/extensions/xep-0045.html#roomconfig

    Public Enum MemberRoles
        None
        Moderator
        Participant
        Visitor
    End Enum


    ''' <summary>
    '''  A chat room. All occupants get messages sent to the room and may send messages
    '''  from the room, as well as to the room. Room occupants may also attempt to
    '''  send private messages to each other. This is encouraged, but not required
    ''' </summary>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlAttribute(AttributeName:="node")>
    Public Node As String '' Only lowercase, this is the unique ID of the room
    <Xml.Serialization.XmlAttribute(AttributeName:="name")>
    Public Label As String '' This IS how it is displayed in clients via Rosters

    ''' <summary>
    ''' Keys are lowercased occupant JIDs, as stored by AddOccupant.
    ''' </summary>
    Public Occupants As New Dictionary(Of String, XMPPChatRoomOccupant)
    <Xml.Serialization.XmlIgnore()>
    Public RoomType As RoomTypes
    Public Features As New XMPPFeatureList

    Public Function AllowSubscriptions() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' For node "team", service "chatservice" and alias "nick" this gives
    ''' "team@chatservice/nick".
    ''' </summary>
    Public Function OccupantRoomJID(ByVal sServiceName As String, ByVal OccupantAlias As String) As String
        '' Room@Service.Domain.com/OccupantAlias   ROOMNAME@SERVICENAME/NICKNAME
        Return Node & "@" & sServiceName & "/" & OccupantAlias
    End Function
    Public Function OccupantRoomJID(ByVal oXMPPStream As XMPPStream, ByVal OccupantAlias As String) As String
        Return OccupantRoomJID(XMPPConfig.GetServiceJID(oXMPPStream, "chat"), OccupantAlias)
    End Function
    Public Function AddOccupantByPresence(ByVal sOccupantJID As String, ByVal sRoomAliasJID As String) As XMPPChatRoomOccupant
        '' Add an Occupant using a Presence Occupant ROOMJID (resource is alias)
        '' such as "chatroom@server.mydomain.com/chatroomalias"
        '' If no 'chatroomalias' exists, then use the Occupant JID node 
        Dim oRtn As XMPPChatRoomOccupant = Nothing
        ' A room JID without a resource falls back to the node of the occupant's own JID, so a
        ' bare join still gets an alias.
        Dim oOccupantJID As XMPPJID = XMPPJID.NewJID(sRoomAliasJID)
        If String.IsNullOrEmpty(oOccupantJID.Resource) Then
            Dim oUserJID As XMPPJID = XMPPJID.NewJID(sOccupantJID)
            oOccupantJID.Resource = oUserJID.Node
        End If
        '' The Resource node is the 'alias'
        oRtn = AddOccupant(sOccupantJID, oOccupantJID.Resource)

        Return oRtn
    End Function
    Public Function AddOccupant(ByVal sOccupantJID As String, ByVal sAlias As String) As XMPPChatRoomOccupant
        Dim oRtn As XMPPChatRoomOccupant
        '' Add a new Occupant 
        '' Adding requires some detail and may differ from profile to profile
        '' But generally Anonymous or Visitor rights first and then elevate (AsseignRole)

        Dim oRoomOccupant As New XMPPChatRoomOccupant(sOccupantJID, sAlias)
        Try
            ' The key is lowercased, so the same JID in different case maps to one occupant.
            sOccupantJID = sOccupantJID.ToLower
            Try
                ' On a duplicate key Add throws and the occupant already stored is returned
                ' instead, so a repeated join keeps its first alias and the new object is
                ' dropped.
                Occupants.Add(sOccupantJID, oRoomOccupant)
            Catch ex As System.Exception
                Occupants.TryGetValue(sOccupantJID, oRoomOccupant)
            End Try
            oRtn = oRoomOccupant '' So we can set OccupantID
        Catch ex As System.Exception
            ' Reached when sOccupantJID is Nothing and ToLower throws; callers get Nothing
            ' rather than an exception.
            oRtn = Nothing
        End Try

        Return oRtn
    End Function
    Public Function RemoveOccupant(ByVal sOccupantJID As String) As Boolean
        '' Remove an Occupant from the Room
        Dim oRtn As Boolean
        Try
            ' The key is lowercased, as AddOccupant stores it. Dictionary.Remove does not throw on
            ' a missing key, so True is also returned when nothing was removed; False comes only
            ' from an exception, such as a Nothing key.
            Occupants.Remove(sOccupantJID.ToLower)
            oRtn = True
        Catch ex As System.Exception
            oRtn = False
        End Try
        Return oRtn
    End Function

    '' 5.5.1.1. Occupant Entering a Room 
    Public Function WriteOccupantPresence(ByRef oOccupant As XMPPChatRoomOccupant, ByVal sFrom As String, ByVal sTo As String) As String
        Dim Rtn As String = ""
        Rtn = "<presence"
        Rtn &= XMPPStream.WriteXMLAttribute("from", sFrom)
        ' A new GUID per stanza gives each presence its own id.
        Rtn &= XMPPStream.WriteXMLAttribute("id", System.Guid.NewGuid.ToString())
        Rtn &= XMPPStream.WriteXMLAttribute("to", sTo)
        Rtn &= ">"

        ' The muc#user extension carries the occupant's affiliation and role to the recipient.
        Rtn &= "<x xmlns='http://jabber.org/protocol/muc#user'>"
        Rtn &= "<item affiliation='" & oOccupant.Affiliation & "' role='" & oOccupant.Role & "'/>"
        Rtn &= "</x>"
        Rtn &= "</presence>"
        Return Rtn
    End Function
    Public Function SendRoomOccupantsPresenceToOccupant(ByRef oXMPPStream As XMPPStream, ByRef oNewOccupant As XMPPChatRoomOccupant) As Boolean
        XMPPStream.LogActivity("SendRoomOccupantsPresenceToOccupant", Nothing, "", Nothing)
        '' Only run if OccupantStream is connected (set)
        Dim oOccupantStream As XMPPStream = oNewOccupant.GetStream
        Dim sPresence As String
        If oOccupantStream IsNot Nothing Then
            sPresence = ""
            Dim bIsSelfOnly As Boolean = True
            For Each occupant In Occupants
                ' While bIsSelfOnly stays True, only the entry whose alias matches the new
                ' occupant passes this test.
                If (bIsSelfOnly = False) Or (bIsSelfOnly And occupant.Value.OccupantAlias = oNewOccupant.OccupantAlias) Then
                    Dim sOccupantRoomJID As String = OccupantRoomJID(oXMPPStream, occupant.Value.OccupantAlias)
                    oOccupantStream.SendToClient(WriteOccupantPresence(occupant.Value, sOccupantRoomJID, oNewOccupant.OccupantStreamJID), True, True)
                End If
            Next
        End If
        Return True
    End Function

    '' Send Occupant Presence To ALL Occupants (current)
    Public Function SendPresenceToRoomOccupants(ByVal oPublishingOccupant As XMPPChatRoomOccupant) As Boolean

        XMPPStream.LogActivity("SendPresenceToRoomOccupants", Nothing, "", Nothing)
        Dim Rtn As String = ""

        '' By this point, ALL Rooms have Occupants
        ''Occupant must ALSO be a Contact or in Contact 
        For Each occupant In Occupants
            ' Occupants with no connected resource stream are skipped, and nothing is queued
            ' for them.
            Dim oStream As XMPPStream = XMPPStream.GetResourceStream(occupant.Value.OccupantStreamJID)
            If oStream IsNot Nothing Then
                ' The from address is built per recipient stream, because the service JID is
                ' looked up from that stream.
                Rtn = WriteOccupantPresence(oPublishingOccupant,
                                                OccupantRoomJID(oStream, oPublishingOccupant.OccupantAlias),
                                                occupant.Value.OccupantStreamJID)
                oStream.SendToClient(Rtn, True, True)
            End If
        Next

        Return True
    End Function


    '' Set default RoomType on Init, but other options can be set by newer clients
    Sub New()
        ' XML serialization needs a parameterless constructor, and this one defaults to a
        ' public room.
        Init(RoomTypes.PublicRoom)
    End Sub
    Sub Init(Optional rtRoomType As RoomTypes = RoomTypes.PublicRoom)
        '' Then just set the Features and let the User decide how to use
        '' This provides maximum inter-operability and backward compat, with older clients
        RoomType = rtRoomType
        '' Rebuild Features
        Me.Features.Clear()
        ' The base MUC feature is advertised for every room type, after the list is cleared so
        ' a repeated Init does not keep the old type's features.
        Me.Features.AddFeature("http://jabber.org/protocol/muc", "", "", False)

        '' Initialize based on RoomType
        Select Case Me.RoomType
            Case RoomTypes.PublicRoom
                Features.AddFeature("muc_open", "", "", False)
                Features.AddFeature("muc_unmoderated", "", "", False)
                Features.AddFeature("muc_nonanonymous", "", "", False)
                Features.AddFeature("muc_persistent", "", "", False)
            Case RoomTypes.MembersOnlyRoom
                Features.AddFeature("muc_persistent", "", "", False)
                Features.AddFeature("muc_unmoderated", "", "", False)
                Features.AddFeature("muc_unsecured", "", "", False)
            ' Every type not listed above, including hidden, moderated and password-protected,
            ' gets this same open feature set.
            Case Else
                Features.AddFeature("muc_public", "", "", False)
                Features.AddFeature("muc_persistent", "", "", False)
                Features.AddFeature("muc_open", "", "", False)
                Features.AddFeature("muc_semianonymous", "", "", False)
                Features.AddFeature("muc_unmoderated", "", "", False)
                Features.AddFeature("muc_unsecured", "", "", False)
        End Select

        ' The optional feature sets are appended after the type features and depend only on
        ' server configuration.
        If XMPPConfig.AllowFeature("Allow Transfer Protocols", 1) Then

            XMPPData.AddFileTransferFeatureSet(Features)
        End If
        If XMPPConfig.AllowRTP.Value Then
            XMPPData.AddVideoFeatureSet(Features)
        End If
    End Sub
    Sub New(ByVal sNode As String, ByVal sLabel As String, Optional RoomType As RoomTypes = RoomTypes.PublicRoom)
        Node = sNode
        Label = sLabel
        Init(RoomType)
    End Sub
End Class


''' <summary>
''' Organizations keyed by lowercased post office name.
''' </summary>
Public Class XMPPOrganizationCollection
    Inherits Dictionary(Of String, XMPPOrganization)

    Private mut As New System.Threading.Mutex
    Public Shared Function GetByPostoffice(Organizations As XMPPOrganizationCollection, ByVal PostofficeName As String) As XMPPOrganization
        Dim Rtn As XMPPOrganization = Nothing
        ' A Nothing PostofficeName throws here, because ToLower is called before the lookup.
        If Not Organizations.TryGetValue(PostofficeName.ToLower, Rtn) Then
            Rtn = Nothing
        End If
        Return Rtn
    End Function
    Public Function AddOrganizationUser(ByVal AccountName As String, ByVal UserName As String) As XMPPOrganization
        Dim Rtn As XMPPOrganization = Nothing
        ' The mutex keeps two threads from creating the same organization at once, where the
        ' second Add would throw on the duplicate key.
        mut.WaitOne()
        Try

            If Not XMPPData.Organizations.TryGetValue(AccountName.ToLower, Rtn) Then
                ''  organization does not exist so create it and add it to the threaded post office list
                Rtn = New XMPPOrganization(AccountName)
                Rtn.LoadMailboxes()

                ''  add the post office to the threaded list
                XMPPData.Organizations.Add(AccountName.ToLower, Rtn)
            Else
                '' Check if the mailbox is there
                '' Simple may be better - just reload them?
                If Not Rtn.MailboxExists(UserName) Then
                    ' Mailboxes are reloaded only when the user is not found, so a mailbox
                    ' created after the first load becomes visible.
                    Rtn.LoadMailboxes()
                End If
            End If
        Catch ex As Exception
        End Try
        ' Exceptions are swallowed above, so the mutex is released on both paths.
        mut.ReleaseMutex()

        '' Return it for someone to play with
        Return Rtn

    End Function
End Class
''' <summary>
''' A post office with its mailboxes and its chat rooms, which are loaded lazily.
''' </summary>
Public Class XMPPOrganization
    '' If we add more Organization level (settings, Colloquy, Trillian) then here is the place I guess?
    '' A nice place to go generic?

    Private Rooms As XMPPChatRoomCollection = Nothing
    Public Postoffice As String
    '' Mailboxes are like Users (or contacts defined in CylaTia). Administrators that belong to an Organization can 
    '' See each other without needing to be subscribed or have a roster. Only Admins can themselves have a roster
    Public Mailboxes As List(Of CylaTia.Administration.Mailbox) = Nothing

    Private mut As New System.Threading.Mutex

    Public Function MailboxExists(ByVal sMailbox As String) As Boolean
        Dim myMailbox As CylaTia.Administration.Mailbox
        Dim Rtn As Boolean = False
        ' Names are compared case-insensitively. Mailboxes must already be loaded, because For
        ' Each over Nothing throws.
        sMailbox = sMailbox.ToLower

        For Each myMailbox In Mailboxes
            If myMailbox.MailboxName.ToLower = sMailbox Then
                Rtn = True
                Exit For
            End If
        Next
        Return Rtn
    End Function
    Public Function AddRoom(ByVal sRoom As String, ByVal oRoom As XMPPChatRoom) As Boolean
        '' Add a Room into an Organization, once its rooms are loaded, under the lowercased node
        GetRooms().Add(sRoom.ToLower, oRoom)
        Return True
    End Function
    Public Function GetRooms() As XMPPChatRoomCollection
        '' Make sure Rooms are loaded
        If Rooms Is Nothing Then
            LoadRooms()
        End If
        Return Rooms
    End Function
    Public Function GetRoom(ByVal sNode As String) As XMPPChatRoom
        Dim oRtn As XMPPChatRoom = Nothing
        '' Get room by Node ID
        If Rooms Is Nothing Then
            LoadRooms()
        End If
        If Rooms IsNot Nothing Then
            ' LoadRooms stores keys lowercased, so the lookup lowercases too.
            Rooms.TryGetValue(sNode.ToLower, oRtn)
        End If
        Return oRtn
    End Function

    Sub New()
    End Sub
    Sub New(ByVal AccountName As String)
        Postoffice = AccountName
    End Sub
    Public Function LoadMailboxes() As Boolean
        '' prevent deadlock in one Org, but allow for multiple Orgs
        mut.WaitOne()
        Dim Rtn As Boolean = True
        Try
            ''  Load All Mailboxes for an Organization (PostOffice)
            If Not String.IsNullOrEmpty(Postoffice) Then
                If Mailboxes Is Nothing Then
                    '' We have not yet gotten the users (for each chat occupant, person in the PostOffice)
                    Mailboxes = CylaTia.Administration.Mailbox.ListMailboxes(Postoffice, -1)

                Else
                    '' We had something there earlier, maybe stale - reload them
                    Mailboxes.Clear()
                    ' The list is replaced wholesale rather than merged.
                    Mailboxes = CylaTia.Administration.Mailbox.ListMailboxes(Postoffice, -1)

                End If
            End If
        Catch ex As Exception
            Rtn = False
        End Try
        mut.ReleaseMutex()
        Return Rtn
    End Function
    Public Function LoadRooms() As Boolean
        Dim Rtn As Boolean = True
        Try
            ''  Load All Rooms for this Organization (PostOffice)
            If Not String.IsNullOrEmpty(Me.Postoffice) Then
                ' Rooms are built only once, so groups added later are not picked up while
                ' Rooms is set.
                If Rooms Is Nothing Then
                    Rooms = New XMPPChatRoomCollection
                    Rooms.Add("pubroom", New XMPPChatRoom("pubroom", "Public Group Chat Room", XMPPChatRoom.RoomTypes.PublicRoom))
                    Dim mbGroups As List(Of CylaTia.Administration.Group)
                    mbGroups = CylaTia.Administration.Group.ListGroups(Postoffice, "", 1)
                    For Each oGroup In mbGroups
                        ' Two groups that differ only in case, or a group named "pubroom",
                        ' make Add throw here.
                        Rooms.Add(oGroup.GroupName.ToLower, New XMPPChatRoom(oGroup.GroupName, oGroup.GroupName, XMPPChatRoom.RoomTypes.MembersOnlyRoom))
                    Next
                End If
            End If
        Catch ex As Exception
            ' On failure Rooms stays set with only part of the rooms, so later GetRoom calls
            ' do not retry the load.
            Rtn = False
        End Try
        Return Rtn
    End Function

End Class
