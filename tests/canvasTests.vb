Public Class canvasTests

    Private Function newBoundCanvas() As classdrawingUI
        Dim drState As classdrawingUI = newCanvas()
        drState.init(New PictureBox With {.Width = 800, .Height = 600})
        Return drState
    End Function

    <Fact>
    Public Sub zoomToTheExtentFillsTheCanvasWithTheSection()
        Dim drState As classdrawingUI = newBoundCanvas()
        drState.CLI.dispatcher("impdeep """ + samplePath + """ --nodialog")
        Dim extent As RectangleF = projectOf(drState).getDrawingBoundBox

        drState.zoomToExtend(extent)

        Dim scale As Double = drState.draw_transform.scale
        Assert.Equal(Math.Min(800 / extent.Width, 600 / extent.Height), scale, 6)
        Assert.Equal(400, (extent.X + extent.Width / 2) * scale + drState.draw_transform.dx, 3)
        Assert.Equal(300, drState.draw_transform.dy - (extent.Y + extent.Height / 2) * scale, 3)
    End Sub

    <Fact>
    Public Sub aCircleIsDrawnAroundItsCentre()
        Dim entities As New classEntitiesCollection
        entities.addCircle(New sCircleType(New sVertexType(10, 0), 20)).color = "1"
        Dim bmp As New Bitmap(100, 100)
        Dim surf As Graphics = Graphics.FromImage(bmp)
        surf.TranslateTransform(40, 50)

        entities.drawGDI(surf, New classDisplayState)

        ' The ring passes through (30, 0) and (10, 20), at (70, 50) and (50, 30) on the bitmap.
        For Each ringPixel As Point In {New Point(70, 50), New Point(50, 30)}
            Dim found As Boolean = False
            For dx As Integer = -1 To 1
                For dy As Integer = -1 To 1
                    found = found Or bmp.GetPixel(ringPixel.X + dx, ringPixel.Y + dy).R > 128
                Next
            Next
            Assert.True(found)
        Next
    End Sub

    <Fact>
    Public Sub aMenuItemRunsItsCommand()
        Dim drState As classdrawingUI = newBoundCanvas()
        drState.CLI.dispatcher("impdeep """ + samplePath + """ --nodialog")

        drState.contextMenuMan.getMenuItem("tria").PerformClick()

        Assert.NotEmpty(projectOf(drState).dtm.triangleDictionary)
    End Sub

    <Fact>
    Public Sub middleDragPansAndTheWheelZoomsAboutThePointer()
        Dim drState As classdrawingUI = newBoundCanvas()
        drState.drawing_MouseDown(Nothing, New MouseEventArgs(MouseButtons.Middle, 1, 100, 100, 0))
        drState.drawing_MouseMove(Nothing, New MouseEventArgs(MouseButtons.Middle, 0, 130, 80, 0))
        drState.drawing_MouseUp(Nothing, New MouseEventArgs(MouseButtons.Middle, 1, 130, 80, 0))
        Assert.Equal(30, drState.draw_transform.dx)
        Assert.Equal(-20, drState.draw_transform.dy)

        Dim before As PointF = drState.translateScreenCoord(200, 150)
        drState.drawing_MouseWheel(Nothing, New MouseEventArgs(MouseButtons.None, 0, 200, 150, 120))
        Assert.Equal(1.2, drState.draw_transform.scale, 6)
        Assert.Equal(before, drState.translateScreenCoord(200, 150))
    End Sub

    <Fact>
    Public Sub layersTakeTheirColourIndex()
        Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb, New sLayerClass("red", 1).getColor.ToArgb)
        Assert.Equal(Color.FromArgb(128, 128, 128).ToArgb, New sLayerClass("grey", 8).getColor.ToArgb)
        Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb, New sLayerClass("orange", 30).getColor.ToArgb)
        Assert.Equal(Color.FromArgb(255, 128, 128).ToArgb, New sLayerClass("pale red", 11).getColor.ToArgb)
        Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb, New sLayerClass("white", 255).getColor.ToArgb)
    End Sub

End Class
