''' <summary>
''' Hands out the nByteBigram profile of a file by its key, the index into the paths it was made
''' with. Each profile is built from its file on the first call and kept for the next.
''' </summary>
Public Class BGCaching
    Private mPaths() As String
    Private mN As Integer
    Private mCache As New Dictionary(Of Integer, nByteBigram)
    Public Sub New(ByVal Paths() As String, ByVal n As Integer)
        mPaths = Paths
        mN = n
    End Sub
    Public Function RetrieveItem(ByVal key As Integer) As nByteBigram
        If Not mCache.ContainsKey(key) Then
            mCache.Add(key, New nByteBigram(mPaths(key), mN))
        End If
        Return mCache.Item(key)
    End Function
End Class
