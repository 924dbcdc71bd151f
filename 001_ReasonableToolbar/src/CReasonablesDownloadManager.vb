' Intercepts Internet Explorer downloads and passes suitable URLs to a separate download manager
' window. Registration stores this class's GUID as the current user's DownloadUI value, and
' unregistration removes it. When Internet Explorer calls Download, the moniker's display name
' supplies the URL. CanDownload then asks the server for the file's size. The URL is sent by
' WM_COPYDATA only if that check passes and the target window exists. Otherwise Download returns
' E_FAIL.
Imports System.IO
Imports System.Net
Imports System.Xml.XPath
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
   ''' Implement an active download manager
   ''' </summary>
<Guid("9BE66CC0-1DD1-11B2-8617-E3A3ED26E3B0"), ComVisible(True), ClassInterface(ClassInterfaceType.None)>
Public Partial Class CReasonablesDownloadManager
    Implements IDownloadManager
#Region " COM Registration "

    ''' <summary>
    ''' Makes Internet Explorer hand its downloads to this class.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub RegisterFunction(ByVal t As Type)
        ' The "B" format writes the GUID hyphenated and wrapped in braces.
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer").SetValue("DownloadUI", t.GUID.ToString("B"))
    End Sub

    <ComUnregisterFunction()>
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Internet Explorer", True)
            ' Passing False makes a missing value not an error, so unregistering twice is
            ' harmless, and a missing key is skipped by the check.
            If key IsNot Nothing Then key.DeleteValue("DownloadUI", False)
        End Using
    End Sub


    Private Declare Auto Function FindWindow Lib "user32" ( _
        ByVal lpClassName As String, _
        ByVal lpWindowName As String) As Integer
    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hwnd As UInteger, ByRef lpdwProcessId As UInteger) As UInteger
    <DllImport("user32.dll")> _
    Private Shared Function FindWindowEx(ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
    End Function
    <DllImport("User32.dll")> _
    Private Shared Function SendMessage(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As COPYDATASTRUCT) As Integer
    End Function


    ''' <summary>
    ''' Mirrors the Win32 layout; lpData is marshaled as an ANSI string pointer, so cbData counts
    ''' bytes including the terminating null.
    ''' </summary>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Int32
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> _
        Public lpData As String
    End Structure

    Public Const E_FAIL As Long = &H80004005
    Public Const E_OK As Long = 0

    Public Enum ChangeWindowMessageFilterFlags As UInt32
        Add = &H1
        Remove = &H2
    End Enum
    Const WM_COPYDATA As Integer = &H4A

    ''' <summary>
    ''' Hands the URL to the download manager's window and returns E_OK, or returns E_FAIL so that
    ''' Internet Explorer downloads the file itself.
    ''' </summary>
    Public Function Download(ByVal pmk As IMoniker, ByVal pbc As IBindCtx, ByVal dwBindVerb As UInteger, ByVal grfBINDF As Integer, ByVal pBindInfo As IntPtr,
                             ByVal pszHeaders As String, ByVal pszRedir As String, ByVal uiCP As UInteger) As Integer Implements IDownloadManager.Download
        Dim url As String = Nothing
        pmk.GetDisplayName(pbc, Nothing, url)
        ' A server that reports no length also yields -1 and is rejected; a length of 0 still
        ' proceeds.
        If CanDownload(url) = -1 Then
            Return E_FAIL
        End If
        ' The window title is the text after the last backslash of RSDFolder, "Reasonable Download
        ' Manager"; Nothing as the class matches any top-level window class.
        Dim hWnd As IntPtr = FindWindowEx(IntPtr.Zero, IntPtr.Zero, Nothing, Mid(MyGlobal.RSDFolder, InStrRev(MyGlobal.RSDFolder, "\") + 1))
        If hWnd = IntPtr.Zero Then
            Return E_FAIL
        End If
        Dim cds As COPYDATASTRUCT
        cds.lpData = url
        cds.cbData = url.Length + 1
        ' The return value of SendMessage is ignored, so E_OK is returned whatever the receiving
        ' window does with the URL.
        SendMessage(hWnd.ToInt32(), WM_COPYDATA, 0, cds)
        Return E_OK
    End Function

    Private Shared Function CanDownload(ByVal url As String) As Long

        Try
            If url.Contains("?") Or url.Contains("&") Then
                Return -1
            End If

            Dim uri As New Uri(url)
            Dim scheme As String = uri.Scheme
            Dim len As Long

            ' Get the length in bytes for FTP or HTTP queries
            If scheme.Equals("ftp") Then
                Dim ftp As FtpWebRequest = DirectCast(WebRequest.Create(url), FtpWebRequest)
                ftp.Method = "SIZE"
                Dim response As FtpWebResponse = DirectCast(ftp.GetResponse, FtpWebResponse)
                len = response.ContentLength
                response.Close()
                ftp.Abort()
            Else
                Dim http As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
                ' Uses the default GET method and closes the response after reading ContentLength,
                ' without reading the body.
                Dim response As HttpWebResponse = DirectCast(http.GetResponse, HttpWebResponse)
                len = response.ContentLength
                response.Close()
                http.Abort()
            End If

            Return len
            ' Fall through on any exceptions
        Catch e As Exception

            ' Malformed URIs, network failures and error statuses thrown as WebException are all
            ' logged and turned into -1.
            toolbarAppLogHelper.LogText(e.ToString)

        End Try

        Return -1
    End Function

#End Region

End Class

''' <summary>
''' The fields have no As clause, so they are typed Object; Download only reads RSDFolder.
''' </summary>
Public Class MyGlobal
    Public Shared HomeEdFolder  = "Reasonable NoClone 2011 Home"
    Public Shared EnterpriseEdFolder = "Reasonable NoClone 2011 Enterprise"
    Public Shared FreeEdFolder = "Reasonable NoClone 2011 Free"

    Public Shared RSDFolder = "REASONABLE SOFTWARE HOUSE\Reasonable Download Manager"
End Class
