Imports CylaTia.Services.XMPP.Xmpp.Client

Public Class XMPPAuth

    ''' <summary>
    ''' Holds the fields parsed from the client's DIGEST-MD5 response. Realm, digest-uri and authzid
    ''' stay Nothing when the client omits them; the other fields are checked for presence before
    ''' this is filled.
    ''' </summary>
    Private Class MD5_Step2
        Public NonceCount As String
        Public UserName As String
        Public QOP As String
        Public Response As String
        Public DigestURI As String
        Public Nonce, CNonce As String
        Public Authzid As String
        Public Realm As String
    End Class

    ''' <summary>
    ''' Returns True only when a stream is given and it already has a User; a Nothing stream counts
    ''' as not authenticated.
    ''' </summary>
    Public Shared Function UserHasAuthenticated(ByRef oXMPPStream As XMPPStream) As Boolean
        If (Not oXMPPStream Is Nothing) Then
            Return oXMPPStream.User IsNot Nothing
        End If
        Return False
    End Function

    ''' <summary>
    ''' Attaches an authenticated user to its session. Over HTTP binding, the result is whether
    ''' registering the BOSH session produced a session object. Otherwise, the stream's user is set
    ''' only if none is there yet, and the result is the user's own flag. An unauthenticated user
    ''' changes nothing and returns False.
    ''' </summary>
    Public Shared Function SetStreamUser(ByRef oRequest As XMPPRequest, ByRef oUser As XMPPUser, SessionId As String) As Boolean
        If oUser.bAuthenticated Then
            If oRequest.bHTTPBind Then
                ' We check the user here to confirm that the user is either a foreign or local user.
                ' We may want to reconsider this.
                Dim oBosh As XMPPBOSH = Nothing
                Dim iRes As XMPPBOSH.BOSHAuthResult = oRequest.RegisterAuthenticatedBOSHUser(oBosh, SessionId, XMPPBOSH.AuthenticationMethods.SASL, oUser, "")

                Return oBosh IsNot Nothing
            Else
                If oRequest.oXMPPStream.User Is Nothing Then
                    oRequest.oXMPPStream.User = oUser
                End If
            End If
        End If

        Return oUser.bAuthenticated
    End Function

    ''' <summary>
    ''' Splits a digest string into name and value pairs. A value is either unquoted, ending at a
    ''' comma, quote or whitespace, or quoted, in which case it may hold commas and spaces. For
    ''' example, username="juliet",nc=00000001,qop=auth yields username juliet, nc 00000001 and qop
    ''' auth. Keys are case-sensitive, so the lookups in AuthenticateMD5 need lowercase names.
    ''' </summary>
    Public Shared Function SplitArgs(ByVal sInput As String) As Dictionary(Of String, String)
        Dim args As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim oRegExpr As New System.Text.RegularExpressions.Regex("(?<tag>[^= \t\r\n]+)=(?:(?<data>[^,"" \t\r\n]+)|(?:""(?<data>[^""]*)"")),?" _
                                                                 , System.Text.RegularExpressions.RegexOptions.ExplicitCapture Or System.Text.RegularExpressions.RegexOptions.Compiled)
        ' Match every instance of tag="data" or tag=data in the input
        Dim oMatches As System.Text.RegularExpressions.MatchCollection = oRegExpr.Matches(sInput)
        For Each omatch As System.Text.RegularExpressions.Match In oMatches
            ' Set the matched tag to its data; a repeated tag keeps its last data
            args(omatch.Groups("tag").Value) = omatch.Groups("data").Value
        Next omatch
        ' return the filled dictionary
        Return args
    End Function

    ''' <summary>
    ''' The stream's Domain is the realm when it is set; a Nothing stream or an empty domain falls
    ''' back to the configured default domain.
    ''' </summary>
    Private Shared Function GetDigestRealm(ByRef oXMPPStream As XMPPStream) As String
        Dim sRealm As String = ""
        If oXMPPStream IsNot Nothing Then
            sRealm = oXMPPStream.Domain
        End If
        If String.IsNullOrEmpty(sRealm) Then
            sRealm = XMPPConfig.GetDefaultDomainName()
        End If
        Return sRealm
    End Function

    ''' <summary>
    ''' Runs one DIGEST-MD5 exchange in order: send a challenge with a fresh nonce, read the
    ''' client's response, check its fields, look up the user, recompute the digest and compare,
    ''' then send rspauth, wait for one more stanza and attach the user. Every failure path returns
    ''' False. When the stream already has a user, or a stanza read is incomplete, the function
    ''' reaches its end without a Return and so also yields False.
    ''' </summary>
    Public Shared Function AuthenticateMD5(ByRef AuthNode As Xml.XmlNode, ByRef oRequest As XMPPRequest, ByRef oXMPPStream As XMPPStream) As Boolean
        If (Not oXMPPStream Is Nothing) Then
            If UserHasAuthenticated(oRequest.oXMPPStream) = False Then

                Dim oChallenge As SaslChallenge
                Dim sInitialText, enc64, sSid, sNonce, sRealm, sRSPResponse As String
                sSid = XMPPRequest.GetAttribute(AuthNode.ParentNode, "sid")
                ' The challenge depends on the domain (its realm)
                ' A fresh random nonce for each challenge, so that a response to an earlier one fails
                Dim oNonceBytes(15) As Byte
                System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(oNonceBytes)
                ' Sixteen random bytes become 32 lowercase hex digits: BitConverter gives pairs
                ' such as 0A-FF, the dashes are removed and the letters lowered, giving 0aff.
                sNonce = BitConverter.ToString(oNonceBytes).Replace("-", "").ToLower()
                sRealm = GetDigestRealm(oXMPPStream)
                sRSPResponse = ""
                oChallenge = New SaslChallenge("md5-sess", "utf-8", sNonce, "auth", sRealm)
                ' The challenge text takes the form
                ' realm="example.org",nonce="...",qop="auth",charset=utf-8,algorithm=md5-sess and
                ' is sent base64 encoded.
                sInitialText = String.Format("realm=""{0}"",nonce=""{1}"",qop=""{2}"",charset={3},algorithm={4}", oChallenge.Realm, oChallenge.Nonce, oChallenge.Qop, oChallenge.Charset, oChallenge.Algorithm)
                enc64 = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(sInitialText))

                ' send encoded text
                Dim sSend As String = "<challenge xmlns='urn:ietf:params:xml:ns:xmpp-sasl'>" + enc64 + "</challenge>"
                oRequest.SendToClient(sSend)

                If (oXMPPStream.ReadCompleteStanza = XMPPStream.StanzaState.Complete) Then
                    Dim oInitResponse As New Xml.XmlDocument()
                    oInitResponse.XmlResolver = Nothing
                    oInitResponse.LoadXml(oXMPPStream.CurrentStanza)
                    Dim encoded64response, sChallResponse As String
                    ' The response element's text is base64. Text that is not valid base64 makes
                    ' FromBase64String throw, and nothing in this method catches the exception.
                    encoded64response = oInitResponse.DocumentElement.InnerText
                    sChallResponse = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(encoded64response))

                    ' Get Response for server
                    Dim req As Dictionary(Of String, String) = SplitArgs(sChallResponse)
                    ' A response that lacks a field that the digest needs fails
                    For Each sField As String In {"username", "nc", "nonce", "cnonce", "qop", "response"}
                        If Not req.ContainsKey(sField) Then
                            Return False
                        End If
                    Next

                    ' Send Response to server
                    ' Parse client response
                    Dim RESP As New MD5_Step2()
                    RESP.UserName = req("username")
                    RESP.NonceCount = req("nc")
                    RESP.Nonce = req("nonce")
                    RESP.CNonce = req("cnonce")
                    RESP.QOP = req("qop")
                    RESP.Response = req("response")
                    req.TryGetValue("realm", RESP.Realm)
                    req.TryGetValue("digest-uri", RESP.DigestURI)
                    req.TryGetValue("authzid", RESP.Authzid)
                    ' Perform authentication
                    Dim oUserCandidate As New XMPPUser()
                    oUserCandidate.Login = RESP.UserName
                    oUserCandidate.Domain = sRealm

                    ' A login that cannot be parsed against the realm fails at once. Every other
                    ' parse result, foreign domains included, goes on to the local provider check.
                    Select Case oUserCandidate.ParseLogin(sRealm, False)
                        Case XMPPUser.LoginParseResult.Failure
                            Return False
                        Case Else
                            Console.WriteLine("Login:" + oUserCandidate.Login)
                            Console.WriteLine("Domain:" + oUserCandidate.Domain)
                            Console.WriteLine("UserName:" + oUserCandidate.UserName)
                            Console.WriteLine("AccountName:" + oUserCandidate.AccountName)
                            Console.WriteLine("Auth: Digest")
                            ' The digest is computed only when the local Authenticate call returns
                            ' True. It is built from the user's Password and the client's own
                            ' realm, nonce, cnonce, qop, digest-uri and authzid.
                            If oUserCandidate.Authenticate(True, XMPPUser.AuthenticationProvider.CylaTia, False) Then
                                Dim oMD5Proc As MD5Processor = New MD5Processor(oUserCandidate.Login, oUserCandidate.Password, RESP.Realm, RESP.Nonce, RESP.CNonce, RESP.QOP, RESP.DigestURI, RESP.Authzid)

                                ' Validate the nonce that was issued, and the password
                                Dim autResp As String = oMD5Proc.GetResponse()
                                ' Both checks must hold: the nonce the client echoed must equal
                                ' the one issued in this same call, and the recomputed response
                                ' must equal the client's.
                                oUserCandidate.bAuthenticated = RESP.Nonce = oChallenge.Nonce AndAlso autResp = RESP.Response

                                If oUserCandidate.bAuthenticated Then
                                    ' Send proof response
                                    sRSPResponse = oMD5Proc.GetFinalResponse()
                                    Dim data As String = String.Format("rspauth={0}", sRSPResponse)
                                    Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
                                    enc64 = System.Convert.ToBase64String(bytes)
                                    sSend = "<challenge xmlns='urn:ietf:params:xml:ns:xmpp-sasl'>" + enc64 + "</challenge>"
                                    oXMPPStream.SendToClient(sSend, True, True)

                                    If oXMPPStream.ReadCompleteStanza <> XMPPStream.StanzaState.Complete Then
                                        Return False
                                    End If

                                    Return SetStreamUser(oRequest, oUserCandidate, sSid)
                                End If
                                sSend = "<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'/>"
                                oXMPPStream.SendToClient(sSend, True, True)
                                Return False
                            End If

                            Return False
                    End Select
                End If
            End If
        Else
            Return False
        End If
    End Function


    ''' <summary>
    '''     <auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='PLAIN'>AHJvbWVvAHJcM2w=</auth>
    ''' </summary>
    ''' <param name="AuthNode"></param>
    ''' <param name="oRequest"></param>
    ''' <returns></returns>
    Public Shared Function AuthenticatePlain(ByRef AuthNode As Xml.XmlNode, ByRef oRequest As XMPPRequest) As Boolean
        ' Handles SASL PLAIN, whose payload is an authzid, a login and a password separated by NUL
        ' characters. A stream that already has a user is refused.
        If UserHasAuthenticated(oRequest.oXMPPStream) = False Then
            Dim oCurrentUser As New XMPPUser()
            Dim sEncodedAuth As String = AuthNode.InnerText
            Dim decbuff As Byte() = System.Convert.FromBase64String(sEncodedAuth)
            Dim sAuth As String = System.Text.Encoding.UTF8.GetString(decbuff)
            ' Splitting on NUL maps a payload such as NUL juliet NUL pw to the parts empty, juliet
            ' and pw. Part zero becomes ResourceIdentity, part one Login and part two Password.
            Dim sAuthArray() As String = sAuth.Split(ControlChars.NullChar)
            ' A payload with fewer than two NULs gets its missing parts as Nothing, and fails below
            ReDim Preserve sAuthArray(Math.Max(sAuthArray.Length - 1, 2))
            ' There may be some tests we need to do on the domain.
            ' See if there is an HTTP bind and then match the login to the login domain.
            Dim sSid, CurRid As String

            sSid = XMPPRequest.GetAttribute(AuthNode.ParentNode, "sid")
            CurRid = XMPPRequest.GetAttribute(AuthNode.ParentNode, "rid")
            oCurrentUser.ResourceIdentity = sAuthArray(0)
            oCurrentUser.Login = sAuthArray(1)
            If String.IsNullOrEmpty(oCurrentUser.Login) = False Then

                oCurrentUser.Password = sAuthArray(2)

                ' An empty password, or the literal text null over HTTP binding, switches to
                ' session-id authentication. The BOSH session named by sid and rid is checked for
                ' the login instead of a password.
                If ((oRequest.bHTTPBind) And (oCurrentUser.Password = "null")) Or String.IsNullOrEmpty(oCurrentUser.Password) Then
                    ' Need to do some checks here, for NULL password, all we do is authenticate the Session Id
                    ' Perhaps we need to build up a session ID list, this is done at the moment in the XMPP class.
                    Dim sUserCandidate As String = oCurrentUser.Login
                    ' The login, or failing that the authzid, must contain @ before the session
                    ' check is tried; the login is what is passed to that check.
                    If sUserCandidate.Contains("@") = False Then
                        sUserCandidate = oCurrentUser.ResourceIdentity
                    End If
                    If sUserCandidate.Contains("@") Then

                        Dim oBosh As XMPPBOSH = Nothing
                        oRequest.Authenticate_BOSHSessionId(oBosh, sSid, oCurrentUser.Login, CurRid)
                        oCurrentUser.bAuthenticated = oBosh IsNot Nothing
                    Else
                        oCurrentUser.bAuthenticated = False
                    End If
                Else
                    If String.IsNullOrEmpty(oCurrentUser.Password) = False Then
                        ' See if we can derive the domain

                        Dim sDomain As String = ""
                        If String.IsNullOrEmpty(oCurrentUser.ResourceIdentity) = False Then
                            Dim sResParts As String()

                            sResParts = oCurrentUser.ResourceIdentity.Split("@"c)
                            If sResParts.Length = 2 Then
                                sDomain = sResParts(1)
                            End If
                        End If

                        If String.IsNullOrEmpty(sDomain) Then
                            sDomain = oRequest.GetDomainName()
                        End If

                        Select Case oCurrentUser.ParseLogin(sDomain, False)
                            Case XMPPUser.LoginParseResult.Success
                                Console.WriteLine("Login:" + oCurrentUser.Login)
                                Console.WriteLine("Domain:" + oCurrentUser.Domain)
                                Console.WriteLine("UserName:" + oCurrentUser.UserName)
                                Console.WriteLine("AccountName:" + oCurrentUser.AccountName)
                                Console.WriteLine("Auth: Plain")

                                ' The return value of Authenticate is not used here; the flag
                                ' later read by SetStreamUser is whatever the user object holds
                                ' afterwards.
                                oCurrentUser.Authenticate(False, XMPPUser.AuthenticationProvider.CylaTia, False)
                            Case XMPPUser.LoginParseResult.ForeignDomain
                                ' A login for a foreign domain is checked with the external
                                ' provider. Even when that check succeeds, it is accepted only
                                ' over HTTP binding and marked unauthenticated on a direct stream.
                                ' If the external check fails, the flag is left as it was.
                                If oCurrentUser.Authenticate(False, XMPPUser.AuthenticationProvider.External, True) Then
                                    If oRequest.bHTTPBind Then
                                        oCurrentUser.bAuthenticated = True
                                    Else
                                        oCurrentUser.bAuthenticated = False
                                    End If
                                End If

                            Case Else
                                oCurrentUser.bAuthenticated = False
                        End Select
                    Else
                        oCurrentUser.bAuthenticated = False
                    End If
                End If
            Else
                oCurrentUser.bAuthenticated = False
            End If

            ' Every branch of the login checks ends here, so SetStreamUser decides the outcome
            ' from the flag set above and, for HTTP binding, from the session registration.
            Return SetStreamUser(oRequest, oCurrentUser, sSid)

        Else
            ' A stream that already has a user gets no new login; the attempt is only logged.
            XMPPStream.LogActivity("Must Log off or close stream first", Nothing, "", Nothing)
            Return False
        End If
    End Function

End Class
