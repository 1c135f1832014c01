''' <summary>
''' A chat message as the archive keeps it. sBody is XML text, as the body stood in the stanza.
''' </summary>
Public Class XMPPMessage
    Public sId As String = Guid.NewGuid().ToString("N")
    Public sBody As String
    Public sFrom As XMPPJID
    Public sTo As XMPPJID
    Public utcTime As Date = Date.UtcNow

    Public Sub New(ByVal sBodyXML As String, ByVal sFromJID As String, ByVal sToJID As String)
        sBody = sBodyXML
        sFrom = XMPPJID.NewJID(sFromJID)
        sTo = XMPPJID.NewJID(sToJID)
    End Sub

    ''' <summary>
    ''' Whole Unix seconds of utcTime.
    ''' </summary>
    Public ReadOnly Property TotalSecs As Long
        Get
            Return CLng(Math.Floor((utcTime - New Date(1970, 1, 1)).TotalSeconds))
        End Get
    End Property

    ''' <summary>
    ''' Escapes plain text for XML.
    ''' </summary>
    Public Shared Function FilterBody(ByVal sText As String) As String
        Return Security.SecurityElement.Escape(If(sText, ""))
    End Function

    Public Function ToXML() As String
        Return "<message" & XMPPStream.WriteXMLAttribute("id", sId) & XMPPStream.WriteXMLAttribute("from", sFrom.Serialize(False)) &
            XMPPStream.WriteXMLAttribute("to", sTo.Serialize(False)) & " type='chat'><body>" & sBody & "</body></message>"
    End Function
End Class
