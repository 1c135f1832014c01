Imports CylaTia.Administration

'''
''' <summary>
'''         <iq type='set' id='juliet2'>
'''   <query xmlns='urn:xmpp:mam:2' queryid='f27' >
'''     <x xmlns='jabber:x:data' type='submit'>
'''       <field var='FORM_TYPE' type='hidden'>
'''         <value>urn:xmpp:mam:2</value>
'''       </field>
''' 
'''       <field var='with'>
'''         <value>juliet@capulet.example</value>
'''       </field>
''' 
'''       <field var='start'>
'''         <value>2012-11-21T22:08:13Z</value>
'''       </field>
''' 
'''       <field var='end'>
'''         <value>2012-11-23T22:12:13Z</value>
'''       </field>
'''       <field var='urn:example:xmpp:free-text-search'>
'''         <value>The quick brown fox jumps</value>
'''       </field>
'''       <field var='urn:example:xmpp:stanza-content'>
'''         <value>urn:example:xmpp:keyword</value>
'''       </field>
'''     </x>
'''     <set xmlns='http://jabber.org/protocol/rsm'>
'''       <max>10</max>
'''       <after>09af3-cc343-b409f</after>
'''     </set>
'''   </query>
''' </iq>
''' 
'''The server, acting on behalf of the client, then lists the results of
'''         the query in chronological order, which SHOULD be based on the UTC
'''         timestamp in the delay element; note that for results based on
'''         multiple archives, the server MUST collate them together in
'''         chronological order in the output stream.
'''
'''         <message to='juliet@capulet.example/balcony'>
'''   <result xmlns='urn:xmpp:mam:2' queryid='f27' id='28482-98726-73623'>
'''     <forwarded xmlns='urn:xmpp:forward:0'>
'''       <delay xmlns='urn:xmpp:delay' stamp='2010-07-10T23:08:25Z'/>
'''       <message xmlns='jabber:client'
'''                from='romeo@montague.example/orchard'
'''                to='juliet@capulet.example/balcony'
'''                id='5723952'
'''                type='chat'>
'''         <body>Call me but love, and I'll be new baptized; Henceforth I never will be Romeo.</body>
'''       </message>
'''     </forwarded>
'''   </result>
''' </message>


''' <message to='juliet@capulet.example/chamber'>
'''   <result xmlns='urn:xmpp:mam:2' queryid='f27' id='398223-21233-18181'>
'''     <forwarded xmlns='urn:xmpp:forward:0'>
'''       <delay xmlns='urn:xmpp:delay' stamp='2012-11-21T22:51:11Z'/>
'''       <message xmlns='jabber:client' id="31568807-8b86-45bd-a7f6-e7debe04194d" from='juliet@capulet.example/balcony' to='romeo@montague.example/orchard'>
'''         <body>At close of window.</body>
'''       </message>
'''     </forwarded>
'''   </result>
''' </message>
'''
''' <iq type='result' id='juliet2'>
'''   <fin xmlns='urn:xmpp:mam:2'>
'''     <set xmlns='http://jabber.org/protocol/rsm'>
'''       <first index='20'>28482-98726-73623</first>
'''       <last>3753849-38383-38438</last>
'''     </set>
'''     <count>64</count>
'''   </fin>
''' </iq>

