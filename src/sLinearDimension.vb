''' <summary>
'''  Linear Dimension Entity for CalnotoCAD
''' </summary>
''' <remarks>
''' This class encapsulates a linear dimension Entity, which is genarated orthogonal or given angle relative to two vertices
''' </remarks>
Public Class sLinearDimension
    Inherits sEntityGeneric
    ''' <summary>
    ''' End-type codes for arrowStyle; render adds heads only for LD_endType_ARROW.
    ''' </summary>
    Friend Const LD_endType_NONE As Integer = 0
    Friend Const LD_endType_ARROW As Integer = 1
    Friend Const LD_endType_TICK As Integer = 2
    Friend Const LD_endType_CIRCLE As Integer = 3
    ''' <summary>
    ''' Orientation codes. Aligned measures straight between the points. Vertical measures the y
    ''' extent on a line at the midpoint x. Horizontal measures the x extent on a line at the
    ''' midpoint y.
    ''' </summary>
    Friend Const LD_orientation_ALLIGNED = 0
    Friend Const LD_orientation_VERTICAL = 1
    Friend Const LD_orientation_HORIZONTAL = 2

    ''' <summary>
    ''' vertex(0) and vertex(1) hold the two defining points, ordered by y in the constructor.
    ''' </summary>
    Friend vertex(1) As sVertexType
    Friend dimOffset As Double = 1
    Friend textHeight As Double = 0.5
    Friend textOverride As String
    Friend textRotation As Double = 0
    Friend textAlligned As Boolean = True
    Friend textDecimals As Integer = 2
    Friend unit As Integer = 0
    Friend orientation As Integer = LD_orientation_ALLIGNED

    Friend arrowStyle As Integer = LD_endType_ARROW
    Friend arrowSize As Double = 0.5
    Friend useJagLine As Boolean = False
    Friend useExtLines As Boolean = True

    ''' <summary>
    ''' entities holds every rendered piece; draw reuses them until cacheDirty is set.
    ''' </summary>
    Friend entities As New List(Of sEntityGeneric)
    ''' <summary>
    ''' jagLine receives the four zigzag points whenever render draws a jag. It is kept apart from
    ''' entities.
    ''' </summary>
    Friend jagLine As sPolylineType


    Sub New(ByVal ver1 As sVertexType, ByVal ver2 As sVertexType,
            ByVal orient As Integer, ByVal offset As Double, ByVal txtHeight As Double,
            Optional lay As String = "0",
            Optional col As String = "ByLayer")
        MyBase.New("0", "ByLayer")
        ' The point with the smaller y goes to vertex(0). When the y values are equal, ver2 comes
        ' first.
        If (ver1.y < ver2.y) Then
            vertex(0) = ver1.clone
            vertex(1) = ver2.clone
        Else
            vertex(0) = ver2.clone
            vertex(1) = ver1.clone
        End If
        layer = lay
        color = col
        ' An orient outside 0 to 2 falls back to aligned.
        If (orient > 2 Or orient < 0) Then orient = LD_orientation_ALLIGNED
        orientation = orient
        dimOffset = offset
        textHeight = txtHeight
        ' Arrow size follows the text height, e.g. 0.5 gives 0.35.
        arrowSize = txtHeight * 0.7

    End Sub

    ''' <summary>
    ''' The box covers only the offset dimension line, not extension lines or text. It is built
    ''' while boundBox is Nothing, and moving, rotating or a new offset clears it.
    ''' </summary>
    Public Overrides Function getBoundBox() As RectangleF


        Dim ax As Double = vertex(0).x
        Dim ay As Double = vertex(0).y
        Dim bx As Double = vertex(1).x
        Dim by As Double = vertex(1).y
        ' v0 and v1 are chosen exactly as in render. For example, points (0,0) and (4,6) in
        ' vertical orientation give (2,0) to (2,6).
        Dim v0, v1 As New sVertexType, dimint As sVertexType = getMidPoint()
        Select Case orientation
            Case LD_orientation_ALLIGNED
                v0.x = ax : v0.y = ay : v1.x = bx : v1.y = by
            Case LD_orientation_VERTICAL
                Dim xx As Double = dimint.x
                v0.x = xx : v0.y = ay : v1.x = xx : v1.y = by

            Case LD_orientation_HORIZONTAL
                Dim yy As Double = dimint.y
                v0.x = ax : v0.y = yy : v1.x = bx : v1.y = yy

        End Select
        ' ln2, the line ln1 moved by dimOffset through calcOffset, supplies the box corners.
        Dim ln0 As New slineType(ax, ay, bx, by, layer),
            ln1 As New slineType(v0, v1, layer),
            ln2 As slineType = ln1.calcOffset(dimOffset)

        ' The box is built only while boundBox is Nothing. Later calls return the stored box until
        ' move, rotateDeg or setOffsetFromThroughPoint clears it.
        If (boundBox = Nothing) Then
            boundBox = New RectangleF With {
                .X = Math.Min(ln2.vertex(0).x, ln2.vertex(1).x),
                .Y = Math.Min(ln2.vertex(0).y, ln2.vertex(1).y),
                .Width = Math.Abs(ln2.vertex(0).x - ln2.vertex(1).x),
                .Height = Math.Abs(ln2.vertex(0).y - ln2.vertex(1).y)}

        End If
        Return boundBox
    End Function


    ''' <summary>
    ''' This is the straight distance between the defining points, which can differ from the
    ''' projected value printed by render.
    ''' </summary>
    Public Function length() As Double
        Return vertex(0).distanceToVertex(vertex(1))
    End Function

    ''' <summary>
    ''' Midpoint with z fixed at 0, e.g. (0,0) and (4,6) give (2,3,0).
    ''' </summary>
    Public Function getMidPoint() As sVertexType
        Return New sVertexType(vertex(0).x + (vertex(1).x - vertex(0).x) / 2,
                               vertex(0).y + (vertex(1).y - vertex(0).y) / 2, 0)
    End Function

    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        For Each ver In vertex
            ver.move(dx, dy, dz)
        Next
        cacheDirty = True
        boundBox = Nothing
    End Sub

    Friend Overrides Sub rotateDeg(angleDeg As Double)
        For Each ver In vertex
            ver.rotateDeg(angleDeg)
        Next
        cacheDirty = True
        boundBox = Nothing
    End Sub

    ''' <summary>
    '''  Sets the Offset value to this dimension, given a vertex the dimension line should pass through. NOT TESTED
    ''' </summary>
    ''' <param name="throughVertex"></param>
    ''' <remarks>
    ''' ignored by ALLIGNED type dimensions
    ''' </remarks>
    Public Function setOffsetFromThroughPoint(ByRef throughVertex As sVertexType, extraOffset As Double) As Double
        ' For aligned orientation ret keeps the present dimOffset. Vertical example: mid x 5,
        ' through x 2, extra 0.5 gives 2.5.
        Dim ret As Double = dimOffset
        Dim middlepoint As sVertexType = getMidPoint()
        Select Case orientation
            Case LD_orientation_ALLIGNED 'do nothing
            Case LD_orientation_VERTICAL
                ret = middlepoint.x - throughVertex.x - extraOffset
            Case LD_orientation_HORIZONTAL
                ' Horizontal example: mid y 3, through y 7 and extra 0.5 give 4.5.
                ret = throughVertex.y - middlepoint.y + extraOffset
        End Select
        ' The aligned case stores the unchanged value back, yet still marks the cache and box
        ' stale.
        dimOffset = ret
        cacheDirty = True
        boundBox = Nothing
        Return ret
    End Function


    ''' <summary>
    ''' The pieces are rebuilt only when cacheDirty is set. If drawing throws, the exception is
    ''' swallowed and render runs with the same caller.
    ''' </summary>
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        Try
            If cacheDirty Then render(caller)
            For Each n In entities
                n.draw(surf, caller, scale)
            Next
        Catch ex As Exception
            render(caller)
        End Try
    End Function

    '''<summary>Renderes locally the contents of the dimension</summary>
    Friend Sub render(ByRef caller As classEntitiesCollection)
        ' Render order: the projected line ln1 and its offset ln2, the label string, the dimension
        ' line split around a text gap (or jagged), extension lines or end ticks, arrowheads, then
        ' the text itself.
        Dim ax As Double = vertex(0).x
        Dim ay As Double = vertex(0).y
        Dim bx As Double = vertex(1).x
        Dim by As Double = vertex(1).y
        Dim v0, v1 As New sVertexType
        entities.Clear()
        Dim dimint As sVertexType = getMidPoint()
        Select Case orientation
            Case LD_orientation_ALLIGNED
                v0.x = ax : v0.y = ay : v1.x = bx : v1.y = by
            Case LD_orientation_VERTICAL
                Dim xx As Double = dimint.x
                v0.x = xx : v0.y = ay : v1.x = xx : v1.y = by

            Case LD_orientation_HORIZONTAL
                Dim yy As Double = dimint.y
                v0.x = ax : v0.y = yy : v1.x = bx : v1.y = yy

        End Select
        Dim ln0 As New slineType(ax, ay, bx, by, layer),
            ln1 As New slineType(v0, v1, layer),
            ln2 As slineType = ln1.calcOffset(dimOffset)


        ' addnx is the direction in degrees from the start to the end of ln1. The arrowheads,
        ' ticks and split segments all turn relative to it.
        Dim pf As sPolar = ln1.vertex(0).ThemBproper(ln1.vertex(1))
        Dim addnx As Double = pf.getAngleDeg()
        Dim pt1 As String
        If (textOverride IsNot Nothing) Then
            pt1 = textOverride
        Else
            ' The printed value is the projected length. For example, (0,0) and (4,6) in vertical
            ' orientation give 6, shown as "6.00".
            Dim overall As Double = ln1.length
            ' textDecimals sets the decimals shown, e.g. 3.46 with 0 decimals shows "3".
            pt1 = Math.Round(overall, textDecimals).ToString("F" & textDecimals)
        End If
        Dim linu1 As slineType
        ' larguraMax estimates the label width as characters × textHeight × 0.7, e.g. "6.00" at
        ' 0.5 gives 1.4. margem is half the line length left over, e.g. (6 − 1.4) / 2 = 2.3.
        Dim larguraMax As Double = textHeight * (pt1).Length * 0.7
        Dim margem As Double = (ln2.length - larguraMax) / 2
        ' When the label is wider than ln2, no dimension line is added here.
        If (margem >= 0) Then
            ' ln2Part0 runs margem forward from the start of ln2, and linu1 runs margem back from
            ' its end, leaving the text gap between them.
            Dim ln2Part0 As New slineType(ln2.vertex(0), ln2.vertex(0).themA_deg(addnx, margem), layer)
            linu1 = New slineType(ln2.vertex(1), ln2.vertex(1).themA_deg(addnx + 180, margem), layer)
            ' linu1 is added only for inline text; otherwise its first point, the end of ln2,
            ' serves as the far end of one continuous line.
            If (caller.settingDimensionTextInline) Then entities.Add(linu1)
            If (useJagLine) Then
                ' The zigzag is centred on the midpoint of the first segment. It is built from
                ' points jagSize (0.8 × textHeight) either side, plus two inner points 0.66 ×
                ' jagSize away.
                Dim M As sVertexType = ln2Part0.getMidPoint()
                Dim p As Double = addnx + 90
                Dim jagSize As Double = textHeight * 0.8

                Dim jagA As sVertexType = M.themA_deg(p + 90, jagSize)
                Dim jagC As sVertexType = jagA.themA_deg(p - 30, jagSize * 0.66)
                Dim jagD As sVertexType = M.themA_deg(p - 90, jagSize)
                Dim jagB As sVertexType = jagD.themA_deg(p + 150, jagSize * 0.66)
                ' The jagged line runs from the start through the zigzag, then to the end of the
                ' first segment when the text is inline, or to the end of ln2 otherwise.
                Dim linetoAdd As New sPolylineType("DIMENSIONS")
                linetoAdd.addVertex(ln2Part0.vertex(0))
                linetoAdd.addVertex(jagA)
                linetoAdd.addVertex(jagC)
                linetoAdd.addVertex(jagB)
                linetoAdd.addVertex(jagD)
                If (caller.settingDimensionTextInline) Then
                    linetoAdd.addVertex(ln2Part0.vertex(1))
                Else
                    linetoAdd.addVertex(linu1.vertex(0))
                End If
                Dim poli As New sPolylineType(layer)
                poli.addVertex(jagA) : poli.addVertex(jagC)
                poli.addVertex(jagB)
                poli.addVertex(jagD)
                jagLine = poli
                entities.Add(linetoAdd)
            Else
                If (caller.settingDimensionTextInline) Then
                    entities.Add(ln2Part0)
                Else
                    entities.Add(New slineType(ln2Part0.vertex(0), linu1.vertex(0), ln2Part0.layer))
                End If
            End If
        End If


        'hiraArrows
        If useExtLines Then
            ' Dashed extension lines join each measured point to the matching end of the offset
            ' dimension line.
            Dim ext0 As New slineType(ln0.vertex(0), ln2.vertex(0), "0", "ByLayer")
            ext0.lineType = "DASH"
            ext0.layer = layer
            Dim ext1 As New slineType(ln0.vertex(1), ln2.vertex(1), "0", "ByLayer")
            ext1.lineType = "DASH"
            ext1.layer = layer
            entities.Add(ext0) : entities.Add(ext1)
        Else
            ' Without extension lines, each end of ln2 gets a tick across addnx, 3 × arrowSize
            ' long.
            Dim ver0 As sVertexType = ln2.vertex(0), ver1 As sVertexType = ln2.vertex(1)
            Dim ang00 As Double = addnx - 90, ang01 As Double = addnx + 90
            Dim ar0 As New slineType(ver0.themA_deg(ang00, arrowSize * 1.5), ver0.themA_deg(ang01, arrowSize * 1.5), layer),
                ar1 As New slineType(ver1.themA_deg(ang00, arrowSize * 1.5), ver1.themA_deg(ang01, arrowSize * 1.5), layer)
            entities.Add(ar0) : entities.Add(ar1)
        End If 'hiraArrows

        Dim arrowsize0 As Double = arrowSize
        'arrowHeads

        Select Case arrowStyle
            ' Each head is two strokes of arrowSize at ±30° from addnx at the start, and from the
            ' reversed direction at the end.
            Case LD_endType_ARROW
                Dim verA As sVertexType = ln2.vertex(0), verB As sVertexType = ln2.vertex(1)
                Dim arA0 As New slineType(verA, verA.themA_deg(addnx + 30, arrowsize0), layer), arA1 As New slineType(verA, verA.themA_deg(addnx - 30, arrowsize0), layer)
                entities.Add(arA0) : entities.Add(arA1)
                Dim arb0 As New slineType(verB, verB.themA_deg(addnx + 180 + 30, arrowsize0), layer), arb1 As New slineType(verB, verB.themA_deg(addnx + 180 - 30, arrowsize0), layer)
                entities.Add(arb0) : entities.Add(arb1)


        End Select
        '/arrowHeads


        'values
        Dim texto As New sVertexType
        ' The text base line depends on placement. When the label sits outside or is not inline,
        ' it is offset −textHeight/4 or 1.2 × textHeight, chosen by addnx − 90 < 180. Inline text
        ' sits textHeight/2 from the line.
        If (margem < 0 Or Not caller.settingDimensionTextInline) Then
            If (addnx - 90) < 180 Then
                linu1 = ln2.calcOffset(-textHeight / 4)
            Else
                linu1 = ln2.calcOffset(1.2 * textHeight)
            End If
        Else
            linu1 = ln2.calcOffset(textHeight / 2)
        End If
        texto = linu1.getMidPoint
        Dim hrota As Double
        Dim anglerelativestart As Double
        ' Aligned text uses 90 minus the line direction, e.g. direction 0 gives 90. Otherwise
        ' textRotation is used as given.
        If (textAlligned) Then anglerelativestart = 90 - pf.getAngleDeg() Else anglerelativestart = textRotation
        Dim inverterway0 As Double = 0
        ' Values beyond ±180 are brought back by 180 and the text is moved down one textHeight,
        ' e.g. 200 becomes 20.
        If anglerelativestart > 180 Then anglerelativestart -= 180 : inverterway0 = textHeight
        If anglerelativestart < -180 Then anglerelativestart += 180 : inverterway0 = textHeight

        hrota = anglerelativestart
        ' ALIGN_BOTTOM_CENTER is the default alignment. 1 is used below for horizontal text set
        ' beside the line.
        Dim propertyAlignment As Integer = sTextType.ALIGN_BOTTOM_CENTER, inversionhoffset As Double = 0
        ' Only vertical dimensions get extra handling. A label wider than the measured length adds
        ' the full dimension line and, with auto-rotate on, lays the text flat beside it. Without
        ' auto-rotate, the always-horizontal setting chooses 0, else 90.
        Select Case orientation
            Case LD_orientation_VERTICAL
                If (larguraMax > ln1.length()) Then
                    If (caller.settingVertTextAutoRotate) Then
                        hrota = 0
                        propertyAlignment = 1
                        inversionhoffset = textHeight / 2
                        inverterway0 = textHeight / 2
                    End If
                    entities.Add(New slineType(ln2.vertex(0), ln2.vertex(1), layer))
                End If

                If Not (caller.settingVertTextAutoRotate) Then

                    If (caller.settingVertTextAlwaysHorizontal) Then
                        hrota = 0
                        If Not (caller.settingDimensionTextInline) Then
                            propertyAlignment = 1
                            inversionhoffset = textHeight / 2
                        End If

                    Else
                        hrota = 90
                    End If
                End If
        End Select
        ' The text gets this dimension's layer, but no color is passed to it.
        Dim text As New sTextType(pt1, texto.x + inversionhoffset, texto.y - inverterway0, textHeight, hrota, Me.layer)
        text.alignment = propertyAlignment
        entities.Add(text)
        cacheDirty = False
    End Sub

End Class
