Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The start of the service: it listens on loopback for client streams (TCP) and for HTTP
''' (BOSH, and storage under /http-bind/storage/) on the ports and prefix of App.config.
''' </summary>
Public Class XMPPService
    ''' <summary>
    ''' Both listeners are shared by the accept loops, so Start must run before either loop begins;
    ''' the loops read these fields without checking them for Nothing.
    ''' </summary>
    Private Shared m_oClientListener As TcpListener
    Private Shared m_oHttpListener As HttpListener

    Public Shared Sub Main()
        Start()
        Console.WriteLine("XMPP service of " & XMPPConfig.GetDefaultDomainName() & ": client streams on 127.0.0.1:" & XMPPConfig.GetClientPort() &
            ", HTTP on " & XMPPConfig.GetHttpPrefix() & ". Ctrl+C stops it.")
        ' The accept threads are background threads, so Main has to block forever to keep the
        ' process alive; Ctrl+C ends it.
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Shared Sub Start()
        ' Binding to IPAddress.Loopback means client streams are accepted only from this machine.
        m_oClientListener = New TcpListener(IPAddress.Loopback, XMPPConfig.GetClientPort())
        m_oClientListener.Start()
        m_oHttpListener = New HttpListener()
        m_oHttpListener.Prefixes.Add(XMPPConfig.GetHttpPrefix())
        m_oHttpListener.Start()
        ' Both listeners are started before their threads, so the first AcceptTcpClient or
        ' GetContext call finds a running listener.
        StartThread(AddressOf AcceptClients)
        StartThread(AddressOf AcceptHttpRequests)
    End Sub

    Private Shared Sub StartThread(ByVal oStart As ThreadStart)
        ' Background threads don't keep the process running, so a test run can exit while the
        ' loops are still blocked in accept calls.
        Dim oThread As New Thread(oStart) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Private Shared Sub AcceptClients()
        Do
            ' AcceptTcpClient blocks until a connection arrives, and each connection gets its own
            ' thread running the stream's read loop.
            Dim oStream As New XMPPStream(m_oClientListener.AcceptTcpClient())
            StartThread(AddressOf oStream.Run)
        Loop
    End Sub

    Private Shared Sub AcceptHttpRequests()
        Do
            Dim oContext As HttpListenerContext = m_oHttpListener.GetContext()
            ' Handling each request on the thread pool keeps a slow request from holding up the
            ' next GetContext.
            ThreadPool.QueueUserWorkItem(Sub(oState) ProcessHttpRequest(oContext))
        Loop
    End Sub

    Private Shared Sub ProcessHttpRequest(ByVal oContext As HttpListenerContext)
        Try
            ' With a prefix path of "/http-bind/", any path starting with "/http-bind/storage/"
            ' (case ignored) goes to storage, whatever its method, because this test comes before
            ' the POST check.
            If oContext.Request.Url.AbsolutePath.StartsWith(New Uri(XMPPConfig.GetHttpPrefix()).AbsolutePath & "storage/", StringComparison.OrdinalIgnoreCase) Then
                XMPPTransfer.ProcessStorageRequest(oContext.Request, oContext.Response)
            ElseIf oContext.Request.HttpMethod = "POST" Then
                XMPPBOSH.ProcessRequest(oContext)
            Else
                oContext.Response.StatusCode = 405
                WriteResponse(oContext.Response, "", Nothing, Nothing, Nothing)
            End If
        Catch ex As Exception
            ' The handlers may already have written or closed the response, so setting 400 and
            ' closing is tried, and any failure there is ignored.
            XMPPStream.LogActivity("HTTP " & oContext.Request.HttpMethod & " " & oContext.Request.Url.AbsolutePath, Nothing, "", ex)
            Try
                oContext.Response.StatusCode = 400
                oContext.Response.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Writes sText (UTF-8 unless oEncoding is given) with its content type and headers, and
    ''' closes the response.
    ''' </summary>
    Public Shared Sub WriteResponse(ByVal oResponse As HttpListenerResponse, ByVal sText As String, ByVal sContentType As String, ByVal oHeaders As Specialized.NameValueCollection, ByVal oEncoding As Text.Encoding)
        ' A null text gives an empty body, and a null encoding falls back to UTF-8.
        Dim oBytes As Byte() = If(oEncoding, Text.Encoding.UTF8).GetBytes(If(sText, ""))
        If sContentType IsNot Nothing Then
            oResponse.ContentType = sContentType
        End If
        If oHeaders IsNot Nothing Then
            oResponse.Headers.Add(oHeaders)
        End If
        ' The length is set before the first write, because the headers are sent with the first
        ' write.
        oResponse.ContentLength64 = oBytes.Length
        oResponse.OutputStream.Write(oBytes, 0, oBytes.Length)
        ' The response is finished here, so callers must not use it afterwards.
        oResponse.Close()
    End Sub
End Class
