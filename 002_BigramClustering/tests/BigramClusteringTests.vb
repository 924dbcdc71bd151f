''' <summary>
''' Writes small text files into a new temporary folder and checks the clustering library on them:
''' nByteBigram profiles and their similarity, LongestSequence edit distances on arrays and files,
''' and the DBSCAN2, DBSCANE and DBSCANC clusterers. Write returns each file's full path, which the
''' tests hand to profiles, EditDistanceInCluster items or BGCaching. Every test that reaches
''' LongestSequence.GetSimilarity, directly or through DBSCANE, first replaces the shared CachedSim
''' dictionary so that values from other tests are not reused. The chain files are near only their
''' neighbours, which lets the tests compare how the clusterers treat border files.
''' </summary>
Public Class BigramClusteringTests
    Private ReadOnly mFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' The sentences are 44 characters each and differ only in the last word; Dog and Cat are three
    ''' substitutions apart.
    ''' </summary>
    Private Const Dog As String = "The quick brown fox jumps over the lazy dog."
    Private Const Cat As String = "The quick brown fox jumps over the lazy cat."
    Private Const Cow As String = "The quick brown fox jumps over the lazy cow."
    Private Const Lorem As String = "Lorem ipsum dolor sit amet, consectetur."

    Private Function Write(ByVal name As String, ByVal content As String) As String
        Dim file As String = Path.Combine(mFolder, name)
        System.IO.File.WriteAllText(file, content)
        Return file
    End Function

    <Fact>
    Public Sub Profile_HoldsExactlyTheGramsOfTheFile()
        ' Length counts distinct grams: AB has one, 2,500 x's still give only xx, and a one-byte
        ' file has none of length 3.
        Assert.Equal(1, New nByteBigram(Write("ab", "AB"), 2).Length)
        Assert.Equal(1, New nByteBigram(Write("same", New String("x"c, 2500)), 2).Length)
        Assert.Equal(0, New nByteBigram(Write("short", "A"), 3).Length)
        ' 2,500 bytes cross two 1,024-byte block boundaries; a stray or missing gram moves the score off 1.
        Dim text As String = Write("text", String.Concat(Enumerable.Range(0, 2500).Select(Function(i) ChrW(32 + (i * 7) Mod 95))))
        ' 7 and 95 share no factor, so the text runs through all 95 printable ASCII characters
        ' every 95 bytes.
        Assert.Equal(1.0, New nByteBigram(text, 2).GetSimilarity(New nByteBigram(text, 2)), 10)
    End Sub

    <Fact>
    Public Sub GetSimilarity_ComparesProfiles_AfterTheLengthPrefilter()
        Dim abcd As New nByteBigram(Write("abcd", "ABCD"), 2)
        Dim abce As New nByteBigram(Write("abce", "ABCE"), 2)
        Dim longer As New nByteBigram(Write("longer", "ABCDABCDAB"), 2)
        ' AB, BC, CD against AB, BC, CE share two of three grams each, and 2·2/(3+3) gives the
        ' expected 4/6.
        Assert.Equal(4 / 6, abcd.GetSimilarity(abce, 0.5), 10)
        ' The grams alone, three shared out of three and four, would score 2·3/7, about 0.86, so
        ' the zero in both orders comes from the length prefilter.
        Assert.Equal(0.0, abcd.GetSimilarity(longer, 0.5))
        Assert.Equal(0.0, longer.GetSimilarity(abcd, 0.5))
    End Sub

    <Fact>
    Public Sub EditDistance_OfCharIntegerAndByteArrays()
        Dim kitten As Integer() = "kitten".Select(Function(c) AscW(c)).ToArray()
        Dim sitting As Integer() = "sitting".Select(Function(c) AscW(c)).ToArray()
        ' Kitten to sitting is two substitutions and one insertion, whatever the element type or
        ' argument order; from an empty array it is the other's length.
        Assert.Equal(3, LongestSequence.GetEditDistance("kitten".ToCharArray(), "sitting".ToCharArray()))
        Assert.Equal(3, LongestSequence.GetEditDistance(kitten, sitting))
        Assert.Equal(3, LongestSequence.GetEditDistance2(kitten, sitting))
        Assert.Equal(3, LongestSequence.GetEditDistance2(sitting, kitten))
        Assert.Equal(7, LongestSequence.GetEditDistance2(New Integer() {}, sitting))
        Assert.Equal(3, LongestSequence.GetEditDistance2(Text.Encoding.ASCII.GetBytes("sitting"), Text.Encoding.ASCII.GetBytes("kitten")))
    End Sub

    <Fact>
    Public Sub EditDistanceFromFile_ComparesTwoFiles_OrGivesMinusOneForAMissingFile()
        Dim kitten As String = Write("kitten", "kitten")
        Dim sitting As String = Write("sitting", "sitting")
        Dim missing As String = Path.Combine(mFolder, "missing")
        Assert.Equal(3, LongestSequence.GetEditDistanceFromFile(kitten, sitting))
        Assert.Equal(3, LongestSequence.GetEditDistanceFromFile2(kitten, sitting))
        Assert.Equal(-1, LongestSequence.GetEditDistanceFromFile(kitten, missing))
        Assert.Equal(-1, LongestSequence.GetEditDistanceFromFile2(missing, sitting))
    End Sub

    <Fact>
    Public Sub GetSimilarity_OfTwoFiles_IsTheSameOnEveryCall()
        LongestSequence.CachedSim = New Dictionary(Of String, Double)
        Dim dogFile As New EditDistanceInCluster With {.Filename = Write("dog", Dog), .Filesize = Dog.Length}
        Dim catFile As New EditDistanceInCluster With {.Filename = Write("cat", Cat), .Filesize = Cat.Length}
        ' The repeated call must give the same value; 1 - 3/44 is the dog–cat distance over the
        ' file size.
        Assert.Equal(1 - 3 / Dog.Length, LongestSequence.GetSimilarity(dogFile, catFile), 10)
        Assert.Equal(1 - 3 / Dog.Length, LongestSequence.GetSimilarity(dogFile, catFile), 10)
        ' Two 10,000-byte blocks, each 3,000 edits apart; only the first pair is sampled.
        Dim plain As New EditDistanceInCluster With {.Filename = Write("plain", New String("a"c, 20000)), .Filesize = 20000}
        Dim block As String = New String("b"c, 3000) & New String("a"c, 7000)
        Dim edited As New EditDistanceInCluster With {.Filename = Write("edited", block & block), .Filesize = 20000}
        Assert.Equal(1 - 6000 / 10000, LongestSequence.GetSimilarity(plain, edited), 10)
    End Sub

    <Fact>
    Public Sub DBSCAN2_ClustersNearDuplicatesOnce_AndLeavesTheOthersInTheList()
        Dim files As String() = {Write("dog", Dog), Write("cat", Cat), Write("cow", Cow), Write("lorem", Lorem), Write("ab", "AB")}
        Dim profiles As List(Of nByteBigram) = files.Select(Function(f) New nByteBigram(f, 2)).ToList()
        Dim clusters As List(Of BigramCluster) = New DBSCAN2(profiles, 0.5, 2).Clusters
        Assert.Single(clusters)
        ' Order inside a cluster is not fixed, so both sides are sorted.
        Assert.Equal(files.Take(3).OrderBy(Function(f) f), clusters(0).Select(Function(b) b.Path).OrderBy(Function(f) f))
        ' The three clustered profiles are taken out of the passed list; lorem and ab stay, in
        ' their order.
        Assert.Equal(files.Skip(3), profiles.Select(Function(b) b.Path))
    End Sub

    <Fact>
    Public Sub DBSCAN2_OnAChain_PutsEachFileInOneClusterAtMost_AndRemovesOnlyClusteredFiles()
        ' Each file is near only its neighbours in the chain.
        Dim files As String() = {"AAAAAAAAAA", "AAAAAAABBB", "AAAABBBBBB", "ABBBBBBBBB"}.Select(Function(text, i) Write("link" & i, text)).ToArray()
        For Each minPts As Integer In {2, 3}
            Dim profiles As List(Of nByteBigram) = files.Select(Function(f) New nByteBigram(f, 2)).ToList()
            Dim clusters As List(Of BigramCluster) = New DBSCAN2(profiles, 0.6, minPts).Clusters
            Assert.Single(clusters)
            ' The names link0 to link3 sort in chain order, so Take(3) matches the sorted cluster,
            ' and link3 stays in the list.
            Assert.Equal(files.Take(3), clusters(0).Select(Function(b) b.Path).OrderBy(Function(f) f))
            Assert.Equal(files.Skip(3), profiles.Select(Function(b) b.Path))
        Next
        ' The only core point stands last in the list.
        Dim lastIsCore As List(Of nByteBigram) = {0, 2, 1}.Select(Function(i) New nByteBigram(files(i), 2)).ToList()
        Assert.Equal(3, New DBSCAN2(lastIsCore, 0.6, 3).Clusters(0).Count)
        Assert.Empty(lastIsCore)
    End Sub

    <Fact>
    Public Sub DBSCANE_ClustersNearDuplicates_AndLabelsADifferentFileNoise()
        LongestSequence.CachedSim = New Dictionary(Of String, Double)
        Dim edits(2) As EditDistanceInCluster
        For Each item In {Dog, Cat, Lorem}.Select(Function(text, i) New With {text, i})
            edits(item.i).Filename = Write("file" & item.i, item.text)
            edits(item.i).Filesize = item.text.Length
        Next
        Assert.Equal(1, New DBSCANE(edits, 0.5, 2).Clustering())
        ' Lorem is too far from both others for the 0.5 threshold and is labelled NOISE; the other
        ' two form cluster 1.
        Assert.Equal({1, 1, DBSCANE.NOISE}, edits.Select(Function(e) e.ClId))
    End Sub

    <Fact>
    Public Sub DBSCANC_ClustersNearDuplicates_AndLabelsADifferentFileNoise()
        Dim files As String() = {Write("dog", Dog), Write("cat", Cat), Write("lorem", Lorem)}
        Dim keys As KeyInCluster() = {New KeyInCluster With {.key = 0}, New KeyInCluster With {.key = 1}, New KeyInCluster With {.key = 2}}
        Assert.Equal(1, New DBSCANC(keys, 0.5, 2, New BGCaching(files, 2)).Clustering())
        Assert.Equal({1, 1, DBSCANC.NOISE}, keys.Select(Function(k) k.ClId))
    End Sub

    <Fact>
    Public Sub NoisePoint_JoinsALaterClusterInDBSCANE_ButNotInDBSCANC()
        ' A chain: the first file is near only the second, the second near both, the third near only the second.
        Dim texts As String() = {"AAAAAAAAAA", "AAAAAAABBB", "AAAABBBBBB"}
        Dim files As String() = texts.Select(Function(text, i) Write("chain" & i, text)).ToArray()
        LongestSequence.CachedSim = New Dictionary(Of String, Double)
        Dim edits As EditDistanceInCluster() = files.Select(Function(f) New EditDistanceInCluster With {.Filename = f, .Filesize = 10}).ToArray()
        ' Edit distances are 3 between neighbours and 6 between the ends, so by the same 1 -
        ' distance/size rule as dog and cat the scores are 0.7 and 0.4 against 0.6; only the
        ' middle file has neighbours on both sides, yet all three end in cluster 1.
        Assert.Equal(1, New DBSCANE(edits, 0.6, 3).Clustering())
        Assert.Equal({1, 1, 1}, edits.Select(Function(e) e.ClId))
        Dim keys As KeyInCluster() = {New KeyInCluster With {.key = 0}, New KeyInCluster With {.key = 1}, New KeyInCluster With {.key = 2}}
        ' With the same files, threshold and MinPts, DBSCANC forms no cluster and every key stays
        ' NOISE.
        Assert.Equal(0, New DBSCANC(keys, 0.6, 3, New BGCaching(files, 2)).Clustering())
        Assert.Equal({DBSCANC.NOISE, DBSCANC.NOISE, DBSCANC.NOISE}, keys.Select(Function(k) k.ClId))
    End Sub
End Class
