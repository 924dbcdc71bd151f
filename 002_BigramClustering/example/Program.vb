''' <summary>
''' Clusters the files named on the command line with each of the library's three classes.
''' </summary>
Module Program
    Const MinSim As Double = 0.5
    Const MinPts As Integer = 2
    Const n As Integer = 2

    Sub Main(ByVal args() As String)
        Dim profiles As New List(Of nByteBigram)
        For Each f As String In args
            profiles.Add(New nByteBigram(f, n))
        Next
        ' DBSCAN2 takes the profiles it clusters out of this list, so what it still holds
        ' afterwards is printed as unclustered.
        Dim bigram As New DBSCAN2(profiles, MinSim, MinPts)
        Console.WriteLine("DBSCAN2 (n-byte-gram profiles): " & bigram.Clusters.Count & " cluster(s)")
        For Each cluster As BigramCluster In bigram.Clusters
            Console.WriteLine("  cluster: " & String.Join(", ", cluster.Select(Function(b) b.Path)))
        Next
        Console.WriteLine("  unclustered: " & String.Join(", ", profiles.Select(Function(b) b.Path)))

        ' Starts LongestSequence's shared cache empty before DBSCANE, as the tests do.
        LongestSequence.CachedSim = New Dictionary(Of String, Double)
        Dim edits(args.Length - 1) As EditDistanceInCluster
        Dim keys(args.Length - 1) As KeyInCluster
        ' Clustering writes each element's ClId back into these arrays, which are read after it;
        ' each key is its file's index in args, which BGCaching uses to find the path.
        For i As Integer = 0 To args.Length - 1
            edits(i).Filename = args(i)
            edits(i).Filesize = New FileInfo(args(i)).Length
            keys(i).key = i
        Next
        Dim edit As New DBSCANE(edits, MinSim, MinPts)
        Report("DBSCANE (edit distance)", edit.Clustering(), edits.Select(Function(e) e.ClId).ToArray(), args)
        Dim cached As New DBSCANC(keys, MinSim, MinPts, New BGCaching(args, n))
        Report("DBSCANC (cached profiles)", cached.Clustering(), keys.Select(Function(k) k.ClId).ToArray(), args)
    End Sub

    ''' <summary>
    ''' Clusters are numbered 1 to count; with ids {1, 1, NOISE} and a count of 1, the first two
    ''' files print as one cluster and the third as noise.
    ''' </summary>
    Private Sub Report(ByVal title As String, ByVal count As Integer, ByVal ids() As Integer, ByVal files() As String)
        Console.WriteLine(title & ": " & count & " cluster(s)")
        For c As Integer = 1 To count
            Dim id As Integer = c
            Console.WriteLine("  cluster: " & String.Join(", ", files.Where(Function(f, i) ids(i) = id)))
        Next
        Console.WriteLine("  noise: " & String.Join(", ", files.Where(Function(f, i) ids(i) = DBSCANE.NOISE)))
    End Sub
End Module
