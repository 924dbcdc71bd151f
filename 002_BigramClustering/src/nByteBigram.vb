' Builds, for one file, a count of every overlapping run of n bytes (a gram), with each gram
' packed into a Decimal as a base-256 number. The file is read in 1024-byte blocks, and the last n
' - 1 bytes of each block are carried into the next one so that grams crossing a block boundary
' are counted. Two profiles are compared by the counts they share (the Dice form). The MinSim
' overload first returns 0 for pairs whose length ratio falls below MinSim.
Imports System.IO

Public Class nByteBigram
    Private mPath As String
    ''' <summary>
    ''' Maps each gram value to the number of times it occurs in the file.
    ''' </summary>
    Private mnBytegramCount As New Dictionary(Of Decimal, Integer)
    Private mContentLength As Long
    Dim n As Integer
    Public Sub New(ByVal path As String, ByVal n As Integer)
        mPath = path
        Me.n = n
        GenerateBigram(path)
    End Sub
    ''' <summary>
    ''' For n = 2 and a 1,030-byte file: block 0 gives 1,023 grams and carries its last byte, and
    ''' block 1 reads 6 bytes into a 7-byte buffer and gives 6 more. That makes 1,029 grams in
    ''' total, the file length minus n - 1.
    ''' </summary>
    Private Sub GenerateBigram(ByVal path As String)
        Dim fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim br As BinaryReader
        Dim m() As Byte
        Dim mb() As Byte
        Dim bg As Decimal
        mContentLength = fs.Length
        If fs.Length = 0 Then
            fs.Close()
            Exit Sub
        Else
            br = New BinaryReader(fs)            ' Open file for binary read
        End If
        For sb As Integer = 0 To (fs.Length - 1) \ 1024
            m = br.ReadBytes(1024)
            ' The n - 1 bytes carried from the previous block stay in front of this one.
            ReDim Preserve mb(CInt(IIf(sb = 0, m.Length - 1, m.Length + n - 2)))
            Array.Copy(m, 0, mb, IIf(sb = 0, 0, n - 1), m.Length)
            For p As Integer = 0 To mb.Length - n
                bg = 0
                For i As Integer = 0 To n - 1                                  ' fetch nByteBigram from ByteStream
                    ' For n = 2, the bytes 1 then 2 give 1 * 256 + 2 = 258.
                    bg += mb(p + i) * 256 ^ (n - 1 - i)
                Next
                AddByteGram(bg)
            Next
            ' Bytes are carried over only when another block follows.
            If sb < (fs.Length - 1) \ 1024 Then
                Array.Copy(mb, mb.Length - n + 1, mb, 0, n - 1)
            End If
        Next
        fs.Close()
    End Sub
    Private Sub AddByteGram(ByVal b As Decimal)
        If mnBytegramCount.ContainsKey(b) Then
            mnBytegramCount.Item(b) += 1
        Else
            mnBytegramCount.Add(b, 1)
        End If
    End Sub
    ''' <summary>
    ''' For example, with lengths 1,000 and 400 and a MinSim of 0.5, the ratio 0.4 is below 0.5, so
    ''' 0 is returned without comparing grams.
    ''' </summary>
    Public Function GetSimilarity(ByVal b As nByteBigram, ByVal MinSim As Double) As Double
        If mContentLength > b.mContentLength Then
            If b.mContentLength / mContentLength < MinSim Then Return 0
        Else
            If mContentLength / b.mContentLength < MinSim Then Return 0
        End If

        Return GetSimilarity(b)
    End Function
    ''' <summary>
    ''' Twice the shared count of each gram over the two gram counts, the combined lengths less
    ''' 2(n - 1); for n = 2, shared minimums totalling 7 for files of 10 and 12 bytes give 14/20 = 0.7.
    ''' </summary>
    Public Function GetSimilarity(ByVal b As nByteBigram) As Double
        ' A gram that appears in b but not in this profile throws KeyNotFoundException, which is
        ' caught, so that gram adds nothing.
        Dim Matches As Long
        For Each k As Decimal In b.mnBytegramCount.Keys
            Try
                Matches += Math.Min(mnBytegramCount.Item(k), b.mnBytegramCount.Item(k)) * 2
            Catch ex As KeyNotFoundException

            End Try
        Next

        Return Matches / (mContentLength + b.mContentLength - 2 * (n - 1))
    End Function
    ''' <summary>
    ''' This counts distinct grams, not bytes; ContentLength gives the file size.
    ''' </summary>
    Public ReadOnly Property Length() As Integer
        Get
            Return mnBytegramCount.Count
        End Get
    End Property
    Public ReadOnly Property ContentLength() As Integer
        Get
            Return mContentLength
        End Get
    End Property
    Public ReadOnly Property Path() As String
        Get
            Return mPath
        End Get
    End Property
End Class
Public Structure ByteBigramInCluster
    Public bg As nByteBigram
    Public ClId As Integer
End Structure
Public Structure EditDistanceInCluster
    Public Filename As String
    Public Filesize As Long
    Public ClId As Integer
End Structure
Public Structure KeyInCluster
    Public key As Integer
    Public ClId As Integer
End Structure
