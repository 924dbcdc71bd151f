''' <summary>
''' Internet Explorer's download manager interface: IE hands each download to the class named by
''' the DownloadUI value, which returns S_OK when it takes the download and an error when IE should
''' download the file itself.
''' </summary>
<ComImport(), Guid("988934A4-064B-11D3-BB80-00104B35E7F9"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDownloadManager
    <PreserveSig()>
    Function Download(ByVal pmk As IMoniker, ByVal pbc As IBindCtx, ByVal dwBindVerb As UInteger, ByVal grfBINDF As Integer, ByVal pBindInfo As IntPtr,
                      <MarshalAs(UnmanagedType.LPWStr)> ByVal pszHeaders As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pszRedir As String, ByVal uiCP As UInteger) As Integer
End Interface
