Imports CylaTia.Administration

''' <summary>
''' A user of the service: a mailbox (UserName) of a post office (AccountName), or a user of a
''' foreign domain.
''' </summary>
Public Class XMPPUser
    Public Enum LoginParseResult
        Success
        Failure
        ForeignDomain
    End Enum

    Public Enum AuthenticationProvider
        CylaTia
        External
    End Enum

    Public Login As String
    Public Password As String
    Public ResourceIdentity As String
    Public UserName As String
    Public Domain As String
    Public AccountName As String
    Public bAuthenticated As Boolean = False
    Public CurrentSearchResults As XMPPArchiveLibrary

    Public Function GetRawJID() As String
        Return UserName & "@" & Domain
    End Function

    ''' <summary>
    ''' Splits Login into UserName and Domain; a login without a domain takes sDomain, else the
    ''' default domain. AccountName is the post office that serves the domain.
    ''' </summary>
    Public Function ParseLogin(ByVal sDomain As String, ByVal bStripOffDomain As Boolean) As LoginParseResult
        Dim sLogin As String = If(Login, "")
        Dim iAt As Integer = sLogin.IndexOf("@"c)
        If iAt >= 0 Then
            UserName = sLogin.Substring(0, iAt)
            Domain = sLogin.Substring(iAt + 1).ToLower()
        Else
            UserName = sLogin
            Domain = If(String.IsNullOrEmpty(sDomain), XMPPConfig.GetDefaultDomainName(), sDomain).ToLower()
        End If
        AccountName = ""
        If String.IsNullOrEmpty(UserName) Then
            Return LoginParseResult.Failure
        End If
        If bStripOffDomain Then
            Login = UserName
        End If
        If Mailbox.ListMailboxes(Domain, 1).Count = 0 Then
            Return LoginParseResult.ForeignDomain
        End If
        AccountName = Domain
        Return LoginParseResult.Success
    End Function

    ''' <summary>
    ''' CylaTia: checks Password against the mailbox's stored password, or, with
    ''' bRetrievePassword, fetches that password into Password. External: asks the sign-in
    ''' service of the foreign domain. Sets bAuthenticated. bForeignDomain tells the caller's
    ''' parse result; the provider alone decides here.
    ''' </summary>
    Public Function Authenticate(ByVal bRetrievePassword As Boolean, ByVal eProvider As AuthenticationProvider, ByVal bForeignDomain As Boolean) As Boolean
        If eProvider = AuthenticationProvider.External Then
            bAuthenticated = ExternalSignIn.Authenticate(Login, Password)
        Else
            Dim oMailbox As New Mailbox With {.MailboxName = UserName, .Postoffice = AccountName}
            Dim sStored As String = oMailbox.GetMailboxStringValue("Password", "", True)
            If bRetrievePassword Then
                Password = sStored
            End If
            bAuthenticated = Not String.IsNullOrEmpty(AccountName) AndAlso Not String.IsNullOrEmpty(sStored) AndAlso sStored = Password
        End If
        Return bAuthenticated
    End Function

    ''' <summary>
    ''' A user for the mailbox of sJID, or Nothing where there is no such mailbox.
    ''' </summary>
    Public Shared Function GetProxyUser(ByVal sJID As String, ByVal bAuthenticated As Boolean) As XMPPUser
        Dim oRtn As New XMPPUser With {.Login = XMPPJID.GetRawJID(sJID)}
        If oRtn.ParseLogin("", False) <> LoginParseResult.Success Then
            Return Nothing
        End If
        oRtn = GetProxyUser(oRtn.UserName, oRtn.AccountName, sJID)
        If oRtn IsNot Nothing Then
            oRtn.bAuthenticated = bAuthenticated
        End If
        Return oRtn
    End Function

    ''' <summary>
    ''' A user for mailbox sMailbox of sPostoffice, or Nothing where there is no such mailbox.
    ''' </summary>
    Public Shared Function GetProxyUser(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sJID As String) As XMPPUser
        If Not Mailbox.ListMailboxes(sPostoffice, -1).Exists(Function(oMailbox) String.Equals(oMailbox.MailboxName, sMailbox, StringComparison.OrdinalIgnoreCase)) Then
            Return Nothing
        End If
        Dim oJID As XMPPJID = XMPPJID.NewJID(sJID)
        Return New XMPPUser With {.UserName = sMailbox, .AccountName = sPostoffice, .Login = sMailbox & "@" & sPostoffice,
            .Domain = If(String.IsNullOrEmpty(oJID.Domain), sPostoffice, oJID.Domain.ToLower())}
    End Function
End Class
