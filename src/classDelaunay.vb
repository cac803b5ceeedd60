''' <summary>
''' Delaunay triangulation of the DTM points in x and y (Bowyer-Watson). Each point in turn removes
''' the triangles whose circumcircle holds it and joins the outline of the hole to itself. The
''' points keep their keys 0 to Count - 1. The enclosing super-triangle takes Count, Count + 1 and
''' Count + 2, and the triangles that use it stay in the list.
''' </summary>
Friend Class classDelaunay

    Friend Structure sTriangle
        Friend v0, v1, v2 As Integer
    End Structure

    Friend triangles As New List(Of sTriangle)
    ''' <summary>
    ''' The last index of triangles, not a count; -1 when there are none.
    ''' </summary>
    Friend maxTriangles As Integer = -1
    Private pointX As New List(Of Double)
    Private pointY As New List(Of Double)

    Friend Sub importTerrainFromPoints(ByRef points As Dictionary(Of Integer, classDTM.sIsoVertex))
        pointX.Clear()
        pointY.Clear()
        For i As Integer = 0 To points.Count - 1
            pointX.Add(points(i).x)
            pointY.Add(points(i).y)
        Next
    End Sub

    Friend Sub Triangulate()
        Dim n As Integer = pointX.Count
        triangles.Clear()
        maxTriangles = -1
        If n = 0 Then Return

        ' The super-triangle lies a hundred extents away, so that no circumcircle of the points'
        ' own triangles reaches its corners.
        Dim size As Double = 100 * Math.Max(1, Math.Max(pointX.Max - pointX.Min, pointY.Max - pointY.Min))
        Dim midX As Double = (pointX.Max + pointX.Min) / 2
        Dim midY As Double = (pointY.Max + pointY.Min) / 2
        pointX.AddRange({midX - 2 * size, midX + 2 * size, midX})
        pointY.AddRange({midY - size, midY - size, midY + 2 * size})
        triangles.Add(New sTriangle With {.v0 = n, .v1 = n + 1, .v2 = n + 2})

        For p As Integer = 0 To n - 1
            ' Edges of the removed triangles: one counted twice lies inside the hole, one counted
            ' once on its outline.
            Dim holeEdges As New Dictionary(Of classDTM.edgeKey, Integer)
            For t As Integer = triangles.Count - 1 To 0 Step -1
                Dim tri As sTriangle = triangles(t)
                If Not inCircumcircle(tri, p) Then Continue For
                For Each edge As classDTM.edgeKey In {New classDTM.edgeKey(tri.v0, tri.v1), New classDTM.edgeKey(tri.v1, tri.v2), New classDTM.edgeKey(tri.v2, tri.v0)}
                    If holeEdges.ContainsKey(edge) Then holeEdges(edge) += 1 Else holeEdges.Add(edge, 1)
                Next
                ' The last triangle, already tested, takes the freed slot.
                triangles(t) = triangles(triangles.Count - 1)
                triangles.RemoveAt(triangles.Count - 1)
            Next
            For Each edge As KeyValuePair(Of classDTM.edgeKey, Integer) In holeEdges
                If edge.Value = 1 Then triangles.Add(New sTriangle With {.v0 = edge.Key.v0, .v1 = edge.Key.v1, .v2 = p})
            Next
        Next

        pointX.RemoveRange(n, 3)
        pointY.RemoveRange(n, 3)
        maxTriangles = triangles.Count - 1
    End Sub

    ''' <summary>
    ''' The in-circle determinant, taken relative to the point and signed by the triangle's
    ''' winding. A point on the circle, within rounding, counts as outside, so four points on one
    ''' circle (a grid square) keep the two triangles they already have.
    ''' </summary>
    Private Function inCircumcircle(ByRef tri As sTriangle, ByVal p As Integer) As Boolean
        Dim ax As Double = pointX(tri.v0) - pointX(p), ay As Double = pointY(tri.v0) - pointY(p)
        Dim bx As Double = pointX(tri.v1) - pointX(p), by As Double = pointY(tri.v1) - pointY(p)
        Dim cx As Double = pointX(tri.v2) - pointX(p), cy As Double = pointY(tri.v2) - pointY(p)
        Dim a2 As Double = ax * ax + ay * ay, b2 As Double = bx * bx + by * by, c2 As Double = cx * cx + cy * cy
        Dim det As Double = a2 * (bx * cy - cx * by) + b2 * (cx * ay - ax * cy) + c2 * (ax * by - bx * ay)
        Dim magnitude As Double = a2 * Math.Abs(bx * cy - cx * by) + b2 * Math.Abs(cx * ay - ax * cy) + c2 * Math.Abs(ax * by - bx * ay)
        Dim winding As Double = (bx - ax) * (cy - ay) - (by - ay) * (cx - ax)
        Return det * Math.Sign(winding) > 0.000000000001 * magnitude
    End Function

End Class
