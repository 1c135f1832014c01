Imports System.Xml

''' <summary>
''' Answers the stanzas of one client stream (TCP, or a BOSH session when bHTTPBind) and hands
''' each to the handler of its job.
''' </summary>
Public Class XMPPRequest
    Public oXMPPStream As XMPPStream
    Public bHTTPBind As Boolean

    Public Sub New(ByVal oStream As XMPPStream, ByVal bIsHTTPBind As Boolean)
        oXMPPStream = oStream
        bHTTPBind = bIsHTTPBind
    End Sub

    Public Function SendToClient(ByVal sText As String) As Boolean
        Return oXMPPStream.SendToClient(sText, True, True)
    End Function

    Public Function GetDomainName() As String
        If String.IsNullOrEmpty(oXMPPStream.Domain) Then
            Return XMPPConfig.GetDefaultDomainName()
        End If
        Return oXMPPStream.Domain
    End Function

#Region "Stream"
    ''' <summary>
    ''' Answers the client's stream header with a stream header and the stream features.
    ''' </summary>
    Public Sub OpenStream(ByVal sHeader As String)
        Dim oMatch As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sHeader, "\sto\s*=\s*['""]([^'""]*)['""]")
        If oMatch.Success Then
            oXMPPStream.Domain = oMatch.Groups(1).Value.ToLower()
        End If
        SendToClient("<?xml version='1.0'?><stream:stream xmlns='jabber:client' xmlns:stream='http://etherx.jabber.org/streams'" &
            XMPPStream.WriteXMLAttribute("id", Guid.NewGuid().ToString("N")) & XMPPStream.WriteXMLAttribute("from", GetDomainName()) &
            " version='1.0'>" & GetStreamFeatures())
    End Sub

    ''' <summary>
    ''' SASL mechanisms before login (DIGEST-MD5 only on TCP), bind after.
    ''' </summary>
    Public Function GetStreamFeatures() As String
        Dim sRtn As String = "<stream:features>"
        If oXMPPStream.User Is Nothing Then
            sRtn &= "<mechanisms xmlns='urn:ietf:params:xml:ns:xmpp-sasl'><mechanism>PLAIN</mechanism>"
            If Not bHTTPBind Then
                sRtn &= "<mechanism>DIGEST-MD5</mechanism>"
            End If
            sRtn &= "</mechanisms>"
        Else
            sRtn &= "<bind xmlns='urn:ietf:params:xml:ns:xmpp-bind'/>"
        End If
        Return sRtn & "</stream:features>"
    End Function

    ''' <summary>
    ''' Hands a stanza to the handler of its job; an IQ whose handler fails gets an error.
    ''' </summary>
    Public Sub ProcessStanza(ByVal oNode As XmlNode)
        Try
            Select Case oNode.LocalName
                Case "auth"
                    ProcessAuth(oNode)
                Case "iq"
                    ProcessIQ(oNode)
                Case "message"
                    ProcessMessage(oNode)
                Case "presence"
                    ProcessPresence(oNode)
            End Select
        Catch ex As Exception
            XMPPStream.LogActivity("Unable to process " & oNode.OuterXml, oXMPPStream.User, oXMPPStream.JID(False), ex)
            If oNode.LocalName = "iq" Then
                SendToClient(HandleResponse(oNode, "", GetAttribute(oNode, "id")))
            End If
        End Try
    End Sub

    Private Sub ProcessAuth(ByVal oNode As XmlNode)
        Dim bSuccess As Boolean = False
        Select Case GetAttribute(oNode, "mechanism")
            Case "PLAIN"
                bSuccess = XMPPAuth.AuthenticatePlain(oNode, Me)
            Case "DIGEST-MD5"
                bSuccess = XMPPAuth.AuthenticateMD5(oNode, Me, oXMPPStream)
        End Select
        If bSuccess Then
            SendToClient("<success xmlns='urn:ietf:params:xml:ns:xmpp-sasl'/>")
        Else
            SendToClient("<failure xmlns='urn:ietf:params:xml:ns:xmpp-sasl'><not-authorized/></failure>")
        End If
    End Sub
#End Region

#Region "IQ"
    Private Sub ProcessIQ(ByVal oIQ As XmlNode)
        Dim sId As String = GetAttribute(oIQ, "id")
        Dim sType As String = GetAttribute(oIQ, "type")
        Dim sTo As String = GetAttribute(oIQ, "to")
        Dim oChild As XmlNode = oIQ.SelectSingleNode("*")
        Dim sNamespace As String = If(oChild Is Nothing, "", oChild.NamespaceURI)
        Dim sResponse As String = Nothing

        If oXMPPStream.User IsNot Nothing Then
            If (sType = "result" OrElse sType = "error") AndAlso XMPPStream.GetResourceStream(sTo) IsNot Nothing Then
                ForwardStanza(oIQ, sTo, oXMPPStream)
                Return
            End If
            Select Case sNamespace
                Case "urn:ietf:params:xml:ns:xmpp-bind"
                    sResponse = Bind(oChild, sId)
                Case "urn:xmpp:mam:0", "urn:xmpp:mam:1", XMPPArchive.PrimaryNameSpace
                    sResponse = XMPPArchive.ProcessRequest(Me, oChild, sId, sNamespace)
                Case "http://jabber.org/protocol/ibb"
                    Select Case oChild.LocalName
                        Case "open"
                            sResponse = XMPPTransferIBB.GetIBBOpenResponse(oXMPPStream, oChild, sId)
                        Case "data"
                            sResponse = XMPPTransferIBB.GetIBBDataResponse(oXMPPStream, oChild, sId)
                        Case "close"
                            sResponse = XMPPTransferIBB.GetIBBCloseResponse(oXMPPStream, oChild, sId)
                    End Select
                Case "http://jabber.org/protocol/disco#info", "http://jabber.org/protocol/disco#items"
                    sResponse = GetDiscoResponse(oIQ, sId, sTo, oChild.LocalName = "query" AndAlso sNamespace.EndsWith("#items"))
            End Select
        End If

        If sResponse Is Nothing AndAlso sType <> "result" AndAlso sType <> "error" Then
            sResponse = HandleResponse(If(oChild, oIQ), sNamespace, sId)
        End If
        If Not String.IsNullOrEmpty(sResponse) Then
            SendToClient(sResponse)
        End If
    End Sub

    ''' <summary>
    ''' Binds the stream to the client's resource, or to one made up, and answers its JID.
    ''' </summary>
    Private Function Bind(ByVal oBind As XmlNode, ByVal sId As String) As String
        Dim sResource As String = GetNodeText(oBind, "*[local-name()='resource']", Nothing)
        If String.IsNullOrEmpty(sResource) Then
            sResource = Guid.NewGuid().ToString("N").Substring(0, 8)
        End If
        oXMPPStream.Bind(sResource)
        Return BeginResponseHeader("iq", sId, "result", "", "", "") & "<bind xmlns='urn:ietf:params:xml:ns:xmpp-bind'><jid>" &
            XMPPMessage.FilterBody(oXMPPStream.JID(False)) & "</jid></bind>" & EndResponseHeader("iq")
    End Function

    ''' <summary>
    ''' disco#info of the domain (the archive features) or of a chat room (its features), and
    ''' disco#items of the chat service (its rooms); Nothing for any other address.
    ''' </summary>
    Private Function GetDiscoResponse(ByVal oIQ As XmlNode, ByVal sId As String, ByVal sTo As String, ByVal bItems As Boolean) As String
        Dim oJID As XMPPJID = XMPPJID.NewJID(sTo.ToLower())
        Dim bChatService As Boolean = oJID.Domain = XMPPConfig.GetServiceJID(oXMPPStream, "chat")
        Dim sQuery As String
        If bItems Then
            If Not bChatService OrElse oJID.Node <> "" Then
                Return Nothing
            End If
            sQuery = ""
            For Each oRoom As XMPPChatRoom In GetOrganization().GetRooms().Values
                sQuery &= "<item" & XMPPStream.WriteXMLAttribute("jid", oRoom.Node & "@" & oJID.Domain) & XMPPStream.WriteXMLAttribute("name", oRoom.Label) & "/>"
            Next
        ElseIf String.IsNullOrEmpty(sTo) OrElse oJID.Serialize(False) = GetDomainName() Then
            Dim oFeatures As New XMPPFeatureList
            oFeatures.AddFeature("http://jabber.org/protocol/disco#info", "Service Discovery", "XEP-0030", False)
            XMPPArchive.AddFeatures(oFeatures)
            sQuery = "<identity category='server' type='im'/>" & oFeatures.ToXML()
        Else
            Dim oRoom As XMPPChatRoom = Nothing
            If bChatService AndAlso oJID.Node <> "" Then
                oRoom = GetOrganization().GetRoom(oJID.Node)
            End If
            If oRoom Is Nothing Then
                Return Nothing
            End If
            sQuery = "<identity category='conference' type='text'" & XMPPStream.WriteXMLAttribute("name", oRoom.Label) & "/>" & oRoom.Features.ToXML()
        End If
        Return IQStanzaResponse(oIQ, sId, "result", "", "", "<query xmlns='http://jabber.org/protocol/disco#" & If(bItems, "items", "info") & "'>" & sQuery & "</query>")
    End Function
