' Holds a drawing's model and renders it onto a GDI+ surface: the main entity collection, named
' block definitions, overlay collections, named viewports and the display state. draw paints
' overlays and viewport frames first, then the main entities, then block references resolved
' through the block-definition dictionary, so later steps paint over earlier ones. Both
' constructors register an "exportViewport" before calling the overridable init. getViewportBitmap
' renders through draw with overlays switched off for the duration, and exportViewportAsBitmap
' saves that result to a file.
Imports System.Drawing
Imports System.Drawing.Drawing2D


Public MustInherit Class baseClassProject

    ''' <summary>
    ''' Name of project. special characters allowed (underscore, hyphen)
    ''' </summary>
    Friend name As String = "project"
    ''' <summary>
    ''' Main entity collection; its layers are the set that added blocks merge into and then point
    ''' at.
    ''' </summary>
    Friend entities As New classEntitiesCollection

    ''' <summary>
    ''' Keyed by viewport name; addViewport keeps the first viewport registered under a name and
    ''' drops later ones.
    ''' </summary>
    Friend viewports As New Dictionary(Of String, sViewport)
    ''' <summary>
    ''' Keyed by block name; drawBlocks indexes this with each reference's blockName, so a reference
    ''' to an unregistered name throws there.
    ''' </summary>
    Friend blockDefinitions As New Dictionary(Of String, classEntitiesCollection)

    ''' <summary>
    ''' Painted by drawOverlays before the entities, and left out of bitmaps made by
    ''' getViewportBitmap.
    ''' </summary>
    Friend overlays As New List(Of classEntitiesCollection)

    Friend prState As New classDisplayState


    ''' <summary>
    ''' The first registration of a name wins: a duplicate returns before any layer merge. The
    ''' block's layers are merged into the project before the block's layers field is replaced,
    ''' because doing it the other way round would drop the block's own layers before they reach the
    ''' project.
    ''' </summary>
    Friend Sub addBlockDefinition(ByVal name As String, ByRef ent As classEntitiesCollection)
        If blockDefinitions.ContainsKey(name) Then
            Return
        End If
        blockDefinitions.Add(name, ent)
        Me.mergeLayersFromBlock(ent)
        ent.layers = Me.entities.layers

    End Sub
    ''' <summary>
    ''' Removes and re-adds rather than overwriting, so a replacement block goes through the same
    ''' layer merge as a new one.
    ''' </summary>
    Friend Sub updateBlockDefinition(ByVal name As String, ByRef ent As classEntitiesCollection)

        If blockDefinitions.ContainsKey(name) Then
            blockDefinitions.Remove(name)
        End If
        Me.addBlockDefinition(name, ent)
    End Sub


    Friend Sub mergeLayersFromBlock(ByVal blck As classEntitiesCollection)
        For Each l As sLayerClass In blck.layers
            Me.entities.addLayer(l)
        Next
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate or null name; the exception is swallowed, so the
    ''' existing entry stays unchanged.
    ''' </summary>
    Friend Sub addViewport(ByVal vPort As sViewport)
        Try
            viewports.Add(vPort.name, vPort)
        Catch ex As Exception

        End Try

    End Sub

    Public Function getDrawingBoundBox() As RectangleF
        Return entities.getBoundBox
    End Function



    ''' <summary>
    ''' Only references that pass the collection's shouldDraw test are drawn, each with its own
    ''' definition's entities.
    ''' </summary>
    Public Sub drawBlocks(ByRef surf As System.Drawing.Graphics)
        For Each block As sBlockReference In entities.blockRefs

            If entities.shouldDraw(block) Then
                block.draw(surf, prState, blockDefinitions(block.blockName))
            End If

        Next
    End Sub


    Friend flag As New _drawflags
    Friend Class _drawflags
        Friend drawDTM As Boolean = True
        Friend drawPoints As Boolean = True
        Friend drawPtNum As Boolean = True
        Friend drawPtHt As Boolean = True
        Friend drawStationHT As Boolean = True
        Friend drawPtCode As Boolean = True
        Friend exportPt3D As Boolean = False
        Friend drawIso As Boolean = True
        Friend drawLines As Boolean = True
        Friend drawPoly As Boolean = True
        Friend drawLabels As Boolean = True
        Friend drawBounds As Boolean = True
        Friend drawOverlays As Boolean = True
    End Class

    ''' <summary>
    ''' Viewport frames are drawn with the current text scale, which the zoom handlers keep equal to
    ''' the view scale.
    ''' </summary>
    Public Sub drawOverlays(ByRef surf As System.Drawing.Graphics)
        If Not flag.drawOverlays Then Exit Sub
        For Each ol As classEntitiesCollection In overlays
            ol.drawGDI(surf, prState)
        Next
        For Each vp As KeyValuePair(Of String, sViewport) In Me.viewports
            vp.Value.draw(surf, entities, prState.textscale)
        Next


    End Sub



    ''' <summary>
    ''' Looks up the export viewport, creating and registering one if it is absent, for example
    ''' after the dictionary was cleared.
    ''' </summary>
    Friend Function exportViewport() As sViewport
        Try
            Return viewports("exportViewport")
        Catch ex As Exception
            Dim vp As New sViewport("exportViewport")
            addViewport(vp)
            Return vp
        End Try

    End Function
    Friend Sub resetViewports()
        Me.viewports.Clear()
        Dim vp As New sViewport("exportViewport")
        addViewport(vp)
    End Sub
    Friend Function getViewportByName(ByVal viewportName As String) As sViewport
        Try
            Return viewports(viewportName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the window corners back to drawing units. Because translateScreenCoord negates Y, the
    ''' bottom-right corner has the lower Y, so origin is the lower-left corner. Example: scale 2,
    ''' dx 0, dy 0, window 200x100 gives corners (0,0) and (100,-50), hence origin (0,-50), width
    ''' 100, height 50.
    ''' </summary>
    Friend Function getCurrentViewport(ByVal drstate As baseclassDrawingUI) As sViewport
        Dim vport As New sViewport("currentViewport")
        Dim topLeft As Drawing.PointF = drstate.translateScreenCoord(0, 0)
        Dim bottomRight As Drawing.PointF = drstate.translateScreenCoord(drstate.w_width, drstate.w_height)
        vport.origin.x = topLeft.X
        vport.width = Math.Abs(bottomRight.X - topLeft.X)
        vport.height = Math.Abs(bottomRight.Y - topLeft.Y)
        vport.origin.y = bottomRight.Y
        Return vport
    End Function

    ''' <summary>
    ''' The overlay flag is saved and cleared so exports contain only drawing content. Any exception
    ''' while drawing is swallowed, and the bitmap is returned as far as it got.
    ''' </summary>
    Friend Function getViewportBitmap(ByVal vport As sViewport, ByVal pixelWidth As Integer, ByVal pixelHeight As Integer) As Bitmap
        Dim bmp As New Bitmap(pixelWidth, pixelHeight)

        Dim surf As Graphics = Graphics.FromImage(bmp)
        Dim overlaysFlag As Boolean = flag.drawOverlays
        flag.drawOverlays = False
        If Not IsNothing(vport) Then
            Try
                Dim vscale As Double = vport.getScale(pixelWidth, pixelHeight)
                surf.ScaleTransform(vscale, vscale)

                ' Centres the viewport horizontally. Example: vscale 2 and 200 pixels show 100
                ' units; with width 80 and origin.x 10, tX = -10 - (80 - 100) / 2 = 0, so units 0
                ' to 100 appear with the viewport's 10 to 90 in the middle.
                Dim tX As Double = -vport.origin.x - (vport.width - pixelWidth / vscale) / 2
                Dim tY As Double = vport.origin.y + pixelHeight / vscale + (vport.height - pixelHeight / vscale) / 2
                ' Prepend applies this shift in drawing units before the scale set above.
                surf.TranslateTransform(tX, tY, MatrixOrder.Prepend)
                surf.Clear(Drawing.Color.White)
                draw(surf)
            Catch ex As Exception

            End Try
        End If
        ' Restored outside the Try, so the flag comes back even when drawing failed.
        flag.drawOverlays = overlaysFlag
        surf.Dispose()
        Return bmp

    End Function

    ''' <summary>
    ''' Only the extensions ".jpg" and ".png" are matched, case-insensitively. Any other name, such
    ''' as ".jpeg", writes no file but still returns True.
    ''' </summary>
    Friend Function exportViewportAsBitmap(ByVal fname As String, ByVal vport As sViewport, ByVal pixelWidth As Integer, ByVal pixelHeight As Integer) As Boolean
        Dim bmp As Bitmap = getViewportBitmap(vport, pixelWidth, pixelHeight)
        Select Case Right(fname, 4).ToLower
            Case ".jpg"
                bmp.Save(fname, System.Drawing.Imaging.ImageFormat.Jpeg)
            Case ".png"
                bmp.Save(fname, System.Drawing.Imaging.ImageFormat.Png)
        End Select
        bmp.Dispose()
        Return True
    End Function


    Public Overridable Sub init()
    End Sub
    ''' <summary>
    ''' The viewport is added before init so that overrides of init can rely on it.
    ''' </summary>
    Sub New()
        addViewport(New sViewport("exportViewport"))
        init()
    End Sub
    Sub New(ByVal _name As String)
        name = _name

        addViewport(New sViewport("exportViewport"))
        init()
    End Sub

    Public Overridable Sub draw(ByRef surf As Graphics)
        Me.drawOverlays(surf)
        entities.drawGDI(surf, prState)
        drawBlocks(surf)
    End Sub


    ''' <summary>
    ''' When the import returns Nothing, the collection's layers stay as they were.
    ''' </summary>
    Friend Sub initLayersFromFile(ByVal pr As classEntitiesCollection, ByVal filename As String)
        Dim l As Collection = pr.importLayersFromFileToCollection(filename)
        If Not l Is Nothing Then
            pr.importLayerCollection(l, True, True)
        End If
    End Sub


End Class
