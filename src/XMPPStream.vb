Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' One client's stream: a TCP connection, or the stream of a BOSH session, whose output waits
''' for the session's next HTTP answer.
''' </summary>
Public Class XMPPStream
    Public Enum StanzaState
        Complete
        StreamOpen
        StreamClose
        Closed
    End Enum

    Public User As XMPPUser
    Public Domain As String = ""
    Public Resource As String = ""
    Public CurrentStanza As String = ""
    Public FileTransfer As XMPPFile
    Public bActAsSurrogateForDiscoveryResult As Boolean = False
    Public oBOSHClient As XMPPBOSH

    Private ReadOnly m_oClient As TcpClient
    Private ReadOnly m_oNetStream As IO.Stream
    Private ReadOnly m_oReader As IO.StreamReader
    Private ReadOnly m_oOutput As New StringBuilder
    Private Shared ReadOnly m_oStreams As New List(Of XMPPStream)

    Public Sub New(ByVal oClient As TcpClient)
        m_oClient = oClient
        m_oNetStream = oClient.GetStream()
        m_oReader = New IO.StreamReader(m_oNetStream, New UTF8Encoding(False))
    End Sub

    Public Sub New(ByVal oBOSH As XMPPBOSH)
        oBOSHClient = oBOSH
        bActAsSurrogateForDiscoveryResult = True
    End Sub

    ''' <summary>
    ''' The full JID (user@domain/resource), or the bare JID when bRaw or before bind.
    ''' </summary>
    Public Function JID(ByVal bRaw As Boolean) As String
        If User Is Nothing Then
            Return ""
        End If
        If bRaw OrElse String.IsNullOrEmpty(Resource) Then
            Return User.GetRawJID()
        End If
        Return User.GetRawJID() & "/" & Resource
    End Function

    ''' <summary>
    ''' Gives the stream its resource, so that GetResourceStream finds it; it takes the place of
    ''' a stream bound to the same full JID before.
    ''' </summary>
    Public Sub Bind(ByVal sResource As String)
        Resource = sResource
        SyncLock m_oStreams
            m_oStreams.RemoveAll(Function(oStream) String.Equals(oStream.JID(False), JID(False), StringComparison.OrdinalIgnoreCase))
            m_oStreams.Add(Me)
        End SyncLock
    End Sub

    Public Sub Close()
        SyncLock m_oStreams
            m_oStreams.Remove(Me)
        End SyncLock
        If m_oClient IsNot Nothing Then
            m_oClient.Close()
        End If
    End Sub

    ''' <summary>
    ''' The bound stream of the full JID sJID, else one of the bare JID sJID; Nothing if none.
    ''' </summary>
    Public Shared Function GetResourceStream(ByVal sJID As String) As XMPPStream
        If String.IsNullOrEmpty(sJID) Then
            Return Nothing
        End If
        SyncLock m_oStreams
            Dim oRtn As XMPPStream = m_oStreams.FindLast(Function(oStream) String.Equals(oStream.JID(False), sJID, StringComparison.OrdinalIgnoreCase))
            If oRtn Is Nothing AndAlso Not sJID.Contains("/") Then
                oRtn = m_oStreams.FindLast(Function(oStream) String.Equals(oStream.JID(True), sJID, StringComparison.OrdinalIgnoreCase))
            End If
            Return oRtn
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads up to the end of the next top-level element into CurrentStanza. The stream header
    ''' and its end tag come alone, as StreamOpen and StreamClose.
    ''' </summary>
    Public Function ReadCompleteStanza() As StanzaState
        Dim oStanza As New StringBuilder
        Dim iDepth As Integer = 0
        If m_oReader Is Nothing Then
            Return StanzaState.Closed
        End If
        Do
            Dim iChar As Integer = m_oReader.Read()
            If iChar < 0 Then
                Return StanzaState.Closed
            End If
            If ChrW(iChar) <> "<"c Then
                If iDepth > 0 Then
                    oStanza.Append(ChrW(iChar))
                End If
                Continue Do
            End If
            Dim sTag As String = ReadTag()
            If sTag Is Nothing Then
                Return StanzaState.Closed
            ElseIf sTag.StartsWith("<?") OrElse sTag.StartsWith("<!") Then
                Continue Do
            ElseIf iDepth = 0 AndAlso sTag.StartsWith("<stream:stream", StringComparison.Ordinal) Then
                CurrentStanza = sTag
                Return StanzaState.StreamOpen
            ElseIf iDepth = 0 AndAlso sTag.StartsWith("</stream:stream", StringComparison.Ordinal) Then
                CurrentStanza = sTag
                Return StanzaState.StreamClose
            End If
            oStanza.Append(sTag)
            If sTag.StartsWith("</") Then
                iDepth -= 1
            ElseIf Not sTag.EndsWith("/>") Then
                iDepth += 1
            End If
            If iDepth <= 0 Then
                CurrentStanza = oStanza.ToString()
                Return StanzaState.Complete
            End If
        Loop
    End Function

    ''' <summary>
    ''' The rest of a tag whose "&lt;" was read, up to its closing "&gt;" outside quotes.
    ''' </summary>
    Private Function ReadTag() As String
        Dim oTag As New StringBuilder("<")
        Dim cQuote As Char = ChrW(0)
        Do
            Dim iChar As Integer = m_oReader.Read()
            If iChar < 0 Then
                Return Nothing
            End If
            Dim cNext As Char = ChrW(iChar)
            oTag.Append(cNext)
            If cQuote <> ChrW(0) Then
                If cNext = cQuote Then
                    cQuote = ChrW(0)
                End If
            ElseIf cNext = "'"c OrElse cNext = """"c Then
                cQuote = cNext
            ElseIf cNext = ">"c Then
                Return oTag.ToString()
            End If
        Loop
    End Function

    ''' <summary>
    ''' Writes sText to the client, or, on a BOSH stream, keeps it for the next answer.
    ''' </summary>
    Public Function SendToClient(ByVal sText As String, ByVal bFlush As Boolean, ByVal bLog As Boolean) As Boolean
        If bLog Then
            LogActivity("SEND: " & sText, User, JID(False), Nothing)
        End If
        Try
            SyncLock m_oOutput
                If m_oNetStream Is Nothing Then
                    m_oOutput.Append(sText)
                Else
                    Dim oBytes As Byte() = Encoding.UTF8.GetBytes(sText)
                    m_oNetStream.Write(oBytes, 0, oBytes.Length)
                    If bFlush Then
                        m_oNetStream.Flush()
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            LogActivity("Unable to send", User, JID(False), ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' What a BOSH stream kept since the last call.
    ''' </summary>
    Public Function TakeOutput() As String
        SyncLock m_oOutput
            Dim sRtn As String = m_oOutput.ToString()
            m_oOutput.Clear()
            Return sRtn
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the client's stanzas and hands each to an XMPPRequest until the stream ends.
    ''' </summary>
    Public Sub Run()
        Dim oRequest As New XMPPRequest(Me, False)
        Try
            Do
                Select Case ReadCompleteStanza()
                    Case StanzaState.StreamOpen
                        oRequest.OpenStream(CurrentStanza)
                    Case StanzaState.Complete
                        Dim oDoc As New Xml.XmlDocument With {.XmlResolver = Nothing}
                        oDoc.LoadXml(CurrentStanza)
                        oRequest.ProcessStanza(oDoc.DocumentElement)
                    Case StanzaState.StreamClose
                        SendToClient("</stream:stream>", True, True)
                        Exit Do
                    Case Else
                        Exit Do
                End Select
            Loop
        Catch ex As Exception
            LogActivity("Stream ended", User, JID(False), ex)
        Finally
            Close()
        End Try
    End Sub

    Public Shared Sub LogActivity(ByVal sText As String, ByVal oUser As XMPPUser, ByVal sJID As String, ByVal ex As Exception)
        Dim sLine As String = Date.Now.ToString("s") & " [" & If(String.IsNullOrEmpty(sJID) AndAlso oUser IsNot Nothing, oUser.Login, sJID) & "] " & sText
        If ex IsNot Nothing Then
            sLine &= ": " & ex.Message
        End If
        Console.WriteLine(sLine)
    End Sub

    ''' <summary>
    ''' " name='value'" with the value escaped for XML.
    ''' </summary>
    Public Shared Function WriteXMLAttribute(ByVal sName As String, ByVal sValue As String) As String
        Return " " & sName & "='" & Security.SecurityElement.Escape(If(sValue, "")) & "'"
    End Function
End Class
