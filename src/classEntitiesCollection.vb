' Holds a drawing's entities in one list per entity kind and its layers in a name-keyed
' Collection, and paints them onto a GDI+ Graphics surface. Each add method registers the entity's
' layer before storing the entity, so later pen, brush and visibility lookups find it. drawGDI
' fixes the paint order, and shouldDraw hides entities on layers that are off or frozen. The class
' also resolves pens, brushes and hatch textures from entity or layer attributes, moves or rotates
' every entity, computes overall extents, imports layer definitions from lists, collections or
' delimited text files, and snaps a position to the nearest topo point.
Imports System.Drawing.Drawing2D
Imports dxSectionTriangulator.sg_helper


Public Class classEntitiesCollection

    ''' <summary>
    ''' When isBlock is True, colour and line-weight lookups use blockLayer instead of each entity's
    ''' own layer; dash pattern and visibility lookups still use the entity's layer.
    ''' </summary>
    Friend isBlock As Boolean = False, blockLayer As String = "0"
    Friend topoPoints As New List(Of sTopoPointType)
    Friend points As New List(Of sPointType)
    Friend lines As New List(Of slineType)
    Friend polylines As New List(Of sPolylineType)
    Friend hatches As New List(Of sHatchType)
    Friend labels As New List(Of sTextType)
    Friend arcs As New List(Of sArcType)
    Friend blockRefs As New List(Of sBlockReference)
    Friend circles As New List(Of sCircleType)
    Friend linearDimensions As New List(Of sLinearDimension)
    Friend angularDimensions As New List(Of sAngularDimension)
    Friend tables As New List(Of sTable)
    Friend simpleBlocks As New List(Of sSimpleBlock)

    ''' <summary>
    ''' Keys are layer names, and a Visual Basic Collection matches keys without regard to case. The
    ''' constructor seeds layer "0".
    ''' </summary>
    Friend layers As New Collection
    Friend f_drawBoundBoxes As Boolean = False

    Friend Property settingDimensionTextInline = True
    Friend Property settingVertTextAutoRotate = True
    Friend Property settingVertTextAlwaysHorizontal = False
    Friend Property defaultFontFamily As String = "Arial"
    Friend privateFonts As New Drawing.Text.PrivateFontCollection
    ''' <summary>
    ''' Becomes True only after a font file loads without error, so a failed load leaves getFont on
    ''' the default family.
    ''' </summary>
    Private usePrivateFonts As Boolean = False
    Friend Sub addPrivateFont(ByVal path As String)
        Try
            ' Any exception from loading is swallowed, and the call then has no effect.
            privateFonts.AddFontFile(path)
            usePrivateFonts = True
        Catch ex As Exception

        End Try
    End Sub
    Friend Function getFont(ByVal ht) As Drawing.Font
        ' Once any private font has loaded, every font uses the first family in the private
        ' collection, whatever defaultFontFamily holds.
        If usePrivateFonts Then Return New Drawing.Font(privateFonts.Families(0), ht, FontStyle.Regular)
        Return New Drawing.Font(defaultFontFamily, ht, FontStyle.Regular)
    End Function
    ''' <summary>
    ''' Names and colours are parallel arrays paired by index, so both must have the same length.
    ''' </summary>
    Public Sub New()
        Dim lNames() As String = {"0"}
        Dim lColors() As Integer = {8}
        Dim newLayer As sLayerClass
        For i = 0 To lNames.Length - 1
            newLayer = New sLayerClass
            newLayer.name = lNames(i)
            newLayer.acadColor = lColors(i)
            layers.Add(newLayer, newLayer.name)
        Next
    End Sub

    Public Function getPenFromAttributes(ent As sEntityGeneric, baseScale As Double) As Drawing.Pen
        Dim col As String = ent.color
        Dim acadcol As Integer = Val(ent.color)
        Dim lw As Single = 0, d2px As Single = 15
        Dim returnPen As Drawing.Pen, tLyr As sLayerClass
        ' A weight of -1 takes the layer's weight. A weight above 25 uses the entity's own weight.
        ' Anything else leaves width 0, which GDI+ draws one pixel wide. Example: weight 50 at
        ' baseScale 2 gives 50 / 15 / 2 ≈ 1.67.
        If ent.lineWeight = -1 Then
            If Not isBlock Then
                ' Passing True creates the layer with defaults if the name is unknown, so the
                ' lookup never returns Nothing.
                tLyr = getLayer(ent.layer, True)
            Else
                tLyr = getLayer(blockLayer, True)
            End If
            lw = tLyr.lineWeight / d2px / baseScale
        ElseIf ent.lineWeight > 25 Then
            lw = ent.lineWeight / d2px / baseScale
        End If
        ' An empty colour, 256 or ByLayer all mean the layer's colour. Any other value goes
        ' through getDXFcolor.
        If col = "" Or col = "256" Or col = "ByLayer" Then
            Dim ll As sLayerClass
            If Not isBlock Then
                ll = getLayer(ent.layer, True)
            Else
                ll = getLayer(blockLayer, True)
            End If
            returnPen = New Drawing.Pen(ll.getColor(), lw)
        Else
            returnPen = New Drawing.Pen(getDXFcolor(col), lw)
        End If


        applyDashPattern(returnPen, ent)


        Return returnPen
    End Function

    ''' <summary>
    ''' Returns True when a dash pattern was applied and False when the pen stays solid. A ByLayer
    ''' linetype on a layer flagged with the default linetype counts as solid.
    ''' </summary>
    Public Function applyDashPattern(ByVal drPen As Drawing.Pen, ByVal ent As sEntityGeneric) As Boolean
        Dim linetypeName As String
        If ent.lineType = "ByLayer" Then
            Dim aLyr As sLayerClass = getLayer(ent.layer, True)
            If aLyr.flagDefaultLinetype Then Return False
            linetypeName = getLayer(ent.layer, True).linetype
        Else
            linetypeName = ent.lineType
        End If
        Select Case linetypeName
            Case "Continuous"
                Return False
            ' Every linetype name except Continuous gets the same dash. DashPattern lengths are
            ' multiples of the pen width, so the dash scales with line weight.
            Case Else
                drPen.DashPattern = {0.3, 0.2}
                drPen.DashStyle = Drawing2D.DashStyle.Custom
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Unlike the pen lookup, this indexes the layer Collection directly. A name that is not
    ''' registered raises an exception instead of creating the layer. The alpha value must lie
    ''' between 0 and 255 for Color.FromArgb.
    ''' </summary>
    Public Function getBrushFromColor(col As String, lyr As String, Optional alpha As Integer = 255) As Drawing.Brush
        If col = "" Or col = "256" Or col = "ByLayer" Then
            Dim ll As sLayerClass
            If Not isBlock Then
                ll = layers(lyr)
            Else
                ll = layers(blockLayer)
            End If
            Return New Drawing.SolidBrush(Color.FromArgb(alpha, ll.getColor()))
        Else
            Return New Drawing.SolidBrush(Color.FromArgb(alpha, getDXFcolor(col)))
        End If
    End Function

    Public Function getTextureBrushFromAttributes(ent As sHatchType, Optional baseScale As Double = 1) As Drawing.TextureBrush
        ' The fill alpha and fill colour are baked into the tile through this pen.
        Dim drPen As New Drawing.Pen(Color.FromArgb(ent.fillAlpha, getDXFcolor(ent.fillColor)))
        Dim texture As Drawing.Bitmap = getTextureFromName(ent.pattern, drPen)
        ' The brush keeps its own copy of the tile, so the tile and the pen can go.
        Dim returnBrush As New Drawing.TextureBrush(texture)
        texture.Dispose() : drPen.Dispose()
        Dim scx As Double
        ' With fixedScale the pattern scale is divided by baseScale. Example: textureScale 2 at
        ' baseScale 4 gives a transform scale of 0.5. Otherwise textureScale is used unchanged.
        If ent.fixedScale Then
            scx = ent.textureScale / baseScale
        Else
            scx = ent.textureScale
        End If

        returnBrush.ScaleTransform(scx, scx)
        Return returnBrush
    End Function
    Public Function getTextureFromName(ByVal name As String, ByVal drPen As Drawing.Pen) As Drawing.Bitmap
        ' The tile is 20 by 20 pixels and starts fully transparent, so only the strokes are
        ' painted when the brush repeats it. The caller owns the returned bitmap.
        Dim bmp As New Drawing.Bitmap(20, 20)
        Dim surf As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
        Select Case name
            ' A single corner-to-corner diagonal joins with its neighbouring tiles into continuous
            ' diagonal hatching.
            Case "ANSI31"
                surf.DrawLine(drPen, New Drawing.Point(20, 20), New Drawing.Point(0, 0))
            Case "AR-CONC"
                surf.DrawPolygon(drPen, {New Drawing.Point(13, 3), New Drawing.Point(16, 4), New Drawing.Point(14, 6)})
                surf.DrawLine(drPen, New Drawing.Point(3, 13), New Drawing.Point(4, 15))
            ' Any unrecognised pattern name falls back to a small X at the tile centre.
            Case Else
                surf.DrawLine(drPen, New Drawing.Point(5, 5), New Drawing.Point(15, 15))
                surf.DrawLine(drPen, New Drawing.Point(15, 5), New Drawing.Point(5, 15))
        End Select
        surf.Dispose()
        Return bmp
    End Function

    ''' <summary>
    ''' Only lines, polylines, hatches, topo points and circles count toward the extents. Arcs,
    ''' points, labels, block references, dimensions, tables and simple blocks are not measured.
    ''' </summary>
    Friend Function getBoundBox() As RectangleF
        Dim foundAny As Boolean = False
        ' The running extents start from ±10,000,000 so that the first merged box replaces them.
        Dim bigValue As Integer = 10000000
        Dim minX As Double = bigValue, minY As Double = bigValue
        Dim maxX As Double = -bigValue, maxY As Double = -bigValue
        Dim tempbound As RectangleF
        For Each ent As slineType In lines
            tempbound = ent.getBoundBox()
            recalcBound(minX, maxX, minY, maxY, tempbound)
            foundAny = True
        Next
        For Each ent As sPolylineType In polylines
            tempbound = ent.getBoundBox()
            recalcBound(minX, maxX, minY, maxY, tempbound)
            foundAny = True
        Next
        For Each ent As sHatchType In hatches
            tempbound = ent.getBoundBox()
            recalcBound(minX, maxX, minY, maxY, tempbound)
            foundAny = True
        Next
        For Each ent As sTopoPointType In topoPoints
            tempbound = ent.getBoundBox()
            recalcBound(minX, maxX, minY, maxY, tempbound)
            foundAny = True
        Next
        For Each ent As sCircleType In circles
            tempbound = ent.getBoundBox()
            recalcBound(minX, maxX, minY, maxY, tempbound)
            foundAny = True
        Next
        ' Example: boxes (0,0,10,5) and (8,-2,4,4) merge to minX 0, maxX 12, minY -2, maxY 5,
        ' giving (0,-2,12,7). With nothing counted, a fixed 1000-unit square at (-50,-50) is
        ' returned.
        If foundAny Then
            Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
        Else
            Return New RectangleF(-50, -50, 1000, 1000)
        End If
    End Function

    ''' <summary>
    ''' Widens the four running extents in place through ByRef so that they also cover tempbound.
    ''' </summary>
    Private Sub recalcBound(ByRef minX As Double, ByRef maxX As Double, ByRef minY As Double, ByRef maxY As Double, tempbound As RectangleF)
        minX = Math.Min(minX, tempbound.X)
        maxX = Math.Max(maxX, tempbound.X + tempbound.Width)
        minY = Math.Min(minY, tempbound.Y)
        maxY = Math.Max(maxY, tempbound.Y + tempbound.Height)
    End Sub

    ''' <summary>
    ''' A Nothing entity is never drawn. Otherwise the entity's layer must be on and not frozen. An
    ''' unknown layer name is created during the check.
    ''' </summary>
    Public Function shouldDraw(ent As sEntityGeneric) As Boolean
        Dim returnValue As Boolean = False
        If Not IsNothing(ent) Then
            Dim lyr As sLayerClass
            lyr = getLayer(ent.layer, True)
            If lyr.isLayerON And Not lyr.isLayerFrozen Then returnValue = True
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' Applies the same translation to every entity list.
    ''' </summary>
    Friend Sub moveAll(dx As Double, dy As Double, dz As Double)
        For Each ent As sEntityGeneric In lines
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In polylines
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In blockRefs
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In labels
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In points
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In arcs
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In circles
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In topoPoints
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In hatches
            ent.move(dx, dy, dz)
        Next
        ' Each simple block gets both its own move and its moveAll call.
        For Each ent As sSimpleBlock In simpleBlocks
            ent.move(dx, dy, dz)
            ent.moveAll(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In linearDimensions
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In angularDimensions
            ent.move(dx, dy, dz)
        Next
        For Each ent As sEntityGeneric In tables
            ent.move(dx, dy, dz)
        Next
    End Sub
    ''' <summary>
    ''' Convenience overload that unpacks the vertex's x, y and z components.
    ''' </summary>
    Friend Sub moveAll(ByRef deltaVertex As sVertexType)
        moveAll(deltaVertex.x, deltaVertex.y, deltaVertex.z)
    End Sub

    ''' <summary>
    ''' Applies the same rotation in degrees to every entity list. Simple blocks again get both
    ''' rotateDeg and rotateAll.
    ''' </summary>
    Friend Sub rotateAll(angleDeg As Double)
        For Each ent As sEntityGeneric In lines
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In polylines
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In blockRefs
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In labels
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In points
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In arcs
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In circles
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In topoPoints
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In hatches
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sSimpleBlock In simpleBlocks
            ent.rotateDeg(angleDeg)
            ent.rotateAll(angleDeg)
        Next
        For Each ent As sEntityGeneric In linearDimensions
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In angularDimensions
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sEntityGeneric In tables
            ent.rotateDeg(angleDeg)
        Next
    End Sub


    ''' <summary>
    ''' The call order is the paint order. Hatches go first so fills sit under outlines, and labels
    ''' go last so text stays on top. Block references are not painted by this routine.
    ''' </summary>
    Public Sub drawGDI(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)

        drawHatches(surf, state)

        drawPolylines(surf, state)
        ' Topo points are drawn with numbers, with heights as the display state decides, and never
        ' with codes.
        If state.flagDrawTopoPoints Then drawTopoPoints(surf, state.textscale, True, state.flagDrawTopoPointsHT, False)

        drawLines(surf, state)
        drawArcs(surf, state)
        drawPoints(surf, state)

        drawCircles(surf, state)
        drawLinearDimensions(surf, state)
        drawAngularDimensions(surf, state)
        drawTables(surf, state)
        drawSimpleBlocks(surf, state)
        ' Text is skipped while panning.
        If Not state.flag_onPan Then drawText(surf)

    End Sub


    Public Sub drawPoints(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sPointType In points
            If shouldDraw(ent) Then ent.draw(surf, Me, state.textscale)
        Next
    End Sub

    ''' <summary>
    ''' Nothing is drawn when f_drawPtNum is False. Font size is 9 / textscale with a floor of
    ''' 0.005. Example: textscale 6 gives 1.5, which is below 3, so labels are drawn. Textscale 2
    ''' gives 4.5, so only short ticks are drawn.
    ''' </summary>
    Public Sub drawTopoPoints(ByRef surf As Drawing.Graphics, Optional ByVal textscale As Double = 1, Optional ByVal f_drawPtNum As Boolean = True, Optional ByVal f_drawPtHt As Boolean = True, Optional ByVal f_drawPtCode As Boolean = True)
        If f_drawPtNum Then
            Dim fontSz As Single = Math.Max(0.005, 9 / textscale)
            If fontSz < 3 Then
                Dim useP As New Drawing.Pen(Color.Yellow, 0)
                Dim r As Double = 0.1
                ' This routine uses a fixed Arial font rather than getFont.
                Dim f As New Font("Arial", fontSz, FontStyle.Regular)
                For Each ent As sTopoPointType In topoPoints
                    ' Y is negated because screen Y grows downward. Points outside the surface's
                    ' visible clip are skipped.
                    If surf.IsVisible(CSng(ent.position.x), CSng(-ent.position.y)) Then
                        ' Station points always show their name and height in red. The height and
                        ' code flags apply only to other points.
                        If ent.is_Station Then
                            ' The 12 / textscale offset stacks the name above the height and the
                            ' code below it, so the gap between lines stays constant on screen.
                            surf.DrawString(ent.name, f, Brushes.Red, ent.position.x, -ent.position.y - 12 / textscale)
                            surf.DrawString(ent.position.z.ToString, f, Brushes.Red, ent.position.x, -ent.position.y)
                        Else
                            surf.DrawString(ent.name, f, Brushes.GreenYellow, ent.position.x, -ent.position.y - 12 / textscale)
                            If f_drawPtHt Then surf.DrawString(ent.position.z.ToString, f, Brushes.Orange, ent.position.x, -ent.position.y)
                            If f_drawPtCode Then surf.DrawString(ent.pcode, f, Brushes.Blue, ent.position.x, -ent.position.y + 12 / textscale)
                        End If
                        ' The cross marker spans ±0.1 drawing units around the point and uses the
                        ' zero-width pen.
                        surf.DrawLine(useP, ent.position.convert2offsetScreenPointF(r, r), ent.position.convert2offsetScreenPointF(-r, -r))
                        surf.DrawLine(useP, ent.position.convert2offsetScreenPointF(r, -r), ent.position.convert2offsetScreenPointF(-r, r))
                    End If
                Next
                useP.Dispose() : f.Dispose()
            Else
                ' This branch draws a 5-unit horizontal tick from each point's screen position,
                ' with no visibility test and no labels.
                For i = 0 To topoPoints.Count - 1
                    Dim p1 As PointF = topoPoints(i).position.convert2screenPointF()
                    Dim p2 As PointF = p1
                    p2.X += 5
                    If topoPoints(i).is_Station Then
                        surf.DrawLine(Pens.Red, p1, p2)
                    Else
                        surf.DrawLine(Pens.GreenYellow, p1, p2)
                    End If
                Next
            End If
        End If
    End Sub
    Public Sub drawLines(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As slineType In lines
            If shouldDraw(ent) Then ent.draw(surf, Me, state.textscale)
        Next
    End Sub
    Public Sub drawLinearDimensions(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sLinearDimension In linearDimensions
            If shouldDraw(ent) Then ent.draw(surf, Me, state.textscale)
        Next
    End Sub
    Public Sub drawAngularDimensions(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sAngularDimension In angularDimensions
            If shouldDraw(ent) Then ent.draw(surf, Me, state.textscale)
        Next
    End Sub
    Public Sub drawTables(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sTable In tables
            If shouldDraw(ent) Then ent.draw(surf, Me, state.textscale)
        Next
    End Sub
    Public Sub drawSimpleBlocks(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sSimpleBlock In simpleBlocks
            If shouldDraw(ent) Then ent.draw(surf, Me, state.textscale)
        Next
    End Sub
    Public Sub drawPolylines(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sPolylineType In polylines
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
                ' Bounding boxes are drawn only for visible polylines, and only when
                ' f_drawBoundBoxes is set.
                If f_drawBoundBoxes Then ent.drawBoundBox(surf, Me, state.textscale)
            End If
        Next
    End Sub
    Public Sub drawHatches(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sHatchType In hatches
            If shouldDraw(ent) Then ent.draw(surf, Me, state.textscale)
        Next
    End Sub
    Public Sub drawArcs(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent In arcs
            If shouldDraw(ent) Then ent.draw(surf, Me, state.textscale)
        Next
    End Sub
    Public Sub drawCircles(ByRef surf As Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent In circles
            If shouldDraw(ent) Then ent.draw(surf, Me, state.textscale)
        Next
    End Sub
    Public Sub drawText(ByRef surf As Drawing.Graphics)
        ' The ClearType hint stays set on the surface after this method returns.
        surf.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        For Each ent In labels
            ' Labels get a scale of 1 instead of the display text scale.
            If shouldDraw(ent) Then ent.draw(surf, Me, 1)
        Next
    End Sub

    '==============================================================================================
    Public Function addArc(ByRef ent As sArcType) As sArcType
        ' The layer is registered before the entity is stored, so later lookups by the entity's
        ' layer name succeed. The same entity is returned so calls can be chained.
        addLayer(ent.layer)
        arcs.Add(ent)
        Return ent
    End Function
    Public Function addBlockRef(ByRef ent As sBlockReference) As sBlockReference
        addLayer(ent.layer)
        blockRefs.Add(ent)
        Return ent
    End Function
    Public Function addCircle(ByRef ent As sCircleType) As sCircleType
        addLayer(ent.layer)
        circles.Add(ent)
        Return ent
    End Function
    Public Function addLine(ByRef ent As slineType) As slineType
        addLayer(ent.layer)
        lines.Add(ent)
        Return ent
    End Function
    Public Function addPolyline(ByRef ent As sPolylineType) As sPolylineType
        addLayer(ent.layer)
        polylines.Add(ent)
        Return ent
    End Function
    Public Function addLinearDimension(ByRef ent As sLinearDimension) As sLinearDimension
        addLayer(ent.layer)
        linearDimensions.Add(ent)
        Return ent
    End Function
    Public Function addAngularDimension(ByRef ent As sAngularDimension) As sAngularDimension
        addLayer(ent.layer)
        angularDimensions.Add(ent)
        Return ent
    End Function
    Public Function addTable(ByRef ent As sTable) As sTable
        addLayer(ent.layer)
        tables.Add(ent)
        Return ent
    End Function
    Public Function addSimpleBlock(ByRef ent As sSimpleBlock) As sSimpleBlock
        addLayer(ent.layer)
        simpleBlocks.Add(ent)
        Return ent
    End Function
    ''' <summary>
    ''' A Nothing list passes straight back. Nothing entries are skipped. The same list object is
    ''' returned.
    ''' </summary>
    Public Function importSimpleblocksFromList(ByRef sbList As List(Of sSimpleBlock)) As List(Of sSimpleBlock)
        If sbList IsNot Nothing Then
            For Each bl In sbList
                If Not bl Is Nothing Then addSimpleBlock(bl)
            Next
        End If
        Return sbList
    End Function
    Public Function addHatch(ByRef ent As sHatchType) As sHatchType
        addLayer(ent.layer)
        hatches.Add(ent)
        Return ent
    End Function
    Public Function addLabel(ByRef ent As sTextType) As sTextType
        addLayer(ent.layer)
        labels.Add(ent)
        Return ent
    End Function
    Public Function addTopoPoint(ByRef ent As sTopoPointType) As sTopoPointType
        addLayer(ent.layer)
        topoPoints.Add(ent)
        Return ent
    End Function
    Public Function addPoint(ByRef ent As sPointType) As sPointType
        addLayer(ent.layer)
        points.Add(ent)
        Return ent
    End Function

    ''' <summary>
    ''' Vertices run from (x, y) through the other three corners. Example: 0, 0, 2, 1 gives (0,0),
    ''' (2,0), (2,1), (0,1), and the shape is closed back to the start.
    ''' </summary>
    Public Function addRectangle(x As Double, y As Double, width As Double, height As Double, Optional layerName As String = "0") As sPolylineType
        Dim r1 As New sPolylineType(layerName)
        r1.addVertex(New sVertexType(x, y))
        r1.addVertex(New sVertexType(x + width, y))
        r1.addVertex(New sVertexType(x + width, y + height))
        r1.addVertex(New sVertexType(x, y + height))
        r1.closed = True
        Me.addLayer(r1.layer)
        Me.polylines.Add(r1)
        Return r1
    End Function
    ''' <summary>
    ''' Builds the same four corners as a hatch, stores it among the hatches and returns it typed as
    ''' a polyline.
    ''' </summary>
    Public Function addFilledRectangle(x As Double, y As Double, width As Double, height As Double, Optional layerName As String = "0") As sPolylineType
        Dim r1 As New sHatchType(layerName)
        r1.addVertex(New sVertexType(x, y))
        r1.addVertex(New sVertexType(x + width, y))
        r1.addVertex(New sVertexType(x + width, y + height))
        r1.addVertex(New sVertexType(x, y + height))
        r1.closed = True
        Me.addLayer(r1.layer)
        Me.hatches.Add(r1)
        Return r1
    End Function

    ''' <summary>
    ''' If a layer with that name already exists, it is kept unchanged and returned, and the
    ''' argument is ignored.
    ''' </summary>
    Public Function addLayer(ByRef lay As sLayerClass) As sLayerClass
        If Not layers.Contains(lay.name) Then
            layers.Add(lay, lay.name)
        End If
        Return layers(lay.name)
    End Function
    ''' <summary>
    ''' A missing name is created with colour 7 and the Continuous linetype.
    ''' </summary>
    Public Function addLayer(name As String) As sLayerClass
        If Not layers.Contains(name) Then
            layers.Add(New sLayerClass(name, 7, "Continuous"), name)
        End If
        Return layers(name)
    End Function
    ''' <summary>
    ''' Copies the Collection's layer references into a list in Collection order, without cloning
    ''' them.
    ''' </summary>
    Friend Function getLayersList(ByRef layerCollection As Collection) As List(Of sLayerClass)
        Dim returnList As New List(Of sLayerClass)
        Dim lay As sLayerClass
        For Each cLayer In layerCollection
            lay = cLayer
            returnList.Add(lay)
        Next
        Return returnList
    End Function

    ''' <summary>
    ''' With add_if_missing False, Nothing is returned for an unknown name. With True, a default
    ''' layer is created and returned.
    ''' </summary>
    Friend Function getLayer(name As String, add_if_missing As Boolean) As sLayerClass
        If layers.Contains(name) Then
            Return layers(name)
        Else
            If add_if_missing Then
                Return addLayer(name)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Each layer is cloned under the same key, so the copy is decoupled from this instance's
    ''' layers at least as far as clone goes.
    ''' </summary>
    Friend Function cloneLayerCollection() As Collection
        Dim returnLayers As New Collection
        Dim lay As sLayerClass
        For Each cLayer In layers
            lay = cLayer
            returnLayers.Add(lay.clone, lay.name)
        Next
        Return returnLayers
    End Function

    ''' <summary>
    ''' Duplicate names in the list make Collection.Add throw, and nothing here catches it.
    ''' </summary>
    Friend Function importLayersList(ByRef importLayers As List(Of sLayerClass), replaceAll As Boolean, updateExisting As Boolean) As Collection
        Dim sourceLayers As New Collection
        For Each lay In importLayers
            sourceLayers.Add(lay.clone, lay.name)
        Next
        Return importLayerCollection(sourceLayers, replaceAll, updateExisting)
    End Function

    ''' <summary>
    ''' replaceAll empties the collection first, so every imported layer is added, including layer
    ''' "0" only if the import holds it. updateExisting swaps same-name layers for clones of the
    ''' imported ones, which moves them to the end of the order. The live collection is returned,
    ''' not a copy.
    ''' </summary>
    Friend Function importLayerCollection(ByRef importLayers As Collection, replaceAll As Boolean, updateExisting As Boolean) As Collection
        Dim existingLayer As sLayerClass, importLayer As sLayerClass
        If replaceAll Then layers.Clear()
        For Each cLayer In importLayers
            importLayer = cLayer
            existingLayer = getLayer(importLayer.name, False)
            If Not existingLayer Is Nothing Then
                If updateExisting Then
                    layers.Remove(importLayer.name)
                    addLayer(importLayer.clone)
                End If
            Else
                addLayer(importLayer.clone)
            End If
        Next
        Return layers
    End Function

    ''' <summary>
    ''' Reads one layer per line: tag, name, colour, linetype, ON/OFF, line weight. Fields are
    ''' comma-separated, with tab separation used when no comma is found. Example: "A1, Walls, 3,
    ''' Continuous, OFF, 50" makes layer Walls with colour 3, switched off, weight 50.
    ''' </summary>
    Friend Function importLayersFromFileToCollection(filename As String) As Collection
        Try
            Dim returnLayers As New Collection
            Dim line As String, lineSplit() As String, f2read As New IO.StreamReader(filename)
            Dim nLayer As sLayerClass, lw, i As Integer

            Using f2read
                While Not f2read.EndOfStream
                    line = f2read.ReadLine
                    ' Lines beginning with # are skipped.
                    If Left(line, 1) = "#" Then Continue While
                    lineSplit = line.Split(",")
                    If lineSplit.Length = 1 Then lineSplit = line.Split(vbTab)
                    For i = 0 To lineSplit.Length - 1
                        lineSplit(i) = lineSplit(i).Trim
                    Next

                    ' A line with fewer than six fields, including a blank line, raises an
                    ' exception, and the whole read then returns Nothing.
                    nLayer = New sLayerClass(lineSplit(1), Val(lineSplit(2)), lineSplit(3))
                    nLayer.tag = lineSplit(0)
                    ' Any state other than ON, compared without regard to case, turns the layer
                    ' off.
                    If Not lineSplit(4).ToUpper = "ON" Then nLayer.isLayerON = False
                    lw = Val(lineSplit(5))
                    ' A weight of zero or less, or one that does not parse, keeps the layer's
                    ' default weight.
                    If lw > 0 Then
                        nLayer.lineWeight = lw
                    End If
                    ' On duplicate names the first line wins.
                    If Not returnLayers.Contains(nLayer.name) Then returnLayers.Add(nLayer, nLayer.name)
                End While
            End Using
            Return returnLayers
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Without a break point the leader is one line from start to end. With a break point it is a
    ''' three-vertex polyline. In both cases the arrowhead is built from the final segment, which
    ''' runs from the break point, or from the start point when there is none, to the end point.
    ''' </summary>
    Friend Function renderLeaderLine(ByRef startPnt As sVertexType, ByRef endPnt As sVertexType, ByRef breakPnt As sVertexType, scale As Double, style As Integer, layerName As String) As sSimpleBlock
        Dim newBlock As New sSimpleBlock(layerName), leadline As slineType
        If breakPnt Is Nothing Then
            leadline = New slineType(startPnt, endPnt, layerName)
            newBlock.addEntity(leadline)
        Else
            Dim leadPlline As New sPolylineType(layerName)
            leadPlline.addVertex(startPnt)
            leadPlline.addVertex(breakPnt)
            leadPlline.addVertex(endPnt)
            newBlock.addEntity(leadPlline)
            ' This line only supplies the geometry for the arrowhead and is not added to the
            ' block.
            leadline = New slineType(breakPnt, endPnt, layerName)
        End If
        newBlock.addEntity(leadline.getArrowHead(scale, 30, True))
        Return newBlock
    End Function

    ''' <summary>
    ''' Only topo points are searched. Each hit shrinks min_distance, so the result is the nearest
    ''' point strictly inside the starting radius, and ties keep the first point found. Example:
    ''' with radius 1, points at 0.8 and then 0.5 return the 0.5 point. The returned z is 0, and
    ''' Nothing means no point was in range.
    ''' </summary>
    Public Function snap_to_point(sX As Double, sY As Double, min_distance As Double, snapMode As Integer) As sVertexType
        Dim rVertex As sVertexType, thisVertex As New sVertexType(sX, sY, 0)
        rVertex = New sVertexType(sX, sY, 0)
        Dim foundVertexOnEntity As Boolean = False
        Dim tmpdist As Double

        For Each tPoint As sTopoPointType In topoPoints
            tmpdist = thisVertex.distanceToVertex(tPoint.position)
            If tmpdist < min_distance Then
                rVertex.x = tPoint.position.x
                rVertex.y = tPoint.position.y
                min_distance = tmpdist
                foundVertexOnEntity = True
            End If
        Next
        If foundVertexOnEntity Then
            Return rVertex
        Else
            Return Nothing
        End If
    End Function

End Class
