Imports System.Security.Cryptography

Public Class XMPPBind

    ''' <summary>
    ''' Looks up the session file for the client's SID first. If none is found, it falls back to
    ''' the mailbox settings of the user found by JID, whose token holds no RID, so the client's
    ''' stands in for it. Success needs both SID and RID to match the stored token. A mismatch or
    ''' no user gives Expired, and a stored token missing its SID or RID, or an expired mailbox
    ''' token, gives Failure. oValidationUser is replaced whenever a proxy user is looked up.
    ''' </summary>
    Public Shared Function IsAuthorized(ByRef oValidationUser As XMPPUser, oClientPreAuth As PreBindDetails) As AuthResult
        Dim oResult As AuthResult = AuthResult.Expired
        Dim oPreAuthSID As PreBindDetails = Nothing

        'Indexed Zimlets do not include the JID 
        'so we check for the SID within the request (in GetAuthSessionToken)
        oPreAuthSID = GetAuthSessionToken(oClientPreAuth.SId)

        If oPreAuthSID Is Nothing Then
            'if we cant find the SID by using the actual SID contained in the request header as 
            'this might be the INDEXED Version (which only happens during ZIMBRA integrations!)
            'check for an expired SID and initiate the re-authentication process
            'this ensures the inbox does not show up as username on first page load
            If oPreAuthSID Is Nothing Then
                If Not String.IsNullOrEmpty(oClientPreAuth.JId) Then
                    'get a validation user using the users JID
                    oValidationUser = XMPPUser.GetProxyUser(oClientPreAuth.JId, False)
                    'if we find an SID using the users JID, assign the details
                    'this will be a full SID not the indexed SID which exists within the Request
                    If oValidationUser IsNot Nothing Then
                        oPreAuthSID = GetAuthSessionID(oValidationUser.UserName, oValidationUser.AccountName)
                        If oPreAuthSID IsNot Nothing Then
                            oPreAuthSID.RId = oClientPreAuth.RId
                        End If
                    End If
                Else
                    oResult = AuthResult.Failure
                End If
            End If
        Else
            oValidationUser = XMPPUser.GetProxyUser(oPreAuthSID.Mailbox, oPreAuthSID.Postoffice, oPreAuthSID.JId)
        End If

        If Not oValidationUser Is Nothing Then
            'Match the Pre-Auth tokens
            If Not oPreAuthSID Is Nothing AndAlso Not String.IsNullOrEmpty(oPreAuthSID.SId) AndAlso Not String.IsNullOrEmpty(oPreAuthSID.RId) Then
                If oClientPreAuth.SId = oPreAuthSID.SId And oClientPreAuth.RId = oPreAuthSID.RId Then
                    XMPPStream.LogActivity("User authenticated via Session Token: " & oClientPreAuth.SId, oValidationUser, "", Nothing)
                    oResult = AuthResult.Success
                    'Ensure the original JID is set
                    oClientPreAuth.JId = oPreAuthSID.JId
                Else
                    oResult = AuthResult.Expired
                End If
            Else
                oResult = AuthResult.Failure
            End If
        Else
            oResult = AuthResult.Expired
        End If

        Return oResult
    End Function

#Region "Private Methods"
    ''' <summary>
    ''' Returns "" for a missing attribute, never Nothing.
    ''' </summary>
    Private Shared Function TryGetNamedItem(ByVal oNode As Xml.XmlNode, sItemName As String) As String
        Dim oAttributes As Xml.XmlAttribute = oNode.Attributes.GetNamedItem(sItemName)

        If Not oAttributes Is Nothing Then
            Return oAttributes.InnerText
        Else
            Return ""
        End If
    End Function

    Private Shared Function GetAuthSessionToken(sBOSHSID As String) As PreBindDetails
        Dim oAuthData As PreBindDetails = Nothing
        Dim sFileName As String = ""
        'The session id must be a plain file name (no path parts)
        If sBOSHSID IsNot Nothing AndAlso sBOSHSID.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
            Return oAuthData
        End If
        Try
            sFileName = CylaTia.Administration.modConfig.GetMailConfigDirectory("") & "\Auth\Chat\Sessions"
            ' The path is <mail config>\Auth\Chat\Sessions\<sid>.xml.
            sFileName += "\" & sBOSHSID & ".xml"
            Try
                Dim oXML As New Xml.XmlDocument
                oXML.Load(sFileName)
                'Since the basic auth function has already authenticated the user we can take FULL credentials from the SID file
                Dim oCreds As Xml.XmlNode = oXML.DocumentElement.SelectSingleNode("credentials")
                If Not oCreds Is Nothing Then
                    ' Expects credentials/credential[@type='pre'] under the root element. A
                    ' missing sid or rid attribute yields "", which IsAuthorized treats as
                    ' Failure.
                    Dim oCreDetails As Xml.XmlNode = oCreds.SelectSingleNode("credential[@type='pre']")

                    If Not oCreDetails Is Nothing Then
                        oAuthData = New PreBindDetails
                        oAuthData.Postoffice = TryGetNamedItem(oCreDetails, "postoffice")
                        oAuthData.Mailbox = TryGetNamedItem(oCreDetails, "mailbox")
                        oAuthData.RId = TryGetNamedItem(oCreDetails, "rid")
                        Try
                            oAuthData.SId = TryGetNamedItem(oCreDetails, "sid")
                        Catch ex As Exception
                            oAuthData.SId = sBOSHSID
                        End Try

                        Try
                            oAuthData.JId = TryGetNamedItem(oCreDetails, "jid")
                        Catch ex As Exception
                            oAuthData.JId = ""
                        End Try
                    End If
                End If
            Catch ex As Exception
                ' A missing or unreadable session file is deleted. Errors from the delete are
                ' swallowed by the outer Catch, and whatever was built, normally Nothing, is
                ' returned.
                System.IO.File.Delete(sFileName)
            End Try
        Catch ex As Exception
        End Try
        Return oAuthData
    End Function

    Private Shared Function GetAuthSessionID(sMailbox As String, sPostoffice As String) As PreBindDetails
        Dim oAuthData As PreBindDetails = Nothing
        Dim sFileName As String = ""
        'ITS MUCH QUICKER TO CHECK THE MAILBOX HEADERS FOR LOGON DETAILS
        'EVERY ATTEMPT TO LIST QUEUES ETC TAKES A VERY LONG TIME (ESP ON THE PRODUCTION SERVER)

        'We want to check the 'sid' on the incoming session request headers
        ' against that found in the Mailbox header file (for the mailbox)
        If Not String.IsNullOrEmpty(sMailbox) Then
            Dim bHasExpired As Boolean
            Dim iTTL As Integer
            Dim oMailbox As New CylaTia.Administration.Mailbox
            oMailbox.MailboxName = sMailbox
            oMailbox.Postoffice = sPostoffice

            'Identify the Pre-Authentication Token
            Dim sPreAuth As String = oMailbox.GetMailboxStringValue("XMPPValidationSID", "", True)
            ' Starts as expired, so an empty or non-numeric time also clears the token.
            bHasExpired = True
            iTTL = 3600
            'Identify if it has been removed or set
            If Not String.IsNullOrEmpty(sPreAuth) Then
                'Lookup if it is valid
                Dim sTime As String = oMailbox.GetMailboxStringValue("XMPPValidationTime", "", True)
                'If the token has been set, check that it is still within the 
                'default TTL of 60 minutes
                If Not String.IsNullOrEmpty(sTime) Then
                    ' The details are built before the expiry test, which drops them again.
                    oAuthData = New PreBindDetails
                    oAuthData.SId = oMailbox.GetMailboxStringValue("XMPPValidationSID", "", True)
                    oAuthData.Mailbox = oMailbox.MailboxName
                    oAuthData.Postoffice = oMailbox.Postoffice
                    oAuthData.ValidationTime = sTime
                    Dim dTokenTime As Double = 0
                    If Double.TryParse(sTime, dTokenTime) Then
                        ' The stored time is compared as whole Unix seconds (UTC). For
                        ' example, with a stored value of 1000, a current time of 4600 gives a
                        ' difference of 3600 and is still valid, while 4601 has expired.
                        Dim CNow As Integer = CInt((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds)
                        bHasExpired = (CNow - dTokenTime) > iTTL
                    End If
                End If
                'Clean up expired tokens (to avoid re-processing)
                If bHasExpired Then
                    XMPPStream.LogActivity("XMPP Pre-Authentication Token has expired (and will be cleared)", Nothing, "", Nothing)
                    oMailbox.SetMailboxStringValue("XMPPValidationSID", "")
                    oAuthData = Nothing
                End If
            Else
                XMPPStream.LogActivity("XMPP Pre-Authentication Token does not exist (because it was either not set or was expired)", Nothing, "", Nothing)
            End If
        End If
        Return oAuthData
    End Function
#End Region

#Region "Things that are normally in the XMPPClient but we are changing from Threaded to processed on request"
    ''' <summary>
    ''' Failure is 0, so it is the default value of an AuthResult.
    ''' </summary>
    Public Enum AuthResult
        Failure
        Success
        Expired
    End Enum

    ''' <summary>
    ''' Every string starts as "", so callers can test fields with String.IsNullOrEmpty without
    ''' checking for Nothing.
    ''' </summary>
    Public Class PreBindDetails
        Public SId As String
        Public RId As String
        Public JId As String
        Public Mailbox As String
        Public Postoffice As String
        Public ValidationTime As String
        Public Authorized As Boolean

        Public Sub New()
            SId = ""
            RId = ""
            JId = ""
            Mailbox = ""
            Postoffice = ""
            ValidationTime = ""
            Authorized = False
        End Sub
    End Class
#End Region
End Class
