''' <summary>
''' Does Internet Explorer's part: registers the download manager as regasm would, creates the class
''' that DownloadUI names and hands it each URL on the command line.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim managerType As Type = GetType(CReasonablesDownloadManager)
        CReasonablesDownloadManager.RegisterFunction(managerType)
        Dim clsid As New Guid(CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer", "DownloadUI", Nothing)))
        Dim manager As IDownloadManager = CType(Activator.CreateInstance(managerType.Assembly.GetTypes().First(Function(t) t.GUID = clsid)), IDownloadManager)
        For Each url As String In args
            Dim hr As Integer = manager.Download(New UrlMoniker(url), Nothing, 0, 0, IntPtr.Zero, Nothing, Nothing, 0)
            Console.WriteLine(url & ": " & If(hr = CReasonablesDownloadManager.E_OK, "handed to the download manager", "left to Internet Explorer"))
        Next
    End Sub
End Module
