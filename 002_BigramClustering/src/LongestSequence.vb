' Computes edit distance (insert, delete and substitute each cost 1) between char, integer or byte
' sequences, and builds a similarity between files on top of it. The plain versions fill the whole
' (len1+1) by (len2+1) table, while the "2" versions keep only two rows. File comparisons read
' both files in Bsize-byte blocks, add up the per-block distances and then add the length left
' over past the compared part. The sampled variant computes only every tenth block pair and scales
' the total up. GetSimilarity turns that distance into 1 - distance / min(Bsize, larger size) and
' stores the result in the shared CachedSim, which must be assigned before its first call.
Imports System.IO

Public Class LongestSequence
    ''' <summary>
    ''' The key is the two filenames joined in order, so the pair (a, b) and the pair (b, a) are
    ''' computed and cached separately.
    ''' </summary>
    Public Shared CachedSim As Dictionary(Of String, Double)
    ''' <summary>
    ''' Sets the block length in bytes for the buffered comparisons and the size above which
    ''' FileContentToIntArray reduces a file to block sums.
    ''' </summary>
    Private Shared Bsize As Integer = 10000

    ''' <summary>
    ''' d(i, j) is the distance between the first i items of s1 and the first j items of s2, and row
    ''' 0 and column 0 are distances to an empty prefix. For example, "kitten" and "sitting" give 3.
    ''' </summary>
    Public Shared Function GetEditDistance(ByVal s1() As Char, ByVal s2() As Char) As Integer
        Dim cost As Integer
        Dim len1 As Integer = s1.Length
        Dim len2 As Integer = s2.Length
        Dim d(len1, len2) As Integer
        For i As Integer = 0 To len1
            d(i, 0) = i
        Next
        For j As Integer = 0 To len2
            d(0, j) = j
        Next
        For i As Integer = 1 To len1
            For j As Integer = 1 To len2
                If s1(i - 1) = s2(j - 1) Then
                    cost = 0
                Else
                    cost = 1
                End If
                d(i, j) = GetMin(d(i - 1, j) + 1, d(i, j - 1) + 1, d(i - 1, j - 1) + cost)
            Next
        Next
        Return d(len1, len2)
    End Function
    Public Shared Function GetEditDistance(ByVal s1() As Integer, ByVal s2() As Integer) As Integer
        Dim cost As Integer
        Dim len1 As Integer = s1.Length
        Dim len2 As Integer = s2.Length
        Dim d(len1, len2) As Integer
        For i As Integer = 0 To len1
            d(i, 0) = i
        Next
        For j As Integer = 0 To len2
            d(0, j) = j
        Next
        For i As Integer = 1 To len1
            For j As Integer = 1 To len2
                If s1(i - 1) = s2(j - 1) Then
                    cost = 0
                Else
                    cost = 1
                End If
                d(i, j) = GetMin(d(i - 1, j) + 1, d(i, j - 1) + 1, d(i - 1, j - 1) + cost)
            Next
        Next
        Return d(len1, len2)
    End Function
    ''' <summary>
    ''' Row i is stored at i Mod 2 and the previous row at (i + 1) Mod 2, so memory grows with len2
    ''' only. When len1 is 0, row 0 is read and the result is len2.
    ''' </summary>
    Public Shared Function GetEditDistance2(ByVal s1() As Integer, ByVal s2() As Integer) As Integer
        Dim cost As Integer
        Dim len1 As Integer = s1.Length
        Dim len2 As Integer = s2.Length
        Dim d(1, len2) As Integer
        Dim cur, prev As Integer
        For j As Integer = 0 To len2
            d(0, j) = j
        Next
        For i As Integer = 1 To len1
            cur = i Mod 2
            prev = (i + 1) Mod 2
            d(cur, 0) = i
            For j As Integer = 1 To len2
                If s1(i - 1) = s2(j - 1) Then
                    cost = 0
                Else
                    cost = 1
                End If
                d(cur, j) = GetMin(d(prev, j) + 1, d(cur, j - 1) + 1, d(prev, j - 1) + cost)
            Next
        Next
        Return d(len1 Mod 2, len2)
    End Function
    ''' <summary>
    ''' Byte version of the same two-row method; the buffered file comparisons call it on each block
    ''' pair.
    ''' </summary>
    Public Shared Function GetEditDistance2(ByVal s1() As Byte, ByVal s2() As Byte) As Integer
        Dim cost As Integer
        Dim len1 As Integer = s1.Length
        Dim len2 As Integer = s2.Length
        Dim d(1, len2) As Integer
        Dim cur, prev As Integer
        For j As Integer = 0 To len2
            d(0, j) = j
        Next
        For i As Integer = 1 To len1
            cur = i Mod 2
            prev = (i + 1) Mod 2
            d(cur, 0) = i
            For j As Integer = 1 To len2
                If s1(i - 1) = s2(j - 1) Then
                    cost = 0
                Else
                    cost = 1
                End If
                d(cur, j) = GetMin(d(prev, j) + 1, d(cur, j - 1) + 1, d(prev, j - 1) + cost)
            Next
        Next
        Return d(len1 Mod 2, len2)
    End Function
    ''' <summary>
    ''' Ties go to the earliest argument. The three branches cover every ordering, so a value is
    ''' always assigned.
    ''' </summary>
    Private Shared Function GetMin(ByVal val1 As Integer, ByVal val2 As Integer, ByVal val3 As Integer) As Integer
        If val1 <= val2 And val1 <= val3 Then
            GetMin = val1
        ElseIf val2 <= val1 And val2 <= val3 Then
            GetMin = val2
        ElseIf val3 <= val2 And val3 <= val1 Then
            GetMin = val3
        End If
    End Function
    ''' <summary>
    ''' Files up to Bsize bytes become one integer per byte. Larger files are cut into blocks of
    ''' Length \ Bsize + 1 bytes, and each block becomes its byte sum, so the loop fills at most
    ''' Bsize entries. For example, a 25,000-byte file gives 3-byte blocks and 8,334 sums. In both
    ''' branches the array is one element longer than the data, and entries not filled stay 0.
    ''' </summary>
    Public Shared Function FileContentToIntArray(ByVal filename As String) As Integer()
        Dim blockSize, position As Integer
        Dim fi As FileInfo
        Dim index As Integer = 0
        position = 0
        fi = New FileInfo(filename)
        blockSize = CInt(fi.Length \ Bsize + 1)
        Dim result() As Integer
        Dim buffer() As Byte
        Dim br As BinaryReader
        Dim content() As Byte
        Dim br2 As BinaryReader
        If fi.Length > Bsize Then
            result = New Integer(Bsize) {}
            br = New BinaryReader(New FileStream(filename, FileMode.Open, FileAccess.Read))
            buffer = New Byte(blockSize) {}
            While position <= fi.Length
                buffer = br.ReadBytes(blockSize)
                result(index) = HashBuffer(buffer)
                position += blockSize
                index += 1
            End While
            br.Close()
            Return result
        Else
            br2 = New BinaryReader(New FileStream(filename, FileMode.Open, FileAccess.Read))
            content = br2.ReadBytes(CInt(fi.Length))
            result = New Integer(content.Length) {}
            For index = 0 To content.Length - 1
                result(index) = content(index)
            Next
            br2.Close()
            Return result
        End If
    End Function
    ''' <summary>
    ''' Reordering bytes within a block does not change the sum, which ranges from 0 to 255 times
    ''' the block length.
    ''' </summary>
    Private Shared Function HashBuffer(ByVal buffer() As Byte) As Integer
        Dim sum As Integer = 0
        For i As Integer = 0 To buffer.Length - 1
            sum += buffer(i)
        Next
        Return sum
    End Function
    ''' <summary>
    ''' Returns -1 when either file is missing; otherwise it computes the distance on the reduced
    ''' arrays from FileContentToIntArray.
    ''' </summary>
    Public Shared Function GetEditDistanceFromFile(ByVal file1 As String, ByVal file2 As String) As Integer
        With My.Computer.FileSystem
            If .FileExists(file1) And .FileExists(file2) Then
                Return GetEditDistance2(FileContentToIntArray(file1), FileContentToIntArray(file2))
            Else
                Return -1
            End If
        End With
    End Function
    ''' <summary>
    ''' Has the same -1 contract but compares the raw bytes block by block.
    ''' </summary>
    Public Shared Function GetEditDistanceFromFile2(ByVal file1 As String, ByVal file2 As String) As Integer
        With My.Computer.FileSystem
            If .FileExists(file1) And .FileExists(file2) Then
                Return GetBufferedEditDistance(file1, file2)
            Else
                Return -1
            End If
        End With
    End Function
    ''' <summary>
    ''' Blocks at the same offset are compared with each other, so no edit crosses a block boundary.
    ''' For files of 15,000 and 12,000 bytes: the first blocks are 10,000 each and pos becomes
    ''' 10,000; the second blocks are 5,000 and 2,000, and pos becomes 15,000. The loop then stops
    ''' and 15,000 - 15,000 adds nothing.
    ''' </summary>
    Private Shared Function GetBufferedEditDistance(ByVal file1 As String, ByVal file2 As String) As Integer
        Dim pos, dist As Long
        Dim fi1, fi2 As FileInfo
        Dim br1 As New BinaryReader(New FileStream(file1, FileMode.Open, FileAccess.Read))
        Dim br2 As New BinaryReader(New FileStream(file2, FileMode.Open, FileAccess.Read))
        fi1 = New FileInfo(file1)
        fi2 = New FileInfo(file2)
        Dim minLength As Long = Math.Min(fi1.Length, fi2.Length)
        pos = 0
        dist = 0
        Dim buf1(), buf2() As Byte
        While pos < minLength
            buf1 = br1.ReadBytes(Bsize)
            buf2 = br2.ReadBytes(Bsize)
            dist += GetEditDistance2(buf1, buf2)
            pos += Math.Min(Bsize, Math.Max(buf1.Length, buf2.Length))
        End While
        dist += Math.Max(fi1.Length, fi2.Length) - pos
        br1.Close()
        br2.Close()
        Return CInt(dist)
    End Function
    ''' <summary>
    ''' Only blocks where count Mod 10 is 0 are read and compared; for the others, both streams seek
    ''' Bsize bytes ahead. If the loop runs 25 times, blocks 0, 10 and 20 are sampled, so the summed
    ''' distance is multiplied by 25 and then divided by 3.
    ''' </summary>
    Private Shared Function GetBufferedEditDistance2(ByVal file1 As String, ByVal file2 As String) As Integer
        Dim pos As Long
        Dim count As Integer
        Dim dist As Long
        Dim fi1, fi2 As FileInfo
        Dim sampleRate As Integer
        Dim br1 As New BinaryReader(New FileStream(file1, FileMode.Open, FileAccess.Read))
        Dim br2 As New BinaryReader(New FileStream(file2, FileMode.Open, FileAccess.Read))
        fi1 = New FileInfo(file1)
        fi2 = New FileInfo(file2)
        Dim minLength As Long = Math.Min(fi1.Length, fi2.Length)
        pos = 0
        dist = 0
        sampleRate = 10
        count = 0
        While pos < minLength
            Dim buf1(), buf2() As Byte
            If count Mod sampleRate = 0 Then
                buf1 = br1.ReadBytes(Bsize)
                buf2 = br2.ReadBytes(Bsize)
                dist += GetEditDistance2(buf1, buf2)
                pos += Math.Min(Bsize, Math.Max(buf1.Length, buf2.Length))
            Else
                br1.BaseStream.Position += Bsize
                br2.BaseStream.Position += Bsize
                pos += Bsize
            End If
            count += 1
        End While
        ' Each sampled pair stands for the blocks up to the next sample.
        dist = dist * count \ ((count - 1) \ sampleRate + 1)
        dist += Math.Max(fi1.Length, fi2.Length) - pos
        br1.Close()
        br2.Close()
        Return CInt(dist)
    End Function
    ''' <summary>
    ''' "/" here is floating-point division, so the ratio is not truncated. For example, a distance
    ''' of 2,500 with a larger file of 40,000 bytes gives refSize = min(10,000, 40,000) = 10,000 and
    ''' a similarity of 0.75.
    ''' </summary>
    Public Shared Function GetSimilarity(ByVal fileC1 As EditDistanceInCluster, ByVal fileC2 As EditDistanceInCluster) As Double
        Dim file1 As String = fileC1.Filename
        Dim file2 As String = fileC2.Filename
        Dim sim As Double
        Dim size1, size2, refSize As Long
        If CachedSim.ContainsKey(file1 & file2) Then
            Return CachedSim.Item(file1 & file2)
        Else
            size1 = fileC1.Filesize
            size2 = fileC2.Filesize
            refSize = Math.Min(Bsize, Math.Max(size1, size2))
            sim = 1 - GetBufferedEditDistance2(file1, file2) / refSize
            If sim > 1 Then sim = 0
            CachedSim.Add(file1 & file2, sim)
            Return sim
        End If
    End Function
End Class
