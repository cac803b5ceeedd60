''' <summary>
''' Triangulates a rectangle's corners, a regular grid and random interior points. It then checks
''' that no point lies inside any triangle's circumcircle and that the triangle areas add up to the
''' rectangle's area, so the hull is covered with no overlap and no gap.
''' </summary>
Public Class delaunayTests

    <Fact>
    Public Sub trianglesAreDelaunayAndCoverTheHullOnce()
        ' The corners of a 10 by 6 rectangle, a grid inside it (four points to a circle) and
        ' scattered points.
        Dim points As New List(Of sTopoPointType)
        For Each corner As sVertexType In {New sVertexType(0, 0), New sVertexType(10, 0), New sVertexType(10, 6), New sVertexType(0, 6)}
            points.Add(New sTopoPointType(corner))
        Next
        ' The grid spacing is 2 by 1.5, so each grid cell puts four points on one circle, a case
        ' where more than one triangulation is Delaunay.
        For i As Integer = 1 To 4
            For j As Integer = 1 To 3
                points.Add(New sTopoPointType(New sVertexType(i * 2, j * 1.5)))
            Next
        Next
        ' Seed 7 makes the random points repeat from run to run. The 0.1 margins keep them
        ' strictly inside, so the hull is the four corners.
        Dim random As New Random(7)
        For i As Integer = 1 To 40
            points.Add(New sTopoPointType(New sVertexType(0.1 + random.NextDouble() * 9.8, 0.1 + random.NextDouble() * 5.8)))
        Next

        Dim dtm As New classDTM
        dtm.importTerrainFromPoints(points, False)
        dtm.Triangulate()

        Dim area As Double = 0
        For Each triangle As classDTM.dtmTriangle In dtm.triangleDictionary.Values
            Dim a As sVertexType = dtm.terrainIsoPoints(triangle.v0), b As sVertexType = dtm.terrainIsoPoints(triangle.v1), c As sVertexType = dtm.terrainIsoPoints(triangle.v2)
            ' d is four times the triangle's signed area; it would be zero for three points in a
            ' line.
            Dim d As Double = 2 * (a.x * (b.y - c.y) + b.x * (c.y - a.y) + c.x * (a.y - b.y))
            Dim center As New sVertexType(((a.x ^ 2 + a.y ^ 2) * (b.y - c.y) + (b.x ^ 2 + b.y ^ 2) * (c.y - a.y) + (c.x ^ 2 + c.y ^ 2) * (a.y - b.y)) / d,
                                          ((a.x ^ 2 + a.y ^ 2) * (c.x - b.x) + (b.x ^ 2 + b.y ^ 2) * (a.x - c.x) + (c.x ^ 2 + c.y ^ 2) * (b.x - a.x)) / d)
            For Each p As sTopoPointType In points
                ' The 0.000001 allowance lets points that lie on the circle, such as the grid's,
                ' pass.
                Assert.True(center.distanceToVertex(p.position) > center.distanceToVertex(a) - 0.000001)
            Next
            area += triangle.getArea(dtm.terrainIsoPoints)
        Next
        ' The 10 by 6 rectangle has area 60.
        Assert.Equal(60, area, 6)
    End Sub

End Class
