''' <summary>
''' A file sent by in-band bytestream: its blocks by seq, saved to the storage folder that
''' XMPPTransfer serves.
''' </summary>
Public Class XMPPFile
    Public RecipientJID As String
    Public SenderJID As String
    Public FileId As String
    Public FileBlockSize As String
    Public IsOpen As Boolean
    Public TargetStream As XMPPStream
    ''' <summary>
    ''' An in-band bytestream names no file, so the saved file gets this name.
    ''' </summary>
    Public FileName As String = "file.dat"
    Public TargetPath As String

    Private ReadOnly m_oBlocks As New SortedDictionary(Of Integer, Byte())

    Public Sub AddData(ByVal sBase64 As String, ByVal sSeq As String)
        m_oBlocks(CInt(sSeq)) = Convert.FromBase64String(sBase64)
    End Sub

    ''' <summary>
    ''' Writes the blocks in seq order to TargetPath\FileName in the storage folder.
    ''' </summary>
    Public Function Save() As String
        Dim sFile As String = XMPPTransfer.GetFilePath(TargetPath & "\" & FileName)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sFile))
        Using oFile As IO.FileStream = IO.File.Create(sFile)
            For Each oBlock As Byte() In m_oBlocks.Values
                oFile.Write(oBlock, 0, oBlock.Length)
            Next
        End Using
        Return sFile
    End Function
End Class
