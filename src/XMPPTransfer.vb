Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CylaTia.Administration

Friend Class XMPPTransfer

 ''' <summary>
 ''' Holds only shared helpers; the private constructor keeps callers from creating instances.
 ''' </summary>
 Public Class UriExtensions
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Each match is a '?', '&amp;' or '|' followed by a name of word characters or dots, then '=',
  ''' then a value that runs up to the next '?', '|', '^' or '&amp;'.
  ''' </summary>
  Private Shared ReadOnly _regex As Regex = New Regex("[?|&]([\w\.]+)=([^?|^&]+)")

  ''' <summary>
  ''' Walks every regex match over path and query in order, so "/x?a=1&amp;b=2" gives a→"1" and
  ''' b→"2"; values stay URL-escaped, and a repeated name makes Dictionary.Add throw.
  ''' </summary>
  Public Shared Function ParseQueryString(uri As Uri) As Dictionary(Of String, String)
   Dim match As Match = _regex.Match(uri.PathAndQuery)
   Dim parameters As Dictionary(Of String, String) = New Dictionary(Of String, String)()
   While match.Success
    parameters.Add(match.Groups(1).Value, match.Groups(2).Value)
    match = match.NextMatch()
   End While
   Return parameters
  End Function
 End Class

 ''' <summary>
 ''' Takes the text after the first ';' and then after its first '=' and prefixes "--", so
 ''' "multipart/form-data; boundary=abc" gives "--abc"; a content type without both separators
 ''' throws IndexOutOfRangeException.
 ''' </summary>
 Private Shared Function GetBoundary([ctype] As String) As String
  Return "--" & [ctype].Split(New Char() {";"c})(1).Split(New Char() {"="c})(1)
 End Function

 ''' <summary>
 ''' Streams the first multipart part of input into a file named "data" in the working directory,
 ''' overwriting it, and throws when the start boundary, the four header lines or the end boundary
 ''' cannot be found.
 ''' </summary>
 Private Shared Sub SaveFile(enc As Encoding, boundary As String, input As Stream)
  Dim boundaryBytes As Byte() = enc.GetBytes(boundary)
  Dim boundaryLen As Integer = boundaryBytes.Length

  Using output As New FileStream("data", FileMode.Create, FileAccess.Write)
   Dim buffer As Byte() = New Byte(1023) {}
   Dim len As Integer = input.Read(buffer, 0, 1024)
   Dim startPos As Integer = -1

   ' Find start boundary
   While True
    If len = 0 Then
     Throw New Exception("Start Boundaray Not Found")
    End If

    startPos = IndexOf(buffer, len, boundaryBytes)

    If startPos >= 0 Then
     Exit While
    Else
     ' Keeps the last boundaryLen bytes at the front and reads after them, so a boundary split
     ' across two reads can still be matched.
     Array.Copy(buffer, len - boundaryLen, buffer, 0, boundaryLen)
     len = input.Read(buffer, boundaryLen, 1024 - boundaryLen)
    End If
   End While

   ' Skip four lines (Boundary, Content-Disposition, Content-Type, and a blank)
   Dim i As Integer = 0
   While True
    If len = 0 Then
     Throw New Exception("Preamble not Found.")
    End If

    ' Searches for the first byte of the encoded LF from the current position; after the fourth
    ' LF, startPos points at the first byte of the part body.
    startPos = Array.IndexOf(buffer, enc.GetBytes(vbLf)(0), startPos)

    If startPos >= 0 Then
     startPos += 1

     i += 1
     If i > 3 Then
      Exit While
     End If
    Else
     len = input.Read(buffer, 0, 1024)
    End If
   End While

   ' Moves the body bytes to the start of the buffer so the end-boundary search works on offset
   ' zero.
   Array.Copy(buffer, startPos, buffer, 0, len - startPos)
   len = len - startPos

   'Write the rest of the buffer, completely, until the ending boundary is 
   'found. The -2 accounts for the trailing CR LF before the boundary.
   While True
    Dim endPos As Integer = IndexOf(buffer, len, boundaryBytes)
    If endPos >= 0 Then
     If endPos > 0 Then
      output.Write(buffer, 0, endPos - 2)
     End If
     Exit While
    ElseIf len <= boundaryLen Then
     ' With no boundary found and no more than boundaryLen bytes left, the input has ended before
     ' the closing boundary.
     Throw New Exception("End Boundaray Not Found")
    Else
     ' Writes everything but the last boundaryLen bytes and carries those forward; with a 5-byte
     ' boundary and 1024 buffered bytes, 1019 are written and 5 are kept for the next search.
     output.Write(buffer, 0, len - boundaryLen)
     Array.Copy(buffer, len - boundaryLen, buffer, 0, boundaryLen)
     len = boundaryLen + input.Read(buffer, boundaryLen, 1024 - boundaryLen)
    End If
   End While
  End Using
 End Sub

 ''' <summary>
 ''' Tries every start from 0 to len minus the boundary length and returns the first full match;
 ''' when len is shorter than the boundary the loop never runs and -1 is returned.
 ''' </summary>
 Private Shared Function IndexOf(buffer As Byte(), len As Integer, boundaryBytes As Byte()) As Integer
  For i As Integer = 0 To len - boundaryBytes.Length
   Dim match As Boolean = True
   Dim j As Integer = 0
   While j < boundaryBytes.Length AndAlso match
    match = (buffer(i + j) = boundaryBytes(j))
    j += 1
   End While
   If match Then
    Return i
   End If
  Next
  Return -1
 End Function

 ''' <summary>
 ''' Builds MailRoot\&lt;account name or PUBLIC&gt;\CHATROOT\&lt;relative path&gt;, creating the
 ''' first two folders but not the relative path's own folders; "\a\b.txt" with no user gives
 ''' MailRoot\PUBLIC\CHATROOT\a\b.txt.
 ''' </summary>
 Public Shared Function GetFilePath(sRelativePath As String, Optional oUser As XMPPUser = Nothing) As String
  Dim sMailRoot As String
  sMailRoot = modConfig.GetMailRoot
  Dim sTargetPath As String
  sTargetPath = ""
  If Not oUser Is Nothing Then
   sTargetPath = oUser.AccountName
  End If
  If String.IsNullOrEmpty(sTargetPath) Then
   sTargetPath = "PUBLIC"
  End If
  Dim sRoot As String
  sRoot = sMailRoot & "\" & sTargetPath
  Directory.CreateDirectory(sRoot)
  sRoot = sRoot & "\CHATROOT"
  Directory.CreateDirectory(sRoot)
  ' Adds a separator only when the relative path lacks one, so both "a.txt" and "\a.txt" join with
  ' a single backslash.
  If Not sRelativePath.StartsWith("\") Then
   sRoot = sRoot & "\"
  End If
  sRoot = sRoot & sRelativePath
  Return sRoot
 End Function

 Public Shared Function GetPhysicalPath(ByRef sTargetPath As String, oURI As Uri, Optional oUser As XMPPUser = Nothing) As Boolean
  Dim sFilePath As String
  ' Swaps the "/http-bind/storage/" prefix for "/", turns slashes into backslashes and then
  ' unescapes, so "/http-bind/storage/abc/f%20x.txt" becomes "\abc\f x.txt".
  sFilePath = Uri.UnescapeDataString(oURI.AbsolutePath.Replace("/http-bind/storage/", "/").Replace("/", "\"))
  ' Rejects an empty result or any path containing "..", leaving sTargetPath untouched; on success
  ' sTargetPath is set through ByRef.
  If Not String.IsNullOrEmpty(sFilePath) AndAlso Not sFilePath.Contains("..") Then
   sTargetPath = GetFilePath(sFilePath, oUser)
   Return True
  Else
   Return False
  End If
 End Function

 ''' <summary>
 ''' Returns True with no header check when the upload-authentication setting is 0; otherwise
 ''' decodes a Basic header as ISO-8859-1, splits at the first ':', and asks XMPPUser to parse the
 ''' login with the domain stripped and to authenticate it.
 ''' </summary>
 Public Shared Function ValidateCredentials(ByRef oRequest As HttpListenerRequest) As Boolean
  Dim bret As Boolean
  bret = False
  If (XMPPConfig.GetUploadAuthentication() = 0) Then
   Return True
  End If

  Try
   Dim auth As String = oRequest.Headers("Authorization")
   If Not String.IsNullOrEmpty(auth) AndAlso auth.StartsWith("Basic") Then
    Dim encodedUsernamePassword As String = auth.Substring("Basic ".Length).Trim()
    Dim oEncoding As Encoding = System.Text.Encoding.GetEncoding("iso-8859-1")
    Dim usernamePassword As String = oEncoding.GetString(Convert.FromBase64String(encodedUsernamePassword))

    ' With no ':' the index is -1 and Substring throws, which the Catch below turns into False, as
    ' it does for malformed Base64.
    Dim separatorIndex As Int32 = usernamePassword.IndexOf(":"c)

    Dim oTestUser As XMPPUser
    oTestUser = New XMPPUser()
    oTestUser.Login = usernamePassword.Substring(0, separatorIndex)
    oTestUser.Password = usernamePassword.Substring(separatorIndex + 1)
    Dim bStripOffDomain As Boolean = True

    Dim oParseResult As XMPPUser.LoginParseResult
    oParseResult = oTestUser.ParseLogin(Nothing, bStripOffDomain)
    If oParseResult = XMPPUser.LoginParseResult.Success Then
     bret = oTestUser.Authenticate(False, XMPPUser.AuthenticationProvider.CylaTia, False)
     If bret Then
      XMPPStream.LogActivity("HTTP Storage::Validated credentials for " & oTestUser.Login, Nothing, "", Nothing)
     Else
      XMPPStream.LogActivity("HTTP Storage:: Unable to validate credentials for " & oTestUser.Login, Nothing, "", Nothing)
     End If
    Else
     XMPPStream.LogActivity("HTTP Storage::Unable to validate credentials for " & oTestUser.Login & " with domain: " & oTestUser.Domain & ". Result=" & oParseResult.ToString(), Nothing, "", Nothing)
    End If
   End If
  Catch ex As Exception
   bret = False
  End Try

  Return bret
 End Function

 ''' <summary>
 ''' Sends a 401 with a Basic realm so HTTP clients prompt for credentials and retry with an
 ''' Authorization header; the return value is always True.
 ''' </summary>
 Private Shared Function IssueChallenge(ByRef oResponse As HttpListenerResponse) As Boolean
  oResponse.AddHeader("WWW-Authenticate", "Basic realm=""XMPPStorage""")
  oResponse.StatusCode = 401
  oResponse.StatusDescription = "Authorization Required"
  XMPPService.WriteResponse(oResponse, "Authentication is required", Nothing, Nothing, Nothing)
  XMPPStream.LogActivity("HTTP Storage::Authentication is required", Nothing, "", Nothing)
  Return True
 End Function

 ''' <summary>
 ''' Dispatches on the lowercased HTTP method: OPTIONS gets an empty reply, PUT needs credentials
 ''' and stores the body, GET returns a stored file, and any other method or any exception escaping
 ''' the branches gets a 403.
 ''' </summary>
 Public Shared Sub ProcessStorageRequest(ByRef oRequest As HttpListenerRequest, ByRef oResponse As HttpListenerResponse)
  Dim sPathAndQuery As String
  sPathAndQuery = oRequest.Url.PathAndQuery.ToLower
  Try
   XMPPStream.LogActivity("HTTP Storage::Processing: " & oRequest.HttpMethod & " " & sPathAndQuery, Nothing, "", Nothing)
   Select Case oRequest.HttpMethod.ToLower()
    Case "options"
     XMPPService.WriteResponse(oResponse, "", Nothing, Nothing, Nothing)
     Return
    Case "put"
     If ValidateCredentials(oRequest) Then
      Dim sFile As String
      sFile = Nothing
      ' Passing Nothing as the user maps every upload and download under the PUBLIC folder.
      If Not GetPhysicalPath(sFile, oRequest.Url, Nothing) Then
       oResponse.StatusCode = 403
       oResponse.StatusDescription = "Forbidden"
       XMPPService.WriteResponse(oResponse, "", Nothing, Nothing, Nothing)
       XMPPStream.LogActivity("HTTP Storage::PUT Failed", Nothing, "", Nothing)
       Return
      End If

      Dim sFileDir As String
      sFileDir = Path.GetDirectoryName(sFile)
      Directory.CreateDirectory(sFileDir)
      Dim buffer As Byte()

      ' ContentLength64 is -1 when the request has no declared length; a length above
      ' Integer.MaxValue makes Convert.ToInt32 throw, which the outer Catch answers with 403.
      Dim iContentLength As Integer = Convert.ToInt32(oRequest.ContentLength64)
      ' A zero-length body creates no file yet still answers 201.
      If iContentLength > 0 Then
       Using binaryReader As New BinaryReader(oRequest.InputStream)
        buffer = binaryReader.ReadBytes(iContentLength)
        File.WriteAllBytes(sFile, buffer)
       End Using
      ElseIf iContentLength < 0 Then
       ' A chunked body has no length: copy it to its end
       Using oFileStream As FileStream = File.Create(sFile)
        oRequest.InputStream.CopyTo(oFileStream)
       End Using
      End If

      oResponse.StatusCode = 201
      oResponse.StatusDescription = "Created"
      XMPPService.WriteResponse(oResponse, "", Nothing, Nothing, Nothing)
      XMPPStream.LogActivity("HTTP Storage::PUT Success", Nothing, "", Nothing)
     Else
      IssueChallenge(oResponse)
     End If
    Case "get"

     ' GET performs no credential check before mapping and serving the path.
     Dim sFilePath As String
     sFilePath = Nothing
     If Not GetPhysicalPath(sFilePath, oRequest.Url, Nothing) Then
      XMPPStream.LogActivity("HTTP Storage::Unable to map path: URL: " & sPathAndQuery & ", Physical Path: " & sFilePath, Nothing, "", Nothing)
      oResponse.StatusCode = 404
      oResponse.StatusDescription = "404 Not Found"
      XMPPService.WriteResponse(oResponse, oResponse.StatusDescription, Nothing, Nothing, Nothing)
      Return
     End If
     XMPPStream.LogActivity("HTTP Storage::Returning File: URL: " & sPathAndQuery & ", Physical Path: " & sFilePath, Nothing, "", Nothing)

     If File.Exists(sFilePath) Then
      Try
       oResponse.ContentType = "application/octet-stream"
       Dim sFileName As String
       sFileName = Path.GetFileName(sFilePath)
       If Not String.IsNullOrEmpty(sFileName) Then
        oResponse.AddHeader("Content-Disposition", "attachment; filename=""" & sFileName & """")
       End If
       Using binaryWriter As New BinaryWriter(oResponse.OutputStream)
        ' Loads the whole file into memory before writing it to the response stream.
        Dim fileBytes As Byte() = File.ReadAllBytes(sFilePath)
        binaryWriter.Write(fileBytes)
       End Using

       oResponse.StatusCode = 200
       XMPPStream.LogActivity("HTTP Storage::Sent File: " & sFilePath, Nothing, "", Nothing)
      Catch ex As Exception
       XMPPStream.LogActivity("HTTP Storage::Error Accessing: " & sFilePath, Nothing, "", Nothing)
       oResponse.StatusCode = 404
       oResponse.StatusDescription = "Not Found"
       XMPPService.WriteResponse(oResponse, oResponse.StatusDescription, Nothing, Nothing, Nothing)
      End Try
     Else
      XMPPStream.LogActivity("HTTP Storage::Path Not Found: URL: " & sPathAndQuery & ", Physical Path: " & sFilePath, Nothing, "", Nothing)
      oResponse.StatusCode = 404
      oResponse.StatusDescription = "Not Found"
      XMPPService.WriteResponse(oResponse, oResponse.StatusDescription, Nothing, Nothing, Nothing)
     End If
    Case Else
     XMPPStream.LogActivity("HTTP Storage::Forbidden: " & sPathAndQuery, Nothing, "", Nothing)
     oResponse.StatusCode = 403
     oResponse.StatusDescription = "Method Not Allowed"
     XMPPService.WriteResponse(oResponse, "Method Not Allowed", Nothing, Nothing, Nothing)
     XMPPStream.LogActivity("HTTP Storage::Unknown VERB/Method", Nothing, "", Nothing)
   End Select
  Catch ex As Exception
   XMPPStream.LogActivity("HTTP Storage::Exception occured when processing: " & sPathAndQuery, Nothing, "", Nothing)
   oResponse.StatusCode = 403
   oResponse.StatusDescription = "Method Not Allowed"
   XMPPService.WriteResponse(oResponse, "Method Not Allowed", Nothing, Nothing, Nothing)
  End Try
 End Sub
End Class
