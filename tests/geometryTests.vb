Imports System.Globalization
Imports System.Threading

''' <summary>
''' Tests line and polyline geometry: splitting, extending to another line, moving with the bound
''' box, hatching a concave outline, and writing DXF numbers. The DXF test switches to a culture
''' that uses a decimal comma and restores the original culture afterwards.
''' </summary>
Public Class geometryTests

    <Fact>
    Public Sub aLineThatMissesAClosedPolylineLeavesItWhole()
        Dim square As sPolylineType = newPolyline(0, 0, 4, 0, 4, 4, 0, 4)
        square.closed = True

        ' The upright line at x 10 lies beyond the square, which spans x 0 to 4.
        Dim pieces As List(Of sPolylineType) = square.splitByLineNew(New slineType(10, 0, 10, 4, "0", "ByLayer"))

        ' The one piece returned is the square object itself, not a copy.
        Assert.Same(square, Assert.Single(pieces))
    End Sub

    <Fact>
    Public Sub aLineExtendedToAnotherSaysSo()
        Dim line As New slineType(0, 0, 2, 0, "0", "ByLayer")

        Assert.True(line.modifyExtendToLine(New slineType(5, -1, 5, 1, "0", "ByLayer")))
        ' The end at x 2 is extended to x 5, where the other line crosses y 0.
        Assert.Equal(5, line.vertex(1).x, 6)
    End Sub

    <Fact>
    Public Sub aMovedPolylineHasItsBoxMoved()
        Dim poly As sPolylineType = newPolyline(0, 0, 2, 1)
        poly.render()
        ' The box is computed before the move, so the assertion catches a box left from before the
        ' move.
        poly.getBoundBox()

        poly.move(10, 0, 0)

        Assert.Equal(10, poly.getBoundBox.X)
    End Sub

    <Fact>
    Public Sub anUprightHatchStaysInsideAConcaveOutline()
        ' A C open to the right, listed from its top right corner: an upright line through the
        ' opening crosses it at y 10, 0, 3 and 7.
        Dim shape As sPolylineType = newPolyline(10, 10, 0, 10, 0, 0, 10, 0, 10, 3, 3, 3, 3, 7, 10, 7)
        shape.closed = True

        Dim hatch As sSimpleBlock = shape.renderLineHatch(0.7, 0, "HATCH")

        ' Some hatch lines must fill the arms to the right of x 3.
        Assert.Contains(hatch.entities, Function(e) CType(e, slineType).getMidPoint.x > 3)
        For Each line As slineType In hatch.entities
            Dim middle As sVertexType = line.getMidPoint
            ' No hatch line may have its middle in the opening, where x is above 3 and y is
            ' between 3 and 7.
            Assert.False(middle.x > 3 And middle.y > 3 And middle.y < 7)
        Next
    End Sub

    <Fact>
    Public Sub dxfNumbersKeepTheirDecimalPointInAnyCulture()
        Dim dtm As New classDTM
        dtm.importTerrainFromPoints(New List(Of sTopoPointType) From {
            New sTopoPointType(New sVertexType(0.5, 0)), New sTopoPointType(New sVertexType(4.5, 0)), New sTopoPointType(New sVertexType(0.5, 3))}, False)
        dtm.Triangulate()
        ' The face index is the triangle made of the three imported points, indices 0 to 2.
        Dim face As Integer = dtm.delaunyTriangulator.triangles.FindIndex(Function(t) t.v0 < 3 And t.v1 < 3 And t.v2 < 3)
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            ' de-DE writes a decimal comma, yet each DXF value must appear with a point, on its
            ' own line.
            Assert.Contains(Environment.NewLine & "1.5" & Environment.NewLine, New slineType(1.5, 0, 2, 0, "0", "ByLayer").toDXF)
            Assert.Contains(Environment.NewLine & "2.5" & Environment.NewLine, New sTopoPointType(New sVertexType(2.5, 0)).toDXF)
            Assert.Contains(Environment.NewLine & "4.5" & Environment.NewLine, dtm.triangleToFaceDXF(face))
        Finally
            ' Restoring the culture keeps the de-DE setting from leaking into later tests on this
            ' thread.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
