''' <summary>
'''  Angular Dimension Entity for CalnotoCAD
''' </summary>
''' <remarks>
''' This class encapsulates an angular dimension Entity, which is generated from an angle vertex and two ray points
''' </remarks>
Public Class sAngularDimension
    Inherits sEntityGeneric
    ''' <summary>
    ''' End-type codes stored in arrowStyle, from 0 to 3.
    ''' </summary>
    Friend Const LD_endType_NONE As Integer = 0
    Friend Const LD_endType_ARROW As Integer = 1
    Friend Const LD_endType_TICK As Integer = 2
    Friend Const LD_endType_CIRCLE As Integer = 3
    ''' <summary>
    ''' Orientation codes; the constructor turns any value other than 0 or 1 into clockwise.
    ''' </summary>
    Friend Const AD_orientation_CLOCKWISE = 0
    Friend Const AD_orientation_COUNTERCLOCKWISE = 1

    Friend angleVertex As sVertexType
    Friend ray1Vertex As sVertexType
    Friend ray2Vertex As sVertexType

    ''' <summary>
    ''' dimOffset is the radius of the dimension arc around angleVertex, and the base distance from
    ''' the vertex for the label and the end marks.
    ''' </summary>
    Friend dimOffset As Double = 1
    Friend textHeight As Double = 0.5
    Friend textOverride As String
    Friend textRotation As Double = 0
    Friend textAlligned As Boolean = True
    Friend textDecimals As Integer = 2
    Friend unit As Integer = 0
    Friend orientation As Integer = AD_orientation_CLOCKWISE

    Friend arrowStyle As Integer = LD_endType_ARROW
    Friend arrowSize As Double = 0.5
    Friend useExtLines As Boolean = True

    ''' <summary>
    ''' lines, arcs and textEnt hold the pieces built by render; draw reuses them until move or
    ''' rotateDeg sets cacheDirty again.
    ''' </summary>
    Friend lines As New List(Of slineType)
    Friend arcs As New List(Of sArcType)
    Friend textEnt As sTextType


    ''' <summary>
    ''' Creates drawable Angular Dimension Object
    ''' </summary>
    ''' <param name="angleVert">angle Vertex</param>
    ''' <param name="startRayPt">point for definition of start ray of angle</param>
    ''' <param name="endRayPt">point for definition of end ray of angle</param>
    ''' <param name="orient">orientation, clockwise or counter clockwise</param>
    ''' <param name="offset">offset from startangle</param>
    ''' <param name="lay">layer name</param>
    ''' <param name="col">color</param>
    Sub New(ByVal angleVert As sVertexType, ByVal startRayPt As sVertexType, ByVal endRayPt As sVertexType,
            ByVal orient As Integer, ByVal offset As Double,
            Optional lay As String = "0",
            Optional col As String = "ByLayer")
        ' The base constructor receives fixed defaults; layer and color are then overwritten from
        ' lay and col.
        MyBase.New("0", "ByLayer")
        angleVertex = angleVert
        ray1Vertex = startRayPt
        ray2Vertex = endRayPt

        layer = lay
        color = col
        ' An out-of-range orient, e.g. 5 or -1, falls back to clockwise instead of being stored.
        If (orient > 1 Or orient < 0) Then orient = AD_orientation_CLOCKWISE
        orientation = orient
        dimOffset = offset
    End Sub

    ''' <summary>
    ''' The pieces are rebuilt only when cacheDirty is set. If any drawing step throws, the
    ''' exception is swallowed and render runs, so the next call starts from a fresh set of pieces.
    ''' </summary>
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        Try
            If cacheDirty Then render()
            For Each ln As slineType In lines
                ln.draw(surf, caller, scale)
            Next
            For Each ln As sArcType In arcs
                ln.draw(surf, caller, scale)
            Next
            textEnt.draw(surf, caller, scale)
        Catch ex As Exception
            render()
        End Try
    End Function

    ''' <summary>
    ''' render clears and refills both lists, so draw never sees pieces left over from an earlier
    ''' geometry.
    ''' </summary>
    Private Sub render()
        lines.Clear()
        arcs.Clear()
        Dim arc1 As New sArcType With {.color = color, .layer = layer}
        arc1.definebyCenterAndPoints(angleVertex, dimOffset, ray1Vertex, ray2Vertex, True)
        arcs.Add(arc1)
        ' The arc span is kept in 0 to 360, e.g. startAngle 300 and endAngle 30 give -270, then
        ' 90.
        Dim angle0 As Double = arc1.endAngle - arc1.startAngle
        If angle0 < 0 Then angle0 += 360
        Dim tx As String
        If textOverride IsNot Nothing Then
            tx = textOverride
        Else
            ' textDecimals sets the decimals shown, e.g. 45.678 with 1 decimal shows "45.7°".
            tx = Math.Round(angle0, textDecimals).ToString("F" & textDecimals) & "°"
        End If
        Dim rota As Double
        If arc1.startAngle < arc1.endAngle Then rota = (90 + arc1.startAngle + angle0) Mod 360 Else rota = (90 + arc1.startAngle + angle0 / 2) Mod 360
        Dim pt As sVertexType = angleVertex.themA_deg(rota, dimOffset + textHeight)
        ' a1 and a2 are the directions in degrees from the vertex toward each ray point.
        Dim a1 As Double = angleVertex.ThemBproper(ray1Vertex).getAngleDeg(), a2 As Double = angleVertex.ThemBproper(ray2Vertex).getAngleDeg()

        ' The text direction is the mean of the two ray angles, e.g. 30 and 90 give 60, taken
        ' across the zero direction where the rays lie more than 180 apart: 350 and 20 give 5.
        Dim adde As Double = a1 + (a2 - a1) / 2
        If Math.Abs(a2 - a1) > 180 Then adde = (adde + 180) Mod 360
        ' Where the mean direction lies strictly between 90 and 270, the rotation is turned by 180
        ' and the label is set one textHeight further out. For example, adde 120 gives txtRot 240,
        ' then 60, with distance dimOffset + 1.3 × textHeight.
        Dim txtRot As Double = 360 - adde
        Dim doffset1 As Double = dimOffset + 0.3 * textHeight
        If adde > 90 And adde < 270 Then txtRot -= 180 : doffset1 += textHeight
        pt = angleVertex.themA_deg(adde, doffset1)

        ' ver1 and ver2 are the arc ends on each ray, dimOffset from the vertex.
        Dim ver1 As sVertexType = angleVertex.themA_deg(a1, dimOffset)
        Dim ver2 As sVertexType = angleVertex.themA_deg(a2, dimOffset)
        ' Each of these segments is centred on an arc end and runs along its ray, 3 × textHeight
        ' long, always on layer DIMENSIONS.
        Dim line0 As New slineType(ver1.themA_deg(a1 - 180, textHeight * 1.5), ver1.themA_deg(a1, textHeight * 1.5), "DIMENSIONS", "ByLayer")
        Dim line1 As New slineType(ver2.themA_deg(a2 - 180, textHeight * 1.5), ver2.themA_deg(a2, textHeight * 1.5), "DIMENSIONS", "ByLayer")
        lines.Add(line0) : lines.Add(line1)
        ' These short segments are centred on the vertex along each ray, textHeight long.
        Dim line2 As New slineType(angleVertex.themA_deg(a1 - 180, textHeight / 2), angleVertex.themA_deg(a1, textHeight / 2), "DIMENSIONS", "ByLayer")
        Dim line3 As New slineType(angleVertex.themA_deg(a2 - 180, textHeight / 2), angleVertex.themA_deg(a2, textHeight / 2), "DIMENSIONS", "ByLayer")
        lines.Add(line2) : lines.Add(line3)
        ' ln is built only to measure the chord between the arc ends for the fit test below.
        Dim ln As New slineType(ver1, ver2, "0", "ByLayer")

        Dim extAngle As Double = 45
        Dim alignment As Integer = sTextType.ALIGN_BOTTOM_CENTER
        Dim firstoffset As Double, secondoffset As Double
        firstoffset = 0 : secondoffset = 0

        ' The label counts as fitting when the chord is at least characters × textHeight × 0.7.
        ' For example, "90.00°" with textHeight 0.5 needs 2.1. Otherwise the text is laid flat
        ' with alignment 1 and moved down half a height; when adde exceeds 180 it is also moved
        ' left by its estimated width. extAngle is negated so the end marks point the other way.
        If ln.length < tx.Length * textHeight * 0.7 Then
            alignment = 1 : firstoffset = textHeight / 2
            If adde > 180 Then secondoffset = tx.Length * textHeight * 0.7
            txtRot = 0 : extAngle = -extAngle
        End If
        textEnt = New sTextType(tx, pt.x - secondoffset, pt.y - firstoffset, textHeight, txtRot, layer, color)
        textEnt.alignment = alignment
        ' Each arc end gets two strokes of length textHeight, turned extAngle (45 by default) off
        ' the ray, forming the end marks.
        Dim lineX0 As New slineType(ver1, ver1.themA_deg(a1 - 180 - extAngle, textHeight), "DIMENSIONS")
        Dim lineX1 As New slineType(ver1, ver1.themA_deg(a1 + extAngle, textHeight), "DIMENSIONS")
        lines.Add(lineX0) : lines.Add(lineX1)
        Dim line01 As New slineType(ver2, ver2.themA_deg(a2 - 180 + extAngle, textHeight), "DIMENSIONS")
        Dim line11 As New slineType(ver2, ver2.themA_deg(a2 - extAngle, textHeight), "DIMENSIONS")
        lines.Add(line01) : lines.Add(line11)
        ' The flag is cleared only after every piece is built, so an exception above leaves it set
        ' and the next draw tries again.
        cacheDirty = False
    End Sub

    ''' <summary>
    ''' Only the three defining vertices move; the pieces are rebuilt from them on the next draw.
    ''' </summary>
    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        ray1Vertex.move(dx, dy, dz)
        ray2Vertex.move(dx, dy, dz)
        angleVertex.move(dx, dy, dz)
        cacheDirty = True
    End Sub

    ''' <summary>
    ''' Each defining vertex is rotated by its own rotateDeg, and the cache is marked stale.
    ''' </summary>
    Friend Overrides Sub rotateDeg(angleDeg As Double)
        ray1Vertex.rotateDeg(angleDeg)
        ray2Vertex.rotateDeg(angleDeg)
        angleVertex.rotateDeg(angleDeg)
        cacheDirty = True
    End Sub


End Class
