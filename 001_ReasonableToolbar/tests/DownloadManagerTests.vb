''' <summary>
''' Calls the download manager as Internet Explorer does, on servers at 127.0.0.1. The user32 stand-in
''' finds the download manager's window as a file named after its title in the current folder.
''' </summary>
Public Class DownloadManagerTests
    Private Const Window As String = "Reasonable Download Manager"
    ''' <summary>
    ''' Each test gets its own new folder, since xUnit builds a new instance of the class for every
    ''' test.
    ''' </summary>
    Private ReadOnly mFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly mManager As IDownloadManager = New CReasonablesDownloadManager()

    Public Sub New()
        Environment.CurrentDirectory = mFolder
        File.WriteAllText("file.txt", "hello")
    End Sub

    Private Function Download(ByVal url As String) As Integer
        ' Only the moniker carries the URL; every other argument is left empty or zero.
        Return mManager.Download(New UrlMoniker(url), Nothing, 0, 0, IntPtr.Zero, Nothing, Nothing, 0)
    End Function

    ''' <summary>
    ''' Binding to port 0 lets the system pick a free loopback port, which is read and released for
    ''' the test's server.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' A request path such as /file.txt, with the slash trimmed, names a file in the current
    ''' folder; any other path gets a 404 with no body. The loop ends when GetContext throws once
    ''' the listener is disposed.
    ''' </summary>
    Private Shared Sub Serve(ByVal listener As HttpListener)
        Try
            While True
                Dim context As HttpListenerContext = listener.GetContext()
                If File.Exists(context.Request.Url.AbsolutePath.TrimStart("/"c)) Then
                    Dim body As Byte() = File.ReadAllBytes(context.Request.Url.AbsolutePath.TrimStart("/"c))
                    context.Response.ContentLength64 = body.Length
                    context.Response.OutputStream.Write(body, 0, body.Length)
                Else
                    context.Response.StatusCode = 404
                End If
                context.Response.Close()
            End While
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    <Fact>
    Public Sub Http_HandsAnExistingFileToTheWindow_AndLeavesTheRestToInternetExplorer()
        Dim port As Integer = FreePort()
        Dim url As String = "http://127.0.0.1:" & port & "/file.txt"
        ' Remembers where the log ends now so the check after the downloads searches only what
        ' this test added.
        Dim logged As Long = If(File.Exists(toolbarAppLogHelper.LogFile), New FileInfo(toolbarAppLogHelper.LogFile).Length, 0)
        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Task.Run(Sub() Serve(listener))
            ' No window file exists yet, so the manager declines and Internet Explorer would keep
            ' the download.
            Assert.Equal(CReasonablesDownloadManager.E_FAIL, Download(url))
            File.WriteAllText(Window, "")
            Assert.Equal(CReasonablesDownloadManager.E_OK, Download(url))
            ' AbsolutePath drops the query, so the server would answer this URL with file.txt too;
            ' the refusal does not come from a missing file.
            Assert.Equal(CReasonablesDownloadManager.E_FAIL, Download(url & "?mirror=2"))
            ' The server answers 404 here; the log check below expects that response to be logged.
            Assert.Equal(CReasonablesDownloadManager.E_FAIL, Download("http://127.0.0.1:" & port & "/missing.txt"))
        End Using
        ' Of the four calls only the second URL reached the window, as exactly one line.
        Assert.Equal({url}, File.ReadAllLines(Window))
        Assert.Contains("(404) Not Found", File.ReadAllText(toolbarAppLogHelper.LogFile).Substring(CInt(logged)))
    End Sub

    <Fact>
    Public Sub Ftp_HandsAnExistingFileToTheWindow_AndFailsForAMissingOne()
        Dim port As Integer = FreePort()
        Directory.CreateDirectory("empty")
        ' anon_root serves this folder, so /file.txt is the constructor's file; background=NO
        ' keeps vsftpd as the started process so Kill stops it.
        File.WriteAllLines("vsftpd.conf", {"listen=YES", "listen_address=127.0.0.1", "listen_port=" & port, "anonymous_enable=YES",
                                           "no_anon_password=YES", "anon_root=" & mFolder, "background=NO", "seccomp_sandbox=NO",
                                           "secure_chroot_dir=" & Path.Combine(mFolder, "empty")})
        File.WriteAllText(Window, "")
        Dim server As Process = Process.Start("/usr/sbin/vsftpd", Path.Combine(mFolder, "vsftpd.conf"))
        Try
            ' Waits up to about five seconds, 50 tries 100 ms apart, until vsftpd accepts
            ' connections.
            For i As Integer = 1 To 50
                Try
                    Using client As New TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Assert.Equal(CReasonablesDownloadManager.E_OK, Download("ftp://127.0.0.1:" & port & "/file.txt"))
            Assert.Equal(CReasonablesDownloadManager.E_FAIL, Download("ftp://127.0.0.1:" & port & "/missing.txt"))
        Finally
            server.Kill()
        End Try
        Assert.Equal({"ftp://127.0.0.1:" & port & "/file.txt"}, File.ReadAllLines(Window))
    End Sub

    <Fact>
    Public Sub Registration_SetsDownloadUIToTheClsid_AndUnregistrationRemovesIt()
        Const key As String = "HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer"
        CReasonablesDownloadManager.RegisterFunction(GetType(CReasonablesDownloadManager))
        Assert.Equal("{9BE66CC0-1DD1-11B2-8617-E3A3ED26E3B0}", CStr(Registry.GetValue(key, "DownloadUI", Nothing)), ignoreCase:=True)
        CReasonablesDownloadManager.UnregisterFunction(GetType(CReasonablesDownloadManager))
        Assert.Null(Registry.GetValue(key, "DownloadUI", Nothing))
    End Sub
End Class
