''' <summary>
''' Tests angular and linear dimensions: where their text lands, how many decimals they show, and
''' how the offset and the bound box respond to moves. Each test draws onto a throwaway 10 by 10
''' bitmap and reads the text that draw placed.
''' </summary>
Public Class dimensionTests

    Private ReadOnly entities As New classEntitiesCollection

    <Fact>
    Public Sub anAngleAcrossNorthHasItsTextBetweenItsRays()
        Dim vertex As New sVertexType(0, 0)
        ' The rays at 350 and 20 degrees straddle north. At radius 10, text in the 30 degree gap
        ' between them sits near y 10; text on the 330 degree arc the other way round would not.
        Dim dimension As New sAngularDimension(vertex, vertex.themA_deg(350, 10), vertex.themA_deg(20, 10), 0, 10)

        dimension.draw(Graphics.FromImage(New Bitmap(10, 10)), entities, 1)

        Assert.True(dimension.textEnt.insertP.y > 9)
    End Sub

    <Fact>
    Public Sub aDimensionShowsItsDecimalsAndFollowsANewOffset()
        Dim dimension As New sLinearDimension(New sVertexType(0, 0), New sVertexType(0, 4), sLinearDimension.LD_orientation_VERTICAL, 1, 0.5)
        dimension.textDecimals = 0
        ' The 4 unit vertical span, drawn with 0 decimals, must read "4".
        dimension.draw(Graphics.FromImage(New Bitmap(10, 10)), entities, 1)
        Assert.Equal("4", CType(dimension.entities.Last, sTextType).text)

        ' A through point at x -5 moves the dimension line to the left, so the text ends up more
        ' than 4 from the measured points.
        dimension.setOffsetFromThroughPoint(New sVertexType(-5, 2), 0)
        dimension.draw(Graphics.FromImage(New Bitmap(10, 10)), entities, 1)

        Assert.True(Math.Abs(CType(dimension.entities.Last, sTextType).insertP.x) > 4)
    End Sub

    <Fact>
    Public Sub anAlignedDimensionKeepsItsOffsetAndMovesItsBox()
        ' The aligned span from (0, 0) to (3, 4) is 5 long and has offset 2.
        Dim dimension As New sLinearDimension(New sVertexType(0, 0), New sVertexType(3, 4), sLinearDimension.LD_orientation_ALLIGNED, 2, 0.5)
        Dim before As RectangleF = dimension.getBoundBox

        dimension.move(10, 0, 0)
        Assert.Equal(before.X + 10, dimension.getBoundBox.X, 4)

        dimension.setOffsetFromThroughPoint(New sVertexType(10, 10), 0)
        ' For an aligned dimension the through point (10, 10) must leave the offset at 2.
        Assert.Equal(2, dimension.dimOffset)
    End Sub

End Class
