''' <summary>
''' Chat rooms keyed by lowercased node.
''' </summary>
Public Class XMPPChatRoomCollection
    Inherits Dictionary(Of String, XMPPChatRoom)

End Class