Public Class XMPPArchive

    ''' <summary>
    ''' Every result, fin, prefs and form element written below carries this namespace, even when
    ''' the request came in under one of the older namespaces that AddFeatures also advertises.
    ''' </summary>
    Public Const PrimaryNameSpace As String = "urn:xmpp:mam:2"

    ''' <summary>
    ''' Advertises three versions of the archive namespace (mam:0, mam:1 and this class's mam:2)
    ''' under the same description and XEP number, and always reports True.
    ''' </summary>
    Public Shared Function AddFeatures(ByRef oList As XMPPFeatureList) As Boolean
        oList.AddFeature("urn:xmpp:mam:0", "Server archiving of messages", "XEP-0313", False)
        oList.AddFeature("urn:xmpp:mam:1", "Server archiving of messages", "XEP-0313", False)
        oList.AddFeature(PrimaryNameSpace, "Server archiving of messages", "XEP-0313", False)
        Return True

    End Function

    Public Function QueryAll() As String
        Dim sResponse As String = ""
        Return sResponse
    End Function

    ''' <summary>
    ''' Builds the full reply text for one archive iq. A set with a data form runs or pages a
    ''' search, and returns one forwarded message per hit followed by the fin iq. A set with prefs,
    ''' or with neither, gets an error or an empty result, and a get returns the search form. Any
    ''' other type gets an empty string. Search state is kept on the stream's user between calls, so
    ''' a page request with an after id depends on an earlier request without one.
    ''' </summary>
    Public Shared Function ProcessRequest(ByRef oXMPPRequest As XMPPRequest, ByRef oIQQuery As Xml.XmlNode, sId As String, Optional sDefaultNamespace As String = "") As String
        Dim sResponse As String = ""
        Dim sType, sAfterId As String
        Dim oNSManager As Xml.XmlNamespaceManager

        ' The iq type is read from the parent of the query element, so oIQQuery must be the direct
        ' child of the iq stanza.
        sType = XMPPRequest.GetAttribute(oIQQuery.ParentNode, "type")

        ' An empty or missing namespace falls back to mam:2. It is bound to the ans prefix and is
        ' passed on to HandleResponse if building the reply fails.
        If (String.IsNullOrEmpty(sDefaultNamespace)) Then
            sDefaultNamespace = PrimaryNameSpace
        End If

        ' The manager shares the request document's name table. The form, prefs and paging
        ' elements each sit in their own namespace, so the XPath lookups below depend on the jd,
        ' mam2 and rsm prefixes.
        oNSManager = New Xml.XmlNamespaceManager(oIQQuery.OwnerDocument.NameTable)
        oNSManager.AddNamespace("ans", sDefaultNamespace)
        oNSManager.AddNamespace("jd", "jabber:x:data")
        oNSManager.AddNamespace("mam2", PrimaryNameSpace)
        oNSManager.AddNamespace("rsm", "http://jabber.org/protocol/rsm")

        Try
            Select Case sType
                Case "set"
                    Dim sQueryId, sMax As String
                    Dim iMax As Integer = 0
                    If oIQQuery IsNot Nothing Then
                        ' A set resultset has been requested - fire it off
                        sQueryId = XMPPRequest.GetAttribute(oIQQuery, "queryid")
                        Dim oJDX As System.Xml.XmlNode = oIQQuery.SelectSingleNode("jd:x", oNSManager)
                        If Not oJDX Is Nothing Then
                            ' Each field value comes from the value child of the field whose var
                            ' attribute matches the given name.
                            Dim sFormType As String = XMPPRequest.GetNodeText(oJDX.SelectSingleNode("jd:field[@var='FORM_TYPE']", oNSManager), "jd:value", oNSManager)
                            Dim sWith = XMPPRequest.GetNodeText(oJDX.SelectSingleNode("jd:field[@var='with']", oNSManager), "jd:value", oNSManager)
                            Dim sStart = XMPPRequest.GetNodeText(oJDX.SelectSingleNode("jd:field[@var='start']", oNSManager), "jd:value", oNSManager)
                            Dim sEnd = XMPPRequest.GetNodeText(oJDX.SelectSingleNode("jd:field[@var='end']", oNSManager), "jd:value", oNSManager)
                            Dim dateStart, dateEnd As Date?
                            ' dateStart ends up Nothing when the start field is missing or does
                            ' not match the exact pattern. For example, 2012-11-21T22:08:13Z
                            ' parses, while 2012-11-21T22:08:13.5Z or a stamp ending in +01:00
                            ' does not.
                            dateStart = New Date()
                            If Not String.IsNullOrEmpty(sStart) Then
                                If Not Date.TryParseExact(sStart, "yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateStart) Then
                                    dateStart = Nothing
                                End If
                            Else
                                dateStart = Nothing
                            End If

                            ' The end bound follows the same rule: if it is missing or does not
                            ' match the pattern exactly, it is Nothing, and Nothing is what
                            ' LoadByJID then receives.
                            dateEnd = New Date()
                            If Not String.IsNullOrEmpty(sEnd) Then
                                If Not Date.TryParseExact(sEnd, "yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateEnd) Then
                                    dateEnd = Nothing
                                End If
                            Else
                                dateEnd = Nothing
                            End If

                            Dim oRSMSet As Xml.XmlNode = oIQQuery.SelectSingleNode("rsm:set", oNSManager)
                            sMax = XMPPRequest.GetNodeText(oRSMSet, "rsm:max", oNSManager)
                            ' A missing or non-numeric max leaves iMax at 0, and a negative max
                            ' stays below 1; the loop treats both as no limit. A max of 10 stops
                            ' after ten emitted results.
                            If Not Integer.TryParse(sMax, iMax) Then
                                iMax = 0
                            End If
                            sAfterId = XMPPRequest.GetNodeText(oRSMSet, "rsm:after", oNSManager)
                            ' No after id means a new search. A fresh result library is rooted at
                            ' the user's CHATROOT folder, which is the same per-user directory
                            ' that GetArchivePath builds. It is loaded for the with JID and the
                            ' date bounds, and its top is reset to 0. The library is stored on the
                            ' stream's user so later page requests can reuse it.
                            If String.IsNullOrEmpty(sAfterId) Then
                                oXMPPRequest.oXMPPStream.User.CurrentSearchResults = New XMPPArchiveLibrary
                                oXMPPRequest.oXMPPStream.User.CurrentSearchResults.ArchiveRoot = CylaTia.Administration.modConfig.GetMailRoot() + "\" + oXMPPRequest.oXMPPStream.User.AccountName + "\CHATROOT\" + oXMPPRequest.oXMPPStream.User.UserName
                                oXMPPRequest.oXMPPStream.User.CurrentSearchResults.LoadByJID(sWith, dateStart, dateEnd, -1)
                                oXMPPRequest.oXMPPStream.User.CurrentSearchResults.iTop = 0
                            Else
                                ' Search!
                                Dim i1 As Integer
                                ' With an after id, the stored results are scanned for the row
                                ' whose Id equals it, and iTop moves to the row after it; a match
                                ' at row 9 sets iTop to 10. If no row matches, iTop keeps its
                                ' earlier value.
                                If Not oXMPPRequest.oXMPPStream.User.CurrentSearchResults Is Nothing Then

                                    For i1 = 0 To (oXMPPRequest.oXMPPStream.User.CurrentSearchResults.Results.Rows.Count - 1)
                                        If oXMPPRequest.oXMPPStream.User.CurrentSearchResults.Results.Rows(i1).Item("Id") = sAfterId Then
                                            oXMPPRequest.oXMPPStream.User.CurrentSearchResults.iTop = i1 + 1
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                            If Not oXMPPRequest.oXMPPStream.User.CurrentSearchResults Is Nothing Then

                                Dim oRow As System.Data.DataRow
                                Dim i As Integer = 0

                                Dim sFrom, sJID, sTo As String
                                Dim dateThen As Date
                                Try
                                    ' Rows are emitted from GetFirstIndex to the end of the table.
                                    ' The inner Try drops any exception raised while building a
                                    ' row but keeps the messages already appended, and the fin
                                    ' block is still written afterwards.
                                    For index = oXMPPRequest.oXMPPStream.User.CurrentSearchResults.GetFirstIndex() To (oXMPPRequest.oXMPPStream.User.CurrentSearchResults.Results.Rows.Count - 1)
                                        oRow = oXMPPRequest.oXMPPStream.User.CurrentSearchResults.Results.Rows(index)
                                        Dim sNewId As String = Guid.NewGuid().ToString()
                                        ' A row is skipped, and does not count toward the max,
                                        ' when its stored JId reduces through GetRawJID to the
                                        ' user's own GetRawJID value, compared without regard to
                                        ' case.
                                        sJID = oXMPPRequest.oXMPPStream.User.GetRawJID()
                                        sTo = oRow.Item("JId")
                                        sFrom = XMPPJID.GetRawJID(sTo)
                                        If sFrom.ToLower <> sJID.ToLower Then
                                            ' Each forwarded result gets a new GUID as its message
                                            ' id and is addressed to the stream's JID. The result
                                            ' id carries the row's UID.
                                            sResponse += "<message id='" + sNewId + "' to='" + oXMPPRequest.oXMPPStream.JID(False) + "'>"
                                            sResponse += "<result xmlns='" + PrimaryNameSpace + "' queryid='" + sQueryId + "' id='" & oRow.Item("UID") & "'>"
                                            sResponse += "<forwarded xmlns='urn:xmpp:forward:0'>"
                                            ' The delay stamp is the stored Time in the sortable s
                                            ' format with a Z appended, so 2012-11-21 22:51:11
                                            ' becomes 2012-11-21T22:51:11Z.
                                            dateThen = oRow.Item("Time")
                                            sResponse += "<delay xmlns='urn:xmpp:delay' stamp='" + dateThen.ToString("s") + "Z'/>"
                                            ' The Action column decides direction. The value to
                                            ' produces a message from the user to the stored JId;
                                            ' any other value produces one from the stored JId to
                                            ' the user.
                                            If oRow.Item("Action") = "to" Then
                                                sResponse += "<message xmlns='jabber:client' id=""" & oRow.Item("Id") & """ from=""" & sJID & """ to=""" & sTo & """>"
                                            Else
                                                sResponse += "<message xmlns='jabber:client' id=""" & oRow.Item("Id") & """ from=""" & sTo & """ to=""" & sJID & """>"
                                            End If
                                            sResponse += "<body>" + XMPPMessage.FilterBody(oRow.Item("Body")) + "</body>"
                                            sResponse += "</message>"
                                            sResponse += "</forwarded>"
                                            sResponse += "</result>"
                                            sResponse += "</message>"
                                            i += 1
                                            ' Once i reaches a positive iMax, iLast becomes i - 1
                                            ' and the loop stops; with a max of 10, iLast becomes
                                            ' 9 after the tenth result. Without a limit, iLast is
                                            ' not changed here.
                                            If iMax > 0 AndAlso i >= iMax Then
                                                oXMPPRequest.oXMPPStream.User.CurrentSearchResults.iLast = (i - 1)
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Catch ex As Exception

                                End Try
                            End If
                            ' The closing iq echoes the request id. First and last are written
                            ' only when the library's Count is above zero. Count is always
                            ' written, and it comes from the library's Count rather than from the
                            ' number of results in this page.
                            sResponse += XMPPRequest.BeginResponseHeader("iq", sId, "result", "", "", "")
                            sResponse += "<fin xmlns='" + PrimaryNameSpace + "'>"
                            sResponse += "<set xmlns='http://jabber.org/protocol/rsm'>"
                            If oXMPPRequest.oXMPPStream.User.CurrentSearchResults.Count() > 0 Then
                                sResponse += "<first index='" + CStr(oXMPPRequest.oXMPPStream.User.CurrentSearchResults.GetFirstIndex()) + "'>" + oXMPPRequest.oXMPPStream.User.CurrentSearchResults.GetFirst() + "</first>"
                                sResponse += "<last>" + oXMPPRequest.oXMPPStream.User.CurrentSearchResults.GetLast() + "</last>"
                            End If
                            sResponse += "<count>" + CStr(oXMPPRequest.oXMPPStream.User.CurrentSearchResults.Count()) + "</count>"
                            sResponse += "</set>"
                            sResponse += "</fin>"
                            sResponse += XMPPRequest.EndResponseHeader("iq")
                            ' Exit Select keeps a form request from falling into the prefs
                            ' handling below.
                            Exit Select
                        End If
                        ' A set without a data form is treated as a preferences request if it
                        ' holds a prefs element; otherwise it gets an empty result iq.
                        Dim oPrefs As System.Xml.XmlNode = oIQQuery.SelectSingleNode("mam2:prefs", oNSManager)
                        If Not oPrefs Is Nothing Then
                            Dim bAllowed As Boolean = False
                            If bAllowed Then
                                sResponse += XMPPRequest.BeginResponseHeader("iq", sId, "result", "", "", "")
                                sResponse += "  <prefs xmlns='" + PrimaryNameSpace + "' default='roster'>"
                                sResponse += "    <always/>"
                                sResponse += "    <never/>"
                                sResponse += "  </prefs>"
                                sResponse += XMPPRequest.EndResponseHeader("iq")
                            Else
                                ' A prefs request is answered with a cancel error carrying
                                ' feature-not-implemented.
                                sResponse += XMPPRequest.BeginResponseHeader("iq", sId, "error", "", "", "")
                                sResponse += "<error type='cancel'><feature-not-implemented xmlns='urn:ietf:params:xml:ns:xmpp-stanzas'/></error>"
                                sResponse += XMPPRequest.EndResponseHeader("iq")
                            End If
                        Else
                            sResponse += XMPPRequest.BeginResponseHeader("iq", sId, "result", "", "", "")
                            sResponse += XMPPRequest.EndResponseHeader("iq")
                        End If
                    End If
                Case "get"
                    ' A get request asks for the search form; a result needs no answer.

                    sResponse += XMPPRequest.BeginResponseHeader("iq", sId, "result", "", "", "")
                    ' The form offers the with, start and end fields that the set branch reads,
                    ' plus two more text fields. Start and end are plain text fields whose values
                    ' the set branch parses in the yyyy-MM-ddTHH:mm:ssZ form.
                    sResponse += "<query xmlns='" + PrimaryNameSpace + "'>"
                    sResponse += "  <x xmlns='jabber:x:data' type='form'>"
                    sResponse += "    <field type='hidden' var='FORM_TYPE'>"
                    sResponse += "      <value>" + PrimaryNameSpace + "</value>"
                    sResponse += "    </field>"
                    sResponse += "    <field type='jid-single' var='with'/>"
                    sResponse += "    <field type='text-single' var='start'/>"
                    sResponse += "    <field type='text-single' var='end'/>"
                    sResponse += "    <field type='text-single' var='urn:example:xmpp:free-text-search'/>"
                    sResponse += "    <field type='text-single' var='urn:example:xmpp:stanza-content'/>"
                    sResponse += "  </x>"
                    sResponse += "</query>"
                    sResponse += XMPPRequest.EndResponseHeader("iq")
            End Select
        Catch ex As Exception
            ' Any exception escaping either branch discards the partial reply and returns whatever
            ' HandleResponse builds for this query, namespace and id.
            sResponse = oXMPPRequest.HandleResponse(oIQQuery, sDefaultNamespace, sId)
        End Try

        Return sResponse
    End Function

    ''' <summary>
    ''' 	Writes log to text file. Creates the file if file does not exist.
    ''' </summary>
    ''' <param name="NewLogFileName"></param>
    ''' <param name="sLogLine"></param>
    Public Shared Sub AppendToLogFile(ByVal NewLogFileName As String, ByVal sLogLine As String)
        ' AppendText creates the file when it is absent and otherwise appends to it. The file is
        ' opened and closed on every call, so each line is written and flushed before the next
        ' message is archived.
        Dim oFile As System.IO.StreamWriter = System.IO.File.AppendText(NewLogFileName)

        If (Not oFile Is Nothing) Then
            ' Write line to file and flush
            oFile.WriteLine(sLogLine)
            oFile.Flush()
        End If

        ' Close file
        oFile.Close()
    End Sub

    ''' <summary>
    ''' Builds and creates, level by level, the folder MailRoot\Account\CHATROOT\User\[peer] that
    ''' holds one peer's logs; CreateDirectory does nothing for levels that already exist. Any
    ''' exception returns an empty string instead of throwing.
    ''' </summary>
    Public Shared Function GetArchivePath(ByRef oUser As XMPPUser, sJID As String) As String
        Dim sArchivePath As String

        Try
            sArchivePath = modConfig.GetMailRoot() & "\" & oUser.AccountName & "\CHATROOT"
            System.IO.Directory.CreateDirectory(sArchivePath)
            sArchivePath &= "\" & oUser.UserName
            System.IO.Directory.CreateDirectory(sArchivePath)
            Dim sFixJID As String
            sFixJID = "[" & sJID.Replace("/", "#").Replace("\", "#").Replace("?", "-") & "]"
            sArchivePath &= "\" & sFixJID
            System.IO.Directory.CreateDirectory(sArchivePath)
        Catch ex As Exception
            sArchivePath = ""
        End Try
        Return sArchivePath
    End Function

    Public Shared Function GetArchiveFileName(ByRef oUser As XMPPUser, oMsg As XMPPMessage, oRecipientJID As XMPPJID) As String
        ' Logs are split by peer folder and by the day of the message's utcTime, so a message on
        ' 2012-11-21 goes to that peer's 20121121.log.
        Return GetArchivePath(oUser, oRecipientJID.Serialize(False)) + "\" + Format(oMsg.utcTime, "yyyyMMdd") + ".log"
    End Function

    ''' <summary>
    ''' Builds one log record as a from element holding the message id, a new 32-digit hex uid from
    ''' the GUID N format, the TotalSecs value in s, and the body inserted as it stands.
    ''' </summary>
    Public Shared Function GetSendData(oMsg As XMPPMessage) As String
        Dim sActionText As String = "<from"

        sActionText += " id='" + oMsg.sId + "'"
        sActionText += " uid='" + Guid.NewGuid().ToString("N") + "'"
        sActionText += " s='" + CStr(oMsg.TotalSecs) + "'>"
        sActionText += "<body>" + oMsg.sBody + "</body></from>"
        Return sActionText
    End Function

    ''' <summary>
    ''' Uses the same record layout as GetSendData but in a to element, which is the only part of
    ''' the record that tells a received message apart from a sent one.
    ''' </summary>
    Public Shared Function GetRecvData(oMsg As XMPPMessage) As String
        Dim sActionText As String = "<to"

        sActionText += " id='" + oMsg.sId + "'"
        sActionText += " uid='" + Guid.NewGuid().ToString("N") + "'"
        sActionText += " s='" + CStr(oMsg.TotalSecs) + "'>"
        sActionText += "<body>" + oMsg.sBody + "</body></to>"
        Return sActionText
    End Function

    ''' <summary>
    ''' A sent message is filed under its recipient's JID and a received one under its sender's, so
    ''' both directions with the same peer JID share a folder and daily file.
    ''' </summary>
    Public Shared Sub ArchiveSendAction(ByRef oUser As XMPPUser, oMsg As XMPPMessage)
        XMPPArchive.AppendToLogFile(XMPPArchive.GetArchiveFileName(oUser, oMsg, oMsg.sTo), XMPPArchive.GetSendData(oMsg))
    End Sub
    Public Shared Sub ArchiveRecvAction(ByRef oUser As XMPPUser, oMsg As XMPPMessage)
        XMPPArchive.AppendToLogFile(XMPPArchive.GetArchiveFileName(oUser, oMsg, oMsg.sFrom), XMPPArchive.GetRecvData(oMsg))
    End Sub

    Public Sub doQueryRequest()
        '     <query xmlns='urn:xmpp:mam:2' queryid='f27'>
        '       <x xmlns='jabber:x:data' type='submit'>
        '         <field var='FORM_TYPE' type='hidden'>
        '           <value>urn:xmpp:mam:2</value>
        '         </field>
        '         <field var='with'>
        '           <value>juliet@capulet.example</value>
        '         </field>
        '         <field var='start'>
        '           <value>2010-06-07T00:00:00Z</value>
        '         </field>
        '         <field var='end'>
        '           <value>2010-07-07T13:23:54Z</value>
        '         </field>
        '         <field var='urn:example:xmpp:free-text-search'>
        '           <value>Balconies</value>
        '         </field>
        '         <field var='urn:example:xmpp:stanza-content'>
        '           <value>jabber:x:oob</value>
        '         </field>
        '       </x>
        '       <set xmlns='http://jabber.org/protocol/rsm'>
        '         <max>10</max>
        '       </set>
        '     </query>

    End Sub

    Public Sub doQuery()
    End Sub

End Class
