''' <summary>
''' The service's shared state: organizations and the optional feature sets.
''' </summary>
Public Class XMPPData
    ''' <summary>
    ''' One collection serves the whole service; XMPPRequest gets each user's organization from it
    ''' by account name and user name.
    ''' </summary>
    Public Shared Organizations As New XMPPOrganizationCollection

    ''' <summary>
    ''' AddFeature skips any var that is already listed, so adding a feature set twice still leaves
    ''' one entry per var.
    ''' </summary>
    Public Shared Sub AddFileTransferFeatureSet(ByVal oList As XMPPFeatureList)
        oList.AddFeature("http://jabber.org/protocol/ibb", "In-Band Bytestreams", "XEP-0047", False)
    End Sub

    Public Shared Sub AddVideoFeatureSet(ByVal oList As XMPPFeatureList)
        oList.AddFeature("urn:xmpp:jingle:1", "Jingle", "XEP-0166", False)
        oList.AddFeature("urn:xmpp:jingle:apps:rtp:1", "Jingle RTP Sessions", "XEP-0167", False)
        oList.AddFeature("urn:xmpp:jingle:apps:rtp:video", "Jingle RTP Video", "XEP-0167", False)
    End Sub
End Class
