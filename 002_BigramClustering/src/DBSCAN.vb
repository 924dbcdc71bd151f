''' <summary>
''' Groups files into clusters by density-based scanning (DBSCAN): a point is a core when at least
''' MinPts - 1 other points are more than MinSim similar to it, and a cluster grows by querying the
''' neighbours of each seed in turn. DBSCAN2 works on a list of n-byte gram profiles and takes
''' points out of that list as they join a cluster. DBSCANE and DBSCANC instead write cluster ids
''' into the caller's array, using UNCLASSIFIED (0) and NOISE (-1) as special labels and numbering
''' clusters from 1. In both array classes, Clustering returns the number of clusters it made.
''' BigramCluster and EditCluster are plain typed lists.
''' </summary>
Public Class DBSCAN2
    Private mMinSim As Double
    Private mMinPts As Integer
    ''' <summary>
    ''' This is the caller's own list, not a copy, and points are removed from it as they join
    ''' clusters. After construction it holds only the points that no cluster took.
    ''' </summary>
    Private mByteBigrams As List(Of nByteBigram)
    Private mClusterList As New List(Of BigramCluster)
    ''' <summary>
    ''' Clustering runs inside the constructor, so Clusters is already filled when construction
    ''' returns.
    ''' </summary>
    Public Sub New(ByVal ByteBigrams As List(Of nByteBigram), ByVal MinSim As Double, ByVal MinPts As Integer)
        mByteBigrams = ByteBigrams
        mMinSim = MinSim
        mMinPts = MinPts
        Clustering()
    End Sub
    ''' <summary>
    ''' A point p is a core when Seeds, its neighbours excluding itself, number at least MinPts - 1.
    ''' Each seed is removed from the list before its own region query, so later queries only see
    ''' points that are still unassigned. A seed pulls in its own neighbours only when it has more
    ''' than MinPts - 1 of them among the remaining points.
    ''' </summary>
    Public Sub Clustering()
        Dim index As Integer = 0
        ' After a cluster forms the scan starts again from the front, since points before index may
        ' have joined it and shifted the rest.
        While index < mByteBigrams.Count
            Dim p As nByteBigram = mByteBigrams.Item(index)
            Dim Seeds As BigramCluster = Me.RegionQuery(p)
            If Seeds.Count >= mMinPts - 1 Then
                For i As Integer = 0 To Seeds.Count - 1
                    mByteBigrams.Remove(Seeds.Item(i))
                    Dim Result As BigramCluster = Me.RegionQuery(Seeds.Item(i))
                    If Result.Count > mMinPts - 1 Then
                        For j As Integer = 0 To Result.Count - 1
                            If Result.Item(j) IsNot p AndAlso Not Seeds.Contains(Result.Item(j)) Then
                                Seeds.Add(Result.Item(j))
                                mByteBigrams.Remove(Result.Item(j))
                            End If
                        Next
                    End If
                Next
                Seeds.Add(p)
                mClusterList.Add(Seeds)
                mByteBigrams.Remove(p)
                index = 0
            Else
                ' p is not a core here, but it stays in the list and can still be taken into a
                ' later cluster as some core's neighbour.
                index += 1
            End If
        End While
    End Sub
    ''' <summary>
    ''' Returns every other remaining point whose similarity to p is strictly greater than MinSim,
    ''' so a similarity exactly equal to MinSim does not count. Passing MinSim lets nByteBigram
    ''' reject pairs with very different lengths before it compares gram counts.
    ''' </summary>
    Private Function RegionQuery(ByVal p As nByteBigram) As BigramCluster
        Dim ret As New BigramCluster
        For i As Integer = 0 To mByteBigrams.Count - 1
            Dim bg1 As nByteBigram = mByteBigrams.Item(i)
            If bg1 IsNot p AndAlso p.GetSimilarity(bg1, mMinSim) > mMinSim Then
                ret.Add(bg1)
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Each cluster lists its gathered neighbours first and its starting core point p last.
    ''' </summary>
    Public ReadOnly Property Clusters()
        Get
            Return mClusterList
        End Get
    End Property
End Class
Public Class DBSCANE
    Public Const UNCLASSIFIED As Integer = 0
    Public Const NOISE As Integer = -1
    Private mMinSim As Double
    Private mMinPts As Integer
    Private mEdits() As EditDistanceInCluster
    ''' <summary>
    ''' Holds the next cluster id to hand out. It starts at 1 so that 0 and -1 stay free for
    ''' UNCLASSIFIED and NOISE.
    ''' </summary>
    Private mMaxClId As Integer = 1

    Public Sub New(ByVal Edits() As EditDistanceInCluster, ByVal MinSim As Double, ByVal MinPts As Integer)
        mEdits = Edits
        mMinSim = MinSim
        mMinPts = MinPts
    End Sub
    ''' <summary>
    ''' Records are visited in array order, and only those still UNCLASSIFIED start an expansion. If
    ''' three clusters form, mMaxClId ends at 4 and the method returns 3.
    ''' </summary>
    Public Function Clustering() As Integer
        For i As Integer = 0 To mEdits.Length - 1
            If mEdits(i).ClId = UNCLASSIFIED Then
                ExpandCluster(i)
            End If
        Next
        Return mMaxClId - 1
    End Function
    ''' <summary>
    ''' QSeeds works as a queue: the While loop re-reads Count, so seeds added during expansion are
    ''' also queried. A point already labelled NOISE is relabelled into the cluster but not queued,
    ''' so the cluster does not grow from it. Points that already belong to a cluster are skipped.
    ''' </summary>
    Private Sub ExpandCluster(ByVal i As Integer)
        Dim QSeeds As ArrayList = RegionQuery(i)
        If QSeeds.Count >= mMinPts - 1 Then
            mEdits(i).ClId = mMaxClId
            Dim Result As ArrayList
            Dim s As Integer = 0
            While s < QSeeds.Count
                mEdits(QSeeds.Item(s)).ClId = mMaxClId
                Result = RegionQuery(QSeeds.Item(s))
                If Result.Count >= mMinPts - 1 Then
                    For j As Integer = 0 To Result.Count - 1
                        If mEdits(Result.Item(j)).ClId <> UNCLASSIFIED AndAlso mEdits(Result.Item(j)).ClId <> NOISE Then
                            Continue For
                        End If
                        If mEdits(Result.Item(j)).ClId = UNCLASSIFIED Then
                            QSeeds.Add(Result.Item(j))
                        End If
                        mEdits(Result.Item(j)).ClId = mMaxClId
                    Next
                End If
                s += 1
            End While
            QSeeds.Add(i)
            mMaxClId += 1
        Else
            mEdits(i).ClId = NOISE
        End If
    End Sub

    ''' <summary>
    ''' Once p has a cluster id, every other record with the same id counts as a neighbour without a
    ''' similarity check. Any other record is tested with LongestSequence.GetSimilarity, which reads
    ''' the files or uses its shared cache.
    ''' </summary>
    Private Function RegionQuery(ByVal p As Integer) As ArrayList
        Dim ret As New ArrayList
        For i As Integer = 0 To mEdits.Length - 1
            If mEdits(p).ClId > UNCLASSIFIED AndAlso i <> p AndAlso mEdits(i).ClId = mEdits(p).ClId Then
                ret.Add(i)
            ElseIf i <> p AndAlso LongestSequence.GetSimilarity(mEdits(i), mEdits(p)) > mMinSim Then
                ret.Add(i)
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' This is the same array the caller passed in. Because the structures are updated in place
    ''' through the array index, the caller's array carries the ClId labels.
    ''' </summary>
    Public ReadOnly Property Clusters() As EditDistanceInCluster()
        Get
            Return mEdits
        End Get
    End Property
End Class
''' <summary>
''' Uses the same scan and expansion as DBSCANE, but on integer keys whose comparable objects come
''' from the RetrieveItem call of the BGCaching passed in.
''' </summary>
Public Class DBSCANC
    Public Const UNCLASSIFIED As Integer = 0
    Public Const NOISE As Integer = -1
    Private mMinSim As Double
    Private mMinPts As Integer
    Private mBGKey() As KeyInCluster
    Private mMaxClId As Integer = 1
    Private mBGCaching As BGCaching
    Public Sub New(ByVal BGKey() As KeyInCluster, ByVal MinSim As Double, ByVal MinPts As Integer, ByVal BGCache As BGCaching)
        mBGKey = BGKey
        mMinSim = MinSim
        mMinPts = MinPts
        mBGCaching = BGCache
    End Sub
    Public Function Clustering() As Integer
        For i As Integer = 0 To mBGKey.Length - 1
            If mBGKey(i).ClId = UNCLASSIFIED Then
                ExpandCluster(i)
            End If
        Next
        Return mMaxClId - 1
    End Function
    Private Sub ExpandCluster(ByVal i As Integer)
        Dim QSeeds As ArrayList = RegionQuery(i)
        If QSeeds.Count >= mMinPts - 1 Then
            mBGKey(i).ClId = mMaxClId
            Dim Result As ArrayList
            Dim s As Integer = 0
            While s < QSeeds.Count
                mBGKey(QSeeds.Item(s)).ClId = mMaxClId
                Result = RegionQuery(QSeeds.Item(s))
                If Result.Count >= mMinPts - 1 Then
                    For j As Integer = 0 To Result.Count - 1
                        If mBGKey(Result.Item(j)).ClId <> UNCLASSIFIED AndAlso mBGKey(Result.Item(j)).ClId <> NOISE Then
                            Continue For
                        End If
                        If mBGKey(Result.Item(j)).ClId = UNCLASSIFIED Then
                            QSeeds.Add(Result.Item(j))
                        End If
                        mBGKey(Result.Item(j)).ClId = mMaxClId
                    Next
                End If
                s += 1
            End While
            QSeeds.Add(i)
            mMaxClId += 1
        Else
            mBGKey(i).ClId = NOISE
        End If
    End Sub

    ''' <summary>
    ''' Unlike DBSCANE, this query neither returns NOISE points nor finds neighbours for a NOISE
    ''' point. As a result, a record labelled NOISE keeps that label to the end.
    ''' </summary>
    Private Function RegionQuery(ByVal p As Integer) As ArrayList
        Dim ret As New ArrayList
        For i As Integer = 0 To mBGKey.Length - 1
            If (mBGKey(i).ClId <> NOISE) And (mBGKey(p).ClId <> NOISE) Then

                If mBGKey(p).ClId > UNCLASSIFIED AndAlso i <> p AndAlso mBGKey(i).ClId = mBGKey(p).ClId Then
                    ret.Add(i)
                ElseIf i <> p AndAlso mBGCaching.RetrieveItem(mBGKey(i).key).GetSimilarity(mBGCaching.RetrieveItem(mBGKey(p).key), mMinSim) > mMinSim Then
                    ret.Add(i)
                End If
            End If
        Next
        Return ret
    End Function
    Public ReadOnly Property Clusters() As KeyInCluster()
        Get
            Return mBGKey
        End Get
    End Property
End Class
Public Class BigramCluster
    Inherits List(Of nByteBigram)
End Class
Public Class EditCluster
    Inherits List(Of EditDistanceInCluster)
End Class
