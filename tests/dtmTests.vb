''' <summary>
''' Tests the terrain model: contour points along a level edge, a box search over sorted points,
''' appending points, and breaklines given only as index pairs. newDtm reads its arguments in
''' triples of x, y and z, one point per triple; one or two values left over at the end are ignored.
''' </summary>
Public Class dtmTests

    Private Function newDtm(ParamArray xyz() As Double) As classDTM
        Dim points As New List(Of sTopoPointType)
        For i As Integer = 0 To xyz.Length - 3 Step 3
            points.Add(New sTopoPointType(New sVertexType(xyz(i), xyz(i + 1), xyz(i + 2))))
        Next
        Dim dtm As New classDTM
        dtm.importTerrainFromPoints(points, False)
        Return dtm
    End Function

    <Fact>
    Public Sub aContourAlongAFlatEdgeHasNoUndefinedPoints()
        ' Two corners at 10.5, a contour level, and the third below.
        Dim dtm As classDTM = newDtm(0, 0, 10, 4, 0, 10.5, 0, 4, 10.5)
        dtm.Triangulate()

        dtm.calculateIso()

        Assert.NotEmpty(dtm.isoVertex)
        ' Checks that no contour point has NaN in x or y.
        Assert.DoesNotContain(dtm.isoVertex, Function(v) Double.IsNaN(v.x) Or Double.IsNaN(v.y))
    End Sub

    <Fact>
    Public Sub aBoxFindsThePointsInsideItWhereverItsCornersLie()
        ' The points get indices 0 to 2 at (0, 0), (5, 5) and (20, 20).
        Dim dtm As classDTM = newDtm(0, 0, 0, 5, 5, 0, 20, 20, 0)
        dtm.pointIDandSort()

        ' The box from (1, 1) to (10, 10) holds only point 1.
        Assert.Equal({1}, dtm.sorted.findPointsInRange(New sVertexType(1, 1), New sVertexType(10, 10), False))
        ' Corners given maximum first must still work: the box from (2, 2) to (30, 30) holds
        ' points 1 and 2.
        Assert.Equal({1, 2}, dtm.sorted.findPointsInRange(New sVertexType(30, 30), New sVertexType(2, 2), False))
    End Sub

    <Fact>
    Public Sub appendedPointsJoinThoseThere()
        Dim dtm As classDTM = newDtm(0, 0, 0, 5, 0, 0)

        ' With True the new point is appended after the existing ones, so it gets key 2.
        dtm.importTerrainFromPoints(New List(Of sTopoPointType) From {New sTopoPointType(New sVertexType(0, 5))}, True)

        Assert.Equal({0, 1, 2}, dtm.terrainIsoPoints.Keys)
        Assert.Equal(5, dtm.terrainIsoPoints(2).y)
    End Sub

    <Fact>
    Public Sub breaklinePairsCountWithoutSourcePolylines()
        Dim dtm As classDTM = newDtm(0, 0, 0, 5, 0, 0, 0, 5, 0)
        dtm.breaklinePairsSource.Add(New classDTM.dtmEdge(0, 2))

        ' initialize must turn the pair (0, 2) into a breakline even though no source polyline
        ' exists.
        dtm.initialize()

        Assert.True(dtm.breakLines.ContainsKey(New classDTM.edgeKey(0, 2)))
    End Sub

End Class