#End Region

#Region "Messages and presence"
    ''' <summary>
    ''' Delivers a message with the sender's full JID as from; one with a body is archived for a
    ''' local sender and for a local recipient.
    ''' </summary>
    Private Sub ProcessMessage(ByVal oMessage As XmlNode)
        If oXMPPStream.User Is Nothing Then
            Return
        End If
        Dim sTo As String = GetAttribute(oMessage, "to")
        Dim oBody As XmlNode = oMessage.SelectSingleNode("*[local-name()='body']")
        If oBody IsNot Nothing AndAlso Not String.IsNullOrEmpty(sTo) Then
            Dim oMsg As New XMPPMessage(oBody.InnerXml, oXMPPStream.JID(False), sTo)
            If GetAttribute(oMessage, "id") <> "" Then
                oMsg.sId = GetAttribute(oMessage, "id")
            End If
            If Not String.IsNullOrEmpty(oXMPPStream.User.AccountName) Then
                XMPPArchive.ArchiveSendAction(oXMPPStream.User, oMsg)
            End If
            Dim oRecipient As XMPPUser = XMPPUser.GetProxyUser(sTo, False)
            If oRecipient IsNot Nothing Then
                XMPPArchive.ArchiveRecvAction(oRecipient, oMsg)
            End If
        End If
        ForwardStanza(oMessage, sTo, oXMPPStream)
    End Sub

    ''' <summary>
    ''' Presence to room@chat service/nick joins the room; type unavailable leaves it.
    ''' </summary>
    Private Sub ProcessPresence(ByVal oPresence As XmlNode)
        Dim sTo As String = GetAttribute(oPresence, "to")
        Dim oJID As XMPPJID = XMPPJID.NewJID(sTo)
        If oXMPPStream.User Is Nothing OrElse oJID.Node = "" OrElse oJID.Domain.ToLower() <> XMPPConfig.GetServiceJID(oXMPPStream, "chat") Then
            Return
        End If
        Dim sJID As String = oXMPPStream.JID(False)
        Dim oRoom As XMPPChatRoom = GetOrganization().GetRoom(oJID.Node)
        If oRoom Is Nothing Then
            SendToClient("<presence" & XMPPStream.WriteXMLAttribute("from", sTo) & XMPPStream.WriteXMLAttribute("to", sJID) &
                " type='error'><error type='cancel'><item-not-found xmlns='urn:ietf:params:xml:ns:xmpp-stanzas'/></error></presence>")
            Return
        End If
        SyncLock oRoom
            If GetAttribute(oPresence, "type") = "unavailable" Then
                oRoom.RemoveOccupant(sJID)
            Else
                Dim oOccupant As XMPPChatRoomOccupant = oRoom.AddOccupantByPresence(sJID, sTo)
                oRoom.SendRoomOccupantsPresenceToOccupant(oXMPPStream, oOccupant)
                oRoom.SendPresenceToRoomOccupants(oOccupant)
            End If
        End SyncLock
    End Sub

    Private Function GetOrganization() As XMPPOrganization
        Return XMPPData.Organizations.AddOrganizationUser(oXMPPStream.User.AccountName, oXMPPStream.User.UserName)
    End Function
#End Region

#Region "BOSH"
    ''' <summary>
    ''' Checks that oUser is a local or a foreign user and attaches it to the BOSH session of
    ''' sSid, given back in oBOSH (Nothing on failure).
    ''' </summary>
    Public Function RegisterAuthenticatedBOSHUser(ByRef oBOSH As XMPPBOSH, ByVal sSid As String, ByVal eMethod As XMPPBOSH.AuthenticationMethods, ByVal oUser As XMPPUser, ByVal sResource As String) As XMPPBOSH.BOSHAuthResult
        Dim eRtn As XMPPBOSH.BOSHAuthResult = XMPPBOSH.BOSHAuthResult.Failure
        Select Case oUser.ParseLogin(GetDomainName(), False)
            Case XMPPUser.LoginParseResult.Success
                eRtn = XMPPBOSH.BOSHAuthResult.LocalUser
            Case XMPPUser.LoginParseResult.ForeignDomain
                eRtn = XMPPBOSH.BOSHAuthResult.ForeignUser
        End Select
        oBOSH = XMPPBOSH.GetSession(sSid)
        If eRtn = XMPPBOSH.BOSHAuthResult.Failure OrElse oBOSH Is Nothing Then
            oBOSH = Nothing
            Return XMPPBOSH.BOSHAuthResult.Failure
        End If
        oBOSH.oXMPPStream.User = oUser
        If Not String.IsNullOrEmpty(sResource) Then
            oBOSH.oXMPPStream.Bind(sResource)
        End If
        Return eRtn
    End Function

    ''' <summary>
    ''' Logs in by a pre-bound session: oBOSH is the session of sSid where XMPPBind.IsAuthorized
    ''' says Success for that sid, sRid and sLogin, else Nothing.
    ''' </summary>
    Public Function Authenticate_BOSHSessionId(ByRef oBOSH As XMPPBOSH, ByVal sSid As String, ByVal sLogin As String, ByVal sRid As String) As XMPPBind.AuthResult
        Dim oValidationUser As XMPPUser = Nothing
        Dim oPreBind As New XMPPBind.PreBindDetails With {.SId = sSid, .RId = sRid, .JId = sLogin}
        Dim eRtn As XMPPBind.AuthResult = XMPPBind.IsAuthorized(oValidationUser, oPreBind)
        oBOSH = Nothing
        If eRtn = XMPPBind.AuthResult.Success Then
            oBOSH = XMPPBOSH.GetSession(sSid)
        End If
        Return eRtn
    End Function
#End Region

#Region "Stanza helpers"
    ''' <summary>
    ''' An IQ error (service-unavailable) for a request that no handler takes; oNode is the
    ''' IQ's child of namespace sNamespace.
    ''' </summary>
    Public Function HandleResponse(ByVal oNode As XmlNode, ByVal sNamespace As String, ByVal sId As String) As String
        Dim sChild As String = ""
        If oNode IsNot Nothing AndAlso Not String.IsNullOrEmpty(sNamespace) Then
            sChild = "<" & oNode.LocalName & XMPPStream.WriteXMLAttribute("xmlns", sNamespace) & "/>"
        End If
        Return BeginResponseHeader("iq", sId, "error", "", "", "") & sChild &
            "<error type='cancel'><service-unavailable xmlns='urn:ietf:params:xml:ns:xmpp-stanzas'/></error>" & EndResponseHeader("iq")
    End Function

    ''' <summary>
    ''' The attribute's value, "" when the node or the attribute is missing.
    ''' </summary>
    Public Shared Function GetAttribute(ByVal oNode As XmlNode, ByVal sName As String) As String
        If oNode Is Nothing OrElse oNode.Attributes Is Nothing Then
            Return ""
        End If
        Dim oAttribute As XmlNode = oNode.Attributes.GetNamedItem(sName)
        Return If(oAttribute Is Nothing, "", oAttribute.Value)
    End Function

    ''' <summary>
    ''' The text of the node at sXPath under oNode, "" when either is missing.
    ''' </summary>
    Public Shared Function GetNodeText(ByVal oNode As XmlNode, ByVal sXPath As String, ByVal oNSManager As XmlNamespaceManager) As String
        If oNode Is Nothing Then
            Return ""
        End If
        Dim oText As XmlNode = If(oNSManager Is Nothing, oNode.SelectSingleNode(sXPath), oNode.SelectSingleNode(sXPath, oNSManager))
        Return If(oText Is Nothing, "", oText.InnerText)
    End Function

    ''' <summary>
    ''' The start tag sTag with the attributes that are not empty.
    ''' </summary>
    Public Shared Function BeginResponseHeader(ByVal sTag As String, ByVal sId As String, ByVal sType As String, ByVal sTo As String, ByVal sFrom As String, ByVal sNamespace As String) As String
        Dim sRtn As String = "<" & sTag
        Dim sAttributes(,) As String = {{"xmlns", sNamespace}, {"id", sId}, {"type", sType}, {"to", sTo}, {"from", sFrom}}
        For i As Integer = 0 To sAttributes.GetUpperBound(0)
            If Not String.IsNullOrEmpty(sAttributes(i, 1)) Then
                sRtn &= XMPPStream.WriteXMLAttribute(sAttributes(i, 0), sAttributes(i, 1))
            End If
        Next
        Return sRtn & ">"
    End Function

    Public Shared Function EndResponseHeader(ByVal sTag As String) As String
        Return "</" & sTag & ">"
    End Function

    ''' <summary>
    ''' An IQ answer to oNode holding sContent; to and from default to the stanza's from and to.
    ''' </summary>
    Public Shared Function IQStanzaResponse(ByVal oNode As XmlNode, ByVal sId As String, ByVal sType As String, ByVal sTo As String, ByVal sFrom As String, ByVal sContent As String) As String
        If String.IsNullOrEmpty(sTo) Then
            sTo = GetAttribute(oNode, "from")
        End If
        If String.IsNullOrEmpty(sFrom) Then
            sFrom = GetAttribute(oNode, "to")
        End If
        Return BeginResponseHeader("iq", sId, sType, sTo, sFrom, "") & sContent & EndResponseHeader("iq")
    End Function

    ''' <summary>
    ''' Sends a copy of the stanza, from the sender's full JID, to the stream of sJID.
    ''' </summary>
    Public Shared Function ForwardStanza(ByVal oNode As XmlNode, ByVal sJID As String, ByVal oFromStream As XMPPStream) As Boolean
        Dim oTarget As XMPPStream = XMPPStream.GetResourceStream(sJID)
        If oTarget Is Nothing Then
            Return False
        End If
        Dim oCopy As XmlElement = CType(oNode.CloneNode(True), XmlElement)
        oCopy.SetAttribute("from", oFromStream.JID(False))
        Return oTarget.SendToClient(oCopy.OuterXml, True, True)
    End Function
#End Region
End Class
