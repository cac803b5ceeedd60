' Answers coordinate lookups over a vertexProvider's points by keeping three lists of point
' indices, ordered by x, y and z. generateSortedLists must run before any search and again after
' points change, since nothing else here rebuilds the lists. A search binary-searches one axis for
' the first sorted position within tolerance, then scans forward to collect point indices. Each
' axis's result becomes the filter for the next, chaining x, then y, then optionally z.
Option Explicit On 

Imports System.Math
Class vertex3DBinarySearch
    Dim pointRef As vertexProvider
    Friend sortedX As New List(Of Integer)
    Friend sortedY As New List(Of Integer)
    Friend sortedZ As New List(Of Integer)

    Friend flagInitialized As Boolean = False
    Public Sub New(ByRef vertexProviderReference As vertexProvider)
        pointRef = vertexProviderReference
    End Sub
    ''' <summary>
    ''' Sorting uses coordinates copied into indexedVertex, while searches read positions through
    ''' getPosition, so both must agree. List.Sort is not stable, so points with equal coordinates
    ''' may appear in any order.
    ''' </summary>
    Friend Function generateSortedLists()

        Dim allp = New List(Of indexedVertex)
        Dim ids = pointRef.getPointIndicesList
        For Each idx As Integer In ids
            Dim p = pointRef.getPointByIndex(idx)
            Dim ip As New indexedVertex(p, idx)
            allp.Add(ip)
        Next
        Dim sortedidsX As New List(Of Integer)
        Dim sortedidsY As New List(Of Integer)
        Dim sortedidsZ As New List(Of Integer)
        allp.Sort(Function(p1, p2) p1.x.CompareTo(p2.x))
        For Each p In allp
            sortedidsX.Add(p.id)
        Next
        allp.Sort(Function(p1, p2) p1.y.CompareTo(p2.y))
        For Each p In allp
            sortedidsY.Add(p.id)
        Next
        allp.Sort(Function(p1, p2) p1.z.CompareTo(p2.z))
        For Each p In allp
            sortedidsZ.Add(p.id)
        Next
        sortedX = sortedidsX
        sortedY = sortedidsY
        sortedZ = sortedidsZ
        flagInitialized = True
    End Function

    ''' <summary>
    ''' Maps a sorted position to that point's coordinate. A coordindex other than 0, 1 or 2 matches
    ''' no Case, and the function returns 0.
    ''' </summary>
    Public Function getXYZsortedVal(index As Integer, coordindex As Integer) As Double
        Select Case coordindex
            Case 0
                Return pointRef.getPointByIndex(sortedX(index)).getPosition.x
            Case 1
                Return pointRef.getPointByIndex(sortedY(index)).getPosition.y
            Case 2
                Return pointRef.getPointByIndex(sortedZ(index)).getPosition.z
        End Select
    End Function
    ''' <summary>
    ''' Returns the point index at a sorted position. An unknown coordindex returns 0.
    ''' </summary>
    Friend Function getXYZsortedIndex(index As Integer, coordindex As Integer) As Integer
        Select Case coordindex
            Case 0
                Return sortedX(index)
            Case 1
                Return sortedY(index)
            Case 2
                Return sortedZ(index)
        End Select
    End Function
    ' Binary search function for the first index with a matching coordinate value within tolerance
    Public Function findFirstMatchingIndex(target As Double, coordindex As Integer, Optional tolerance As Double = 0.0001) As Integer

        Dim mid As Integer
        Dim firstIndex As Integer = -1
        Dim low As Integer = 0
        ' All three lists hold the same points, so the x list's count bounds every axis.
        Dim high As Integer = sortedX.Count - 1

        While low <= high

            ' Dividing with / gives a Double, and CInt rounds halves to even. For example, low 0
            ' and high 3 give 1.5, so mid is 2, while low 0 and high 1 give 0.5, so mid is 0.
            mid = CInt((low + high) / 2)
            Dim midVal As Double = getXYZsortedVal(mid, coordindex)

            If Abs(target - midVal) < tolerance Then
                firstIndex = mid
                Exit While
            ElseIf target < midVal Then
                high = mid - 1
            Else
                low = mid + 1
            End If
        End While

        ' Sorting keeps all matching values adjacent, so walking left from mid finds the first.
        ' For example, take x values 1.0, 2.0, 2.00005, 2.00008 and 3.0 with target 2.0. The
        ' search hits position 2, the walk accepts 1 and stops at 1.0. The result is a sorted
        ' position, not a point index; -1 means no match.
        If firstIndex > 0 Then ' ensure the first match is returned if not initial
            For i = mid - 1 To 0 Step -1
                Dim newVal = getXYZsortedVal(i, coordindex)
                If Abs(target - newVal) < tolerance Then
                    firstIndex = i
                Else
                    Exit For
                End If
            Next
        End If

        Return firstIndex
    End Function

    ''' <summary>
    ''' Returns point indices in the axis's sorted order. They run from the first value within
    ''' tolerance of startTarget up to endTarget plus tolerance. A non-null hitList keeps only
    ''' indices already in it, with a linear Contains per candidate.
    ''' </summary>
    Friend Function findAllMatchingIndexRange(startTarget As Double,
                                              endTarget As Double,
                                              coordindex As Integer,
                                              ByRef hitList As List(Of Integer),
                                              Optional tolerance As Double = 0.0001) As List(Of Integer)

        Dim out As New List(Of Integer)
        Dim firstHit As Integer = findFirstMatchingIndex(startTarget, coordindex, tolerance)
        ' The first hit is taken without checking endTarget, since it already lies within
        ' tolerance of startTarget.
        If firstHit > -1 Then
            If Not hitList Is Nothing Then
                If hitList.Contains(getXYZsortedIndex(firstHit, coordindex)) Then
                    out.Add(getXYZsortedIndex(firstHit, coordindex))
                End If
            Else
                out.Add(getXYZsortedIndex(firstHit, coordindex))
            End If
            For i As Integer = firstHit + 1 To sortedX.Count - 1
                Dim newVal = getXYZsortedVal(i, coordindex)
                If newVal <= endTarget + tolerance Then
                    Dim pid As Integer = getXYZsortedIndex(i, coordindex)

                    If Not hitList Is Nothing Then
                        If hitList.Contains(pid) Then
                            out.Add(pid)
                        End If
                    Else
                        out.Add(pid)
                    End If
                Else
                    Exit For
                End If

            Next
        End If
        Return out
    End Function

    ''' <summary>
    ''' Returns a point within tolerance on x and y, and on z when flag3Dsearch is set, or -1 if
    ''' there is none. With several matches, the first in the last searched axis's order wins.
    ''' </summary>
    Friend Function findPointID(X As Double, Y As Double, Z As Double, flag3Dsearch As Boolean, Optional tolerance As Double = 0.0001) As Integer
        Dim xHits = Me.findAllMatchingIndexRange(X, X, 0, Nothing, tolerance)
        Dim xyHits = findAllMatchingIndexRange(Y, Y, 1, xHits, tolerance)
        Dim xyzHits As List(Of Integer)
        If flag3Dsearch Then
            xyzHits = findAllMatchingIndexRange(Z, Z, 2, xyHits, tolerance)
        Else
            xyzHits = xyHits
        End If
        If xyzHits.Count > 0 Then
            Return xyzHits(0) ' return the first hit
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Corners may come in either order. x and y use a 0.01 tolerance, z the 0.0001 default.
    ''' Each axis is searched from the middle of its range, so a point anywhere in the range starts
    ''' the hits, not only one at the lowest corner.
    ''' </summary>
    Friend Function findPointsInRange(ByRef p1 As sVertexType, p2 As sVertexType, flag3Dsearch As Boolean) As List(Of Integer)
        Dim minX As Double = Math.Min(p1.x, p2.x)
        Dim maxX As Double = Math.Max(p1.x, p2.x)
        Dim minY As Double = Math.Min(p1.y, p2.y)
        Dim maxY As Double = Math.Max(p1.y, p2.y)
        Dim minZ As Double = Math.Min(p1.z, p2.z)
        Dim maxZ As Double = Math.Max(p1.z, p2.z)

        ' For example, x corners 0 and 4 give centre 2 and tolerance 2.01. That accepts x above
        ' -0.01 and up to 4.01.
        Dim xlist = Me.findAllMatchingIndexRange((minX + maxX) / 2, (minX + maxX) / 2, 0, Nothing, (maxX - minX) / 2 + 0.01)
        Dim xylist = Me.findAllMatchingIndexRange((minY + maxY) / 2, (minY + maxY) / 2, 1, xlist, (maxY - minY) / 2 + 0.01)
        If flag3Dsearch Then
            Return Me.findAllMatchingIndexRange((minZ + maxZ) / 2, (minZ + maxZ) / 2, 2, xylist, (maxZ - minZ) / 2 + 0.0001)
        Else
            Return xylist
        End If
    End Function
    ''' <summary>
    ''' Pairs copied coordinates with the point's index so sorted entries can be traced back to
    ''' their points.
    ''' </summary>
    Friend Class indexedVertex
        Inherits sVertexType
        Public Property id As Integer
        Public Sub New(ByRef ver As sVertexType, index As Integer)
            With Me

                .x = ver.x
                .y = ver.y
                .z = ver.z
                .id = index
            End With
        End Sub
    End Class
End Class
