''' <summary>
''' Stand-in for Internet Explorer's URL moniker: GetDisplayName answers the URL that it was made
''' with, and every other member throws NotSupportedException.
''' </summary>
Public Class UrlMoniker
    Implements IMoniker
    Private ReadOnly mUrl As String

    Public Sub New(ByVal url As String)
        mUrl = url
    End Sub

    Public Sub GetDisplayName(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByRef ppszDisplayName As String) Implements IMoniker.GetDisplayName
        ppszDisplayName = mUrl
    End Sub

    Public Sub GetClassID(ByRef pClassID As Guid) Implements IMoniker.GetClassID
        Throw New NotSupportedException()
    End Sub
    Public Function IsDirty() As Integer Implements IMoniker.IsDirty
        Throw New NotSupportedException()
    End Function
    Public Sub Load(ByVal pStm As IStream) Implements IMoniker.Load
        Throw New NotSupportedException()
    End Sub
    Public Sub Save(ByVal pStm As IStream, ByVal fClearDirty As Boolean) Implements IMoniker.Save
        Throw New NotSupportedException()
    End Sub
    Public Sub GetSizeMax(ByRef pcbSize As Long) Implements IMoniker.GetSizeMax
        Throw New NotSupportedException()
    End Sub
    Public Sub BindToObject(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByRef riidResult As Guid, ByRef ppvResult As Object) Implements IMoniker.BindToObject
        Throw New NotSupportedException()
    End Sub
    Public Sub BindToStorage(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByRef riid As Guid, ByRef ppvObj As Object) Implements IMoniker.BindToStorage
        ' A URL moniker from Internet Explorer's urlmon binds to the resource the URL names here
        ' and in BindToObject; this stub throws instead, so only code that reads the display name
        ' can run against it.
        Throw New NotSupportedException()
    End Sub
    Public Sub Reduce(ByVal pbc As IBindCtx, ByVal dwReduceHowFar As Integer, ByRef ppmkToLeft As IMoniker, ByRef ppmkReduced As IMoniker) Implements IMoniker.Reduce
        Throw New NotSupportedException()
    End Sub
    Public Sub ComposeWith(ByVal pmkRight As IMoniker, ByVal fOnlyIfNotGeneric As Boolean, ByRef ppmkComposite As IMoniker) Implements IMoniker.ComposeWith
        Throw New NotSupportedException()
    End Sub
    Public Sub [Enum](ByVal fForward As Boolean, ByRef ppenumMoniker As IEnumMoniker) Implements IMoniker.Enum
        Throw New NotSupportedException()
    End Sub
    Public Function IsEqual(ByVal pmkOtherMoniker As IMoniker) As Integer Implements IMoniker.IsEqual
        Throw New NotSupportedException()
    End Function
    Public Sub Hash(ByRef pdwHash As Integer) Implements IMoniker.Hash
        Throw New NotSupportedException()
    End Sub
    Public Function IsRunning(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByVal pmkNewlyRunning As IMoniker) As Integer Implements IMoniker.IsRunning
        Throw New NotSupportedException()
    End Function
    Public Sub GetTimeOfLastChange(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByRef pFileTime As Runtime.InteropServices.ComTypes.FILETIME) Implements IMoniker.GetTimeOfLastChange
        Throw New NotSupportedException()
    End Sub
    Public Sub Inverse(ByRef ppmk As IMoniker) Implements IMoniker.Inverse
        Throw New NotSupportedException()
    End Sub
    Public Sub CommonPrefixWith(ByVal pmkOther As IMoniker, ByRef ppmkPrefix As IMoniker) Implements IMoniker.CommonPrefixWith
        Throw New NotSupportedException()
    End Sub
    Public Sub RelativePathTo(ByVal pmkOther As IMoniker, ByRef ppmkRelPath As IMoniker) Implements IMoniker.RelativePathTo
        Throw New NotSupportedException()
    End Sub
    Public Sub ParseDisplayName(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByVal pszDisplayName As String, ByRef pchEaten As Integer, ByRef ppmkOut As IMoniker) Implements IMoniker.ParseDisplayName
        Throw New NotSupportedException()
    End Sub
    Public Function IsSystemMoniker(ByRef pdwMksys As Integer) As Integer Implements IMoniker.IsSystemMoniker
        Throw New NotSupportedException()
    End Function
End Class
