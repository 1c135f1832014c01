''' <summary>
''' A JID: node@domain/resource.
''' </summary>
Public Class XMPPJID
    Public Node As String = ""
    Public Domain As String = ""
    Public Resource As String = ""

    Public Shared Function NewJID(ByVal sJID As String) As XMPPJID
        Dim oRtn As New XMPPJID
        Dim sRest As String = If(sJID, "")
        ' The resource is split off at the first "/" before any "@" is looked for, so an "@"
        ' inside the resource stays there: "a@b/c@d" gives Node "a", Domain "b", Resource "c@d".
        Dim iPos As Integer = sRest.IndexOf("/"c)
        If iPos >= 0 Then
            oRtn.Resource = sRest.Substring(iPos + 1)
            sRest = sRest.Substring(0, iPos)
        End If
        iPos = sRest.IndexOf("@"c)
        If iPos >= 0 Then
            oRtn.Node = sRest.Substring(0, iPos)
            sRest = sRest.Substring(iPos + 1)
        End If
        ' Without an "@", everything left is the domain, and Nothing gives three empty parts.
        oRtn.Domain = sRest
        Return oRtn
    End Function

    ''' <summary>
    ''' The bare JID (node@domain) of sJID.
    ''' </summary>
    Public Shared Function GetRawJID(ByVal sJID As String) As String
        Return NewJID(sJID).Serialize(True)
    End Function

    ''' <summary>
    ''' The bare JID when bRaw, else the full JID.
    ''' </summary>
    Public Function Serialize(ByVal bRaw As Boolean) As String
        Dim sRtn As String = Domain
        ' A domain-only JID has no "@" prefix.
        If Not String.IsNullOrEmpty(Node) Then
            sRtn = Node & "@" & sRtn
        End If
        ' An empty resource is dropped, so "a@b/" serializes to "a@b" either way.
        If Not bRaw AndAlso Not String.IsNullOrEmpty(Resource) Then
            sRtn &= "/" & Resource
        End If
        Return sRtn
    End Function
End Class
