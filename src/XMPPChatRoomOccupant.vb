''' <summary>
''' A user in a chat room under an alias.
''' </summary>
Public Class XMPPChatRoomOccupant
    Public OccupantStreamJID As String
    Public OccupantAlias As String
    Public Affiliation As String = "member"
    Public Role As String = "participant"

    Public Sub New(ByVal sOccupantJID As String, ByVal sAlias As String)
        OccupantStreamJID = sOccupantJID
        OccupantAlias = sAlias
    End Sub

    ''' <summary>
    ''' The occupant's connected stream, or Nothing.
    ''' </summary>
    Public Function GetStream() As XMPPStream
        Return XMPPStream.GetResourceStream(OccupantStreamJID)
    End Function
End Class
