Imports System.Xml
Imports System.IO

Public Class XMPPTransferIBB
 ''' <summary>
 ''' Starts or reuses the stream's XMPPFile, fills recipient, sender, sid and block size, then
 ''' either answers the IQ itself when the recipient's stream acts as a surrogate or forwards the
 ''' stanza and returns "" so the caller sends nothing.
 ''' </summary>
 Public Shared Function GetIBBOpenResponse(ByRef oXMPPStream As XMPPStream, ByRef oFileNode As XmlNode, sId As String) As String
  Dim sResponse As String
  sResponse = ""
  If Not oFileNode Is Nothing Then
   If oXMPPStream.FileTransfer Is Nothing Then
    oXMPPStream.FileTransfer = New XMPPFile
   End If

   If String.IsNullOrEmpty(oXMPPStream.FileTransfer.RecipientJID) Then
    ' An empty "to" means the open is aimed at the server or a BOSH client, so the recipient falls
    ' back to this stream's own JID.
    oXMPPStream.FileTransfer.RecipientJID = XMPPRequest.GetAttribute(oFileNode.ParentNode, "to")
    If String.IsNullOrEmpty(oXMPPStream.FileTransfer.RecipientJID) Then
     'Target is server / BOSH 
     oXMPPStream.FileTransfer.RecipientJID = oXMPPStream.JID(False)
    End If
   End If

   If String.IsNullOrEmpty(oXMPPStream.FileTransfer.SenderJID) Then
    oXMPPStream.FileTransfer.SenderJID = XMPPRequest.GetAttribute(oFileNode.ParentNode, "from")
   End If

   oXMPPStream.FileTransfer.FileId = XMPPRequest.GetAttribute(oFileNode, "sid")
   oXMPPStream.FileTransfer.FileBlockSize = XMPPRequest.GetAttribute(oFileNode, "block-size")

   oXMPPStream.FileTransfer.IsOpen = True
   ' The target stream found here is what the data and close handlers later check to choose
   ' between answering and forwarding.
   oXMPPStream.FileTransfer.TargetStream = XMPPStream.GetResourceStream(oXMPPStream.FileTransfer.RecipientJID)
   If oXMPPStream.FileTransfer.TargetStream.bActAsSurrogateForDiscoveryResult Then
    sResponse = XMPPRequest.IQStanzaResponse(oFileNode.ParentNode, sId, "result", oXMPPStream.JID(False), Nothing, Nothing)
   Else
    XMPPRequest.ForwardStanza(oFileNode.ParentNode, oXMPPStream.FileTransfer.RecipientJID, oXMPPStream)
    sResponse = ""
   End If

  Else
   ' With no open element the reply is a bare result IQ with only the id.
   sResponse = XMPPRequest.IQStanzaResponse(Nothing, sId, "result", Nothing, Nothing, Nothing)
  End If
  Return sResponse
 End Function
 ''' <summary>
 ''' Passes each chunk's text and "seq" value to the open transfer via AddData, then acknowledges it
 ''' locally for a surrogate target or forwards it to the "to" JID, falling back to the recipient
 ''' saved at open.
 ''' </summary>
 Public Shared Function GetIBBDataResponse(ByRef oXMPPStream As XMPPStream, ByRef DataNode As XmlNode, sId As String) As String
  Dim sResponse As String
  sResponse = ""

  If Not DataNode Is Nothing Then
   Dim sFileId As String
   sFileId = XMPPRequest.GetAttribute(DataNode, "sid")
   Dim sSeqNumber As String
   sSeqNumber = XMPPRequest.GetAttribute(DataNode, "seq")
   Dim sTarget As String
   sTarget = XMPPRequest.GetAttribute(DataNode.ParentNode, "to")
   If String.IsNullOrEmpty(sTarget) Then
    sTarget = oXMPPStream.FileTransfer.RecipientJID
   End If
   If oXMPPStream.FileTransfer IsNot Nothing Then
    oXMPPStream.FileTransfer.AddData(DataNode.InnerText, sSeqNumber)

    If Not oXMPPStream.FileTransfer.TargetStream Is Nothing AndAlso oXMPPStream.FileTransfer.TargetStream.bActAsSurrogateForDiscoveryResult Then
     sResponse = XMPPRequest.IQStanzaResponse(DataNode.ParentNode, sId, "result", oXMPPStream.JID(False), Nothing, Nothing)
    Else
     XMPPRequest.ForwardStanza(DataNode.ParentNode, sTarget, oXMPPStream)
    End If
   End If
  End If

  Return sResponse
 End Function
 ''' <summary>
 ''' For a surrogate target, assigns a GUID as TargetPath before calling Save and passing it to
 ''' GetStorageURL, then messages the recipient a storage link built from its BOSH referrer;
 ''' otherwise forwards the close.
 ''' </summary>
 Public Shared Function GetIBBCloseResponse(ByRef oXMPPStream As XMPPStream, ByRef CloseNode As XmlNode, sId As String) As String
  Dim sResponse As String
  sResponse = ""

  If Not CloseNode Is Nothing Then
   Dim sTarget As String
   sTarget = XMPPRequest.GetAttribute(CloseNode.ParentNode, "to")
   If String.IsNullOrEmpty(sTarget) Then
    sTarget = oXMPPStream.FileTransfer.RecipientJID
   End If
   If Not oXMPPStream.FileTransfer.TargetStream Is Nothing AndAlso oXMPPStream.FileTransfer.TargetStream.bActAsSurrogateForDiscoveryResult Then
    sResponse = XMPPRequest.IQStanzaResponse(CloseNode.ParentNode, sId, "result", oXMPPStream.JID(False), Nothing, Nothing)
    oXMPPStream.FileTransfer.TargetPath = System.Guid.NewGuid().ToString()
    oXMPPStream.FileTransfer.Save()
    Dim sURL As String
    sURL = XMPPBOSH.GetStorageURL(oXMPPStream.FileTransfer.TargetStream.oBOSHClient.Referrer, oXMPPStream.FileTransfer.TargetPath, oXMPPStream.FileTransfer.FileName)
    Dim sMessage As String
    sMessage = "You received a file: " & sURL
    Dim oMessage As XMPPMessage
    oMessage = New XMPPMessage(sMessage, oXMPPStream.JID(False), oXMPPStream.FileTransfer.TargetStream.JID(False))
    oXMPPStream.FileTransfer.TargetStream.SendToClient(oMessage.ToXML(), True, True)
   Else
    XMPPRequest.ForwardStanza(CloseNode.ParentNode, sTarget, oXMPPStream)
   End If

   ' Clearing FileTransfer makes the next open build a fresh XMPPFile with empty sender and
   ' recipient.
   If Not oXMPPStream.FileTransfer Is Nothing Then
    oXMPPStream.FileTransfer.IsOpen = False
    oXMPPStream.FileTransfer = Nothing
   End If
  End If
  Return sResponse
 End Function

End Class
