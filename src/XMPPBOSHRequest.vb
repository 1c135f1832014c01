''' <summary>
''' Pairs a request identifier with the XMPPRequest it carries, initially Nothing.
''' </summary>
Public Class XMPPBOSHRequest
    Public RequestId As String
    Public BOSHRequest As XMPPRequest = Nothing
End Class
