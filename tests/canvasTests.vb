''' <summary>
''' Tests the canvas's view transform, its GDI drawing, layer colours, menu commands and layer
''' files. The drawing tests render onto small bitmaps through a translated or scaled Graphics and
''' then probe pixels. litNear accepts any of the nine pixels around a point, so a stroke that lands
''' one pixel off still passes. newBoundCanvas binds the canvas to an 800 by 600 picture box, and
''' the zoom and pan tests take their expected screen numbers from that size.
''' </summary>
Public Class canvasTests

    ''' <summary>
    ''' True when a pixel within one of (x, y) has a bright red channel.
    ''' </summary>
    Private Function litNear(ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer) As Boolean
        ' dx and dy run from -1 to 1, so x and y must lie at least one pixel inside the bitmap or
        ' GetPixel throws.
        For dx As Integer = -1 To 1
            For dy As Integer = -1 To 1
                ' Only the red channel is read, so a white pixel also counts, as red (255, 0, 0)
                ' does.
                If bmp.GetPixel(x + dx, y + dy).R > 128 Then Return True
            Next
        Next
        Return False
    End Function

    Private Function newBoundCanvas() As classdrawingUI
        Dim drState As classdrawingUI = newCanvas()
        ' The 800 by 600 size sets the screen centre (400, 300) that the zoom assertions expect.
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
        ' The scale is the smaller of the two fits, so the whole extent is visible; for example,
        ' an extent 400 wide and 100 high fits at min(2, 6) = 2.
        Assert.Equal(Math.Min(800 / extent.Width, 600 / extent.Height), scale, 6)
        ' A world x maps to the screen as x times scale plus dx, so the centre of the extent must
        ' land at 400, half the width.
        Assert.Equal(400, (extent.X + extent.Width / 2) * scale + drState.draw_transform.dx, 3)
        ' Screen y grows downward while world y grows upward, so a world y maps to dy minus y
        ' times scale; the centre must land at 300.
        Assert.Equal(300, drState.draw_transform.dy - (extent.Y + extent.Height / 2) * scale, 3)
    End Sub

    <Fact>
    Public Sub aCircleIsDrawnAroundItsCentre()
        Dim entities As New classEntitiesCollection
        ' Colour "1" is index 1, which is red, so litNear can find the ring.
        entities.addCircle(New sCircleType(New sVertexType(10, 0), 20)).color = "1"
        Dim bmp As New Bitmap(100, 100)
        Dim surf As Graphics = Graphics.FromImage(bmp)
        surf.TranslateTransform(40, 50)

        entities.drawGDI(surf, New classDisplayState)

        ' The ring passes through (30, 0) and (10, 20), at (70, 50) and (50, 30) on the bitmap.
        Assert.True(litNear(bmp, 70, 50))
        Assert.True(litNear(bmp, 50, 30))
    End Sub

    <Fact>
    Public Sub aMenuItemRunsItsCommand()
        Dim drState As classdrawingUI = newBoundCanvas()
        drState.CLI.dispatcher("impdeep """ + samplePath + """ --nodialog")

        ' The menu item named "tria" must have the same effect as the tria command line: the dtm
        ' ends up with triangles.
        drState.contextMenuMan.getMenuItem("tria").PerformClick()

        Assert.NotEmpty(projectOf(drState).dtm.triangleDictionary)
    End Sub

    <Fact>
    Public Sub middleDragPansAndTheWheelZoomsAboutThePointer()
        Dim drState As classdrawingUI = newBoundCanvas()
        ' A middle-button drag from (100, 100) to (130, 80) moves the view by the pointer's
        ' travel, giving dx 30 and dy -20.
        drState.drawing_MouseDown(Nothing, New MouseEventArgs(MouseButtons.Middle, 1, 100, 100, 0))
        drState.drawing_MouseMove(Nothing, New MouseEventArgs(MouseButtons.Middle, 0, 130, 80, 0))
        drState.drawing_MouseUp(Nothing, New MouseEventArgs(MouseButtons.Middle, 1, 130, 80, 0))
        Assert.Equal(30, drState.draw_transform.dx)
        Assert.Equal(-20, drState.draw_transform.dy)

        Dim before As PointF = drState.translateScreenCoord(200, 150)
        ' One wheel notch (delta 120) must bring the scale to 1.2 and keep the same world point
        ' under the pointer at (200, 150), so dx and dy change as well.
        drState.drawing_MouseWheel(Nothing, New MouseEventArgs(MouseButtons.None, 0, 200, 150, 120))
        Assert.Equal(1.2, drState.draw_transform.scale, 6)
        Assert.Equal(before, drState.translateScreenCoord(200, 150))
    End Sub

    <Fact>
    Public Sub layersTakeTheirColourIndex()
        ' The expected values follow the getDXFcolor formula. Index 30 has hue 30, value 1 and
        ' saturation 1, so red is 255, green is 255 times 0.5 = 127.5, which CInt rounds to 128,
        ' and blue is 0. Index 11 is odd, so its saturation is 0.5, and green and blue are 255
        ' times 0.5, which also rounds to 128. Index 255 gives 51 + 5 times 41 = 256, which is
        ' capped at 255.
        Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb, New sLayerClass("red", 1).getColor.ToArgb)
        Assert.Equal(Color.FromArgb(128, 128, 128).ToArgb, New sLayerClass("grey", 8).getColor.ToArgb)
        Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb, New sLayerClass("orange", 30).getColor.ToArgb)
        Assert.Equal(Color.FromArgb(255, 128, 128).ToArgb, New sLayerClass("pale red", 11).getColor.ToArgb)
        Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb, New sLayerClass("white", 255).getColor.ToArgb)
    End Sub

    <Fact>
    Public Sub aBoundBoxIsDrawnAroundItsEntity()
        Dim entities As New classEntitiesCollection
        ' The line is on layer "0" with colour "1", so its box is drawn in red.
        Dim line As slineType = entities.addLine(New slineType(10, 10, 30, 30, "0", "1"))
        entities.addCircle(New sCircleType(New sVertexType(10, 0), 20))
        Dim bmp As New Bitmap(100, 100)
        Dim surf As Graphics = Graphics.FromImage(bmp)
        surf.TranslateTransform(0, 50)

        line.drawBoundBox(surf, entities, 1)

        ' The line runs from (10, 40) to (30, 20) on the bitmap, and so does its box.
        Assert.True(litNear(bmp, 20, 20))
        Assert.True(litNear(bmp, 20, 40))
        ' The circle centred at (10, 0) with radius 20 spans x from -10 to 30 and y from -20 to
        ' 20. The line raises the top to y 30, so the box is 40 wide and 50 high.
        Assert.Equal(New RectangleF(-10, -20, 40, 50), entities.getBoundBox)
    End Sub

    <Fact>
    Public Sub topoPointsShowTheirCodeOnlyWhenAsked()
        Dim entities As New classEntitiesCollection
        entities.topoPoints.Add(New sTopoPointType(New sVertexType(5, -5)) With {.name = "1", .pcode = "CODE"})
        For Each drawCode As Boolean In {False, True}
            Dim bmp As New Bitmap(200, 200)
            Dim surf As Graphics = Graphics.FromImage(bmp)
            surf.ScaleTransform(10, 10)

            ' Only the last flag changes between the two passes; the pixel scan checks that blue
            ' appears exactly when it is True.
            entities.drawTopoPoints(surf, 10, True, False, drawCode)

            Dim blue As Boolean = False
            For x As Integer = 0 To 199
                For y As Integer = 0 To 199
                    Dim pixel As Color = bmp.GetPixel(x, y)
                    ' A pixel counts as blue only when blue is strong and both red and green are
                    ' weak.
                    blue = blue Or (pixel.B > 128 And pixel.R < 64 And pixel.G < 64)
                Next
            Next
            Assert.Equal(drawCode, blue)
        Next
    End Sub

    <Fact>
    Public Sub aLayerFileTurnsOffTheLayersMarkedOff()
        Dim fileName As String = IO.Path.GetTempFileName()
        ' Lines that start with "#" carry no layer, and each layer line gives tag, name, colour,
        ' linetype, state and weight, separated by commas.
        IO.File.WriteAllLines(fileName, {"# tag, name, colour, linetype, state, weight", "A, WALLS, 1, Continuous, ON, 30", "B, GRID, 8, Continuous, OFF, 1"})
        Dim pr As New classProject("layers")

        pr.initLayersFromFile(pr.entities, fileName)

        ' Both lines have colour "ByLayer", so only their layer's ON or OFF state decides: WALLS
        ' is ON and GRID is OFF.
        Assert.True(pr.entities.shouldDraw(New slineType(0, 0, 1, 1, "WALLS", "ByLayer")))
        Assert.False(pr.entities.shouldDraw(New slineType(0, 0, 1, 1, "GRID", "ByLayer")))
    End Sub

End Class
