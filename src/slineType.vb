''' <summary>
''' A two-vertex line segment with geometry helpers: length, midpoint, interpolation and side test.
''' It also offers intersections, offset, extension, arrowheads, extrusion to a closed polyline, DXF
''' text and drawing. Intersections all start from calcIntersectionWithLine, which compares the two
''' segments' sLineEquation objects. Callers treat a Nothing result from it as no intersection.
''' calcIntersectionWithLineContained narrows that result to the segments and can exclude endpoints.
''' Every constructor fills both array slots, so methods can read vertex(0) and vertex(1) without
''' checks.
''' </summary>
Public Class slineType
    Inherits sEntityGeneric
    ''' <summary>
    ''' Always two entries: 0 is the start, 1 the end. Direction matters for pointOnWhichSide,
    ''' getArrowHead and extrude.
    ''' </summary>
    Friend vertex() As sVertexType

    ''' <summary>
    ''' Choose which of this line's endpoints may count as an intersection in
    ''' calcIntersectionWithLineContained; INCLUDE_BOTH skips the coincidence test entirely.
    ''' </summary>
    Friend Const INCLUDE_BOTH As Integer = 0
    Friend Const INCLUDE_START_ONLY As Integer = 1
    Friend Const INCLUDE_END_ONLY As Integer = 2
    Friend Const INCLUDE_NONE As Integer = 3

    Sub New()
        MyBase.New("0", "ByLayer")
        ReDim vertex(1)
        vertex(0) = New sVertexType
        vertex(1) = New sVertexType
    End Sub
    ''' <summary>
    ''' The vertices are cloned, so the line never shares vertex objects with the caller.
    ''' </summary>
    Sub New(ver1 As sVertexType, ver2 As sVertexType, Optional _layer As String = "0", Optional _col As String = "ByLayer")
        MyBase.New("0", "ByLayer")

        ReDim vertex(1)
        vertex(0) = ver1.clone
        vertex(1) = ver2.clone
        layer = _layer
        color = _col

    End Sub

    ''' <summary>
    ''' Both vertices get z = 0.
    ''' </summary>
    Sub New(x1 As Double, y1 As Double, x2 As Double, y2 As Double, Optional _layer As String = "0", Optional _col As String = "ByLayer")
        MyBase.New("0", "ByLayer")
        ReDim vertex(1)
        vertex(0) = New sVertexType(x1, y1, 0)
        vertex(1) = New sVertexType(x2, y2, 0)
        layer = _layer
        color = _col
    End Sub

    Function length() As Double
        Return vertex(0).distanceToVertex(vertex(1))
    End Function

    ''' <summary>
    ''' The box is computed once and cached in boundBox; an empty RectangleF means not yet computed.
    ''' Example: (5,2)-(1,4) gives X 1, Y 2, width 4, height 2.
    ''' </summary>
    Public Overrides Function getBoundBox() As System.Drawing.RectangleF
        Dim rect As New System.Drawing.RectangleF
        Dim nil As New System.Drawing.RectangleF
        If boundBox = nil Then
            rect.X = Math.Min(vertex(0).x, vertex(1).x)
            rect.Y = Math.Min(vertex(0).y, vertex(1).y)
            rect.Width = Math.Abs(vertex(0).x - vertex(1).x)
            rect.Height = Math.Abs(vertex(0).y - vertex(1).y)
            boundBox = rect
        End If
        Return boundBox
    End Function
    Friend Function getEquation() As sLineEquation
        Return New sLineEquation(vertex(0), vertex(1))
    End Function
    Friend Function getMidPoint() As sVertexType
        ' Works in x and y only; the midpoint's z is 0.
        Return New sVertexType((vertex(0).x + vertex(1).x) / 2, (vertex(0).y + vertex(1).y) / 2, 0)
    End Function
    ''' <summary>
    ''' 0 gives the start, 1 the end, and values outside 0..1 extend past them. For (0,0)-(10,0) a
    ''' fraction of 0.25 gives (2.5,0); z is always 0.
    ''' </summary>
    Friend Function getPointAtDistanceFraction(fraction As Double) As sVertexType
        Return New sVertexType(vertex(0).x + (vertex(1).x - vertex(0).x) * fraction, vertex(0).y + (vertex(1).y - vertex(0).y) * fraction, 0)
    End Function

    Friend Function pointOnWhichSide(ByRef pnt As sVertexType, Optional tolerance As Double = 0.0#) As Integer
        Dim mytest As Double
        Dim px = pnt.x
        Dim py = pnt.y
        Dim x1 = vertex(0).x
        Dim y1 = vertex(0).y
        Dim x2 = vertex(1).x
        Dim y2 = vertex(1).y
        ' This is the 2D cross product of start→end with start→point. For line (0,0)-(10,0) and
        ' point (5,3) it is 3*10 - 0*5 = 30, so the result is -1. Points on that side of the
        ' direction of travel give -1, the other side 1. tolerance is compared with this product,
        ' whose size grows with the line's length.
        mytest = (py - y1) * (x2 - x1) - (y2 - y1) * (px - x1)
        If mytest > tolerance Then
            Return -1
        ElseIf mytest > -tolerance And mytest < tolerance Then
            Return (0)
        Else : Return 1
        End If
    End Function

    Public Function toDXF() As String
        Dim s As String = System.Environment.NewLine
        Dim DXF As String = ""
        DXF += "  0" & s & "LINE" & s
        DXF += "  8" & s & layer & s
        ' Codes 10/20/30 carry the start point and 11/21/31 the end.
        DXF += "  10" & s & vertex(0).x.ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += "  20" & s & vertex(0).y.ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += "  30" & s & vertex(0).z.ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += "  11" & s & vertex(1).x.ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += "  21" & s & vertex(1).y.ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += "  31" & s & vertex(1).z.ToString(Globalization.CultureInfo.InvariantCulture) & s
        Return DXF
    End Function

    ''' <summary>
    ''' Coordinates are written into the existing vertex objects, so no new vertices are created.
    ''' </summary>
    Sub setFromPoints(pp1 As sTopoPointType, pp2 As sTopoPointType)
        vertex(0).x = pp1.position.x
        vertex(0).y = pp1.position.y
        vertex(0).z = pp1.position.z
        vertex(1).x = pp2.position.x
        vertex(1).y = pp2.position.y
        vertex(1).z = pp2.position.z

    End Sub

    Sub setFromPoints(pp1 As sVertexType, pp2 As sVertexType)
        vertex(0).x = pp1.x
        vertex(0).y = pp1.y
        vertex(0).z = pp1.z
    
        vertex(1).x = pp2.x
        vertex(1).y = pp2.y
        vertex(1).z = pp2.z
    End Sub
    ''' <summary>
    ''' Both lines are treated as unbounded, so the point may lie beyond either segment.
    ''' </summary>
    Friend Function calcIntersectionWithLine(ByRef xline As slineType) As sVertexType
        Dim leq1 = getEquation()
        Dim leq2 = xline.getEquation()
        Return leq1.intersectXY(leq2)
    End Function

    ''' <summary>
    ''' Returns the unbounded intersection only if it falls on this segment, and on xLine too when
    ''' containedInXlineToo is set. Endpoint hits on this line can be excluded through
    ''' includesVertices. Example: this line (0,0)-(10,0) and xLine (5,1)-(5,5) meet at (5,0). With
    ''' containedInXlineToo False that point is returned. With True it is rejected, because 0 is
    ''' outside xLine's y range of 1 to 5.
    ''' </summary>
    Friend Function calcIntersectionWithLineContained(ByRef xLine As slineType, containedInXlineToo As Boolean, includesVertices As Integer) As sVertexType

        Dim intersectingVertex As sVertexType

        intersectingVertex = calcIntersectionWithLine(xLine)

        If Not intersectingVertex Is Nothing Then

            Dim xmin As Double = Math.Min(vertex(0).x, vertex(1).x)
            Dim ymin As Double = Math.Min(vertex(0).y, vertex(1).y)
            Dim xmax As Double = Math.Max(vertex(0).x, vertex(1).x)
            Dim ymax As Double = Math.Max(vertex(0).y, vertex(1).y)

            ' The point already lies on the line, so an inclusive bounding-range test stands in
            ' for an on-segment test.
            Dim containedX As Boolean = (xmin <= intersectingVertex.x) And (intersectingVertex.x <= xmax)
            Dim containedY As Boolean = (ymin <= intersectingVertex.y) And (intersectingVertex.y <= ymax)
            Dim containedXandY As Boolean = containedX And containedY

            Dim xminX As Double
            Dim yminX As Double
            Dim xmaxX As Double
            Dim ymaxX As Double

            Dim containedXX As Boolean
            Dim containedYX As Boolean

            Dim containedXandYX As Boolean
            If containedInXlineToo Then

                xminX = Math.Min(xLine.vertex(0).x, xLine.vertex(1).x)
                yminX = Math.Min(xLine.vertex(0).y, xLine.vertex(1).y)
                xmaxX = Math.Max(xLine.vertex(0).x, xLine.vertex(1).x)
                ymaxX = Math.Max(xLine.vertex(0).y, xLine.vertex(1).y)

                containedXX = (xminX <= intersectingVertex.x) And (intersectingVertex.x <= xmaxX)
                containedYX = (yminX <= intersectingVertex.y) And (intersectingVertex.y <= ymaxX)

                containedXandYX = containedXX And containedYX

            Else
                containedXandYX = True
            End If
            If Not (includesVertices = slineType.INCLUDE_BOTH) Then

                Dim coincidenceStart As Boolean = False
                Dim coincidenceEnd As Boolean = False

                If intersectingVertex.checkCoincidence(vertex(0), False, 0.000001) Then coincidenceStart = True
                If intersectingVertex.checkCoincidence(vertex(1), False, 0.000001) Then coincidenceEnd = True

                ' Endpoint matches use a 0.000001 tolerance. Only this line's own endpoints are
                ' checked, never xLine's.
                If (includesVertices = slineType.INCLUDE_NONE Or includesVertices = slineType.INCLUDE_END_ONLY) And coincidenceStart Then Return Nothing
                If (includesVertices = slineType.INCLUDE_NONE Or includesVertices = slineType.INCLUDE_START_ONLY) And coincidenceEnd Then Return Nothing

            End If

            If containedXandY And containedXandYX Then
                Return intersectingVertex
            Else
                Return Nothing
            End If
        Else : Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a new line running from where this line meets line1 to where it meets line2, taking
    ''' this line's layer and color. If either intersection is missing, this same instance is
    ''' returned rather than a copy.
    ''' </summary>
    Friend Function calcExtendtoMeetLines(ByRef line1 As slineType, line2 As slineType) As slineType
        Dim ver1 = calcIntersectionWithLine(line1)
        Dim ver2 = calcIntersectionWithLine(line2)
        If Not ver1 Is Nothing And Not ver2 Is Nothing Then
            Return New slineType(ver1, ver2, layer, color)
        Else
            Return Me
        End If
    End Function


    Friend Function calcOffset(distance As Double) As slineType
        Dim plrBet As sPolar = vertex(0).ThemB(vertex(1))
        Dim Angle As Double = plrBet.getAngleDeg
        ' Both endpoints are given the same angle, derived from the line's own angle, and the same
        ' distance. The new line keeps this line's layer and color.
        Dim offV1 As sVertexType = vertex(0).themA_deg(90 - Angle, distance)
        Dim offV2 As sVertexType = vertex(1).themA_deg(90 - Angle, distance)
        Return New slineType(offV1, offV2, layer, color)
    End Function
    ''' <summary>
    ''' Moves whichever endpoint is nearer the intersection onto it, in place. Example: (0,0)-(4,0)
    ''' against limit x = 10 gives distances 10 and 6, so vertex(1) becomes (10,0). A tie replaces
    ''' vertex(1). Returns False and leaves the line unchanged when there is no intersection.
    ''' </summary>
    Friend Function modifyExtendToLine(ByRef limitLine As slineType) As Boolean
        Dim IntersectionVertex As sVertexType = calcIntersectionWithLine(limitLine)
        If Not IntersectionVertex Is Nothing Then
            Dim dist0 As Double = vertex(0).distanceToVertex(IntersectionVertex)
            Dim dist1 As Double = vertex(1).distanceToVertex(IntersectionVertex)
            If dist0 < dist1 Then vertex(0) = IntersectionVertex Else vertex(1) = IntersectionVertex
            Return True
        Else
            Return (False)
        End If
    End Function

    Friend Function getArrowHead(size As Double, angle As Double, arrowOnEnd As Boolean) As sPolylineType
        Dim arrowTip As sVertexType
        Dim arrowBackBase As sVertexType
        If arrowOnEnd Then
            arrowTip = vertex(1)
            arrowBackBase = vertex(0)
        Else
            arrowTip = vertex(0)
            arrowBackBase = vertex(1)
        End If
        ' The direction from the back base to the tip sets the arrow's rotation. The wings below
        ' are placed at that rotation plus and minus angle, and size away from the back base.
        Dim rotation As Double = arrowBackBase.ThemBproper(arrowTip).getAngleDeg
        Dim arrow As New sPolylineType
        arrow.replicateCommonFrom(Me)
        arrow.addVertex(arrowBackBase.themA_deg(rotation + angle, size))
        ' A clone sits between the two wing points, so the polyline's middle vertex is not the
        ' line's own vertex object.
        arrow.addVertex(arrowBackBase.clone)
        arrow.addVertex(arrowBackBase.themA_deg(rotation - angle, size))
        Return arrow
    End Function

    ''' <summary>
    ''' Builds a closed four-vertex polyline around the line. With bothSides set, both edges first
    ''' shift by -distance/2, so the band straddles the line; otherwise one long edge is the line
    ''' itself. The far edge is then shifted by the full distance. Vertices are added as nV1, nV2,
    ''' nV4, nV3 so the outline walks round the perimeter.
    ''' </summary>
    Friend Function extrude(distance As Double, bothSides As Boolean, Optional arcsOnEnds As Boolean = False) As sPolylineType
        Dim plrBet As sPolar = vertex(0).ThemB(vertex(1))
        Dim Angle As Double = plrBet.getAngleDeg
        Dim newPl As sPolylineType
        Dim nV1, nV2, nV3, nV4 As sPolylineVertexType
        If bothSides Then
            nV1 = New sPolylineVertexType(vertex(0).themA_deg(90 - Angle, -distance / 2), 0)
            nV2 = New sPolylineVertexType(vertex(1).themA_deg(90 - Angle, -distance / 2), 0)
        Else
            nV1 = New sPolylineVertexType(vertex(0), 0)
            nV2 = New sPolylineVertexType(vertex(1), 0)
        End If

        nV3 = New sPolylineVertexType(nV1.themA_deg(90 - Angle, distance), 0)
        nV4 = New sPolylineVertexType(nV2.themA_deg(90 - Angle, distance), 0)
        If arcsOnEnds Then
            ' A bulge of ±1 makes a semicircle in DXF polyline convention. Here it applies to the
            ' segments nV2→nV4 and nV3→nV1, which are the two short ends. The sign follows the
            ' sign of distance.
            If distance > 0 Then
                nV2.bulge = -1
                nV3.bulge = -1
            Else
                nV2.bulge = +1
                nV3.bulge = +1
            End If
        End If

        newPl = New sPolylineType(layer, color)
        newPl.addVertex(nV1)
        newPl.addVertex(nV2)
        newPl.addVertex(nV4)
        newPl.addVertex(nV3)
        newPl.closed = True
        Return newPl

    End Function

    Friend Function clone() As slineType
        ' Vertices are cloned here and again by the constructor. replicateCommonFrom then brings
        ' this line's common attributes onto the copy.
        Dim newObj As New slineType(vertex(0).clone, vertex(1).clone)
        newObj.replicateCommonFrom(Me)
        Return newObj
    End Function

    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        ' Vertices move in place, so references held elsewhere to them see the change.
        For Each ver In vertex
            ver.move(dx, dy, dz)
        Next
    End Sub

    Friend Overrides Sub rotateDeg(angleDeg As Double)
        For Each ver In vertex
            ver.rotateDeg(angleDeg)
        Next
    End Sub

    Friend Overrides Function draw(ByRef surf As System.Drawing.Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        ' Any exception while drawing is swallowed, so a failed line is simply not drawn.
        Try
            Dim pen = caller.getPenFromAttributes(Me, scale)
            surf.DrawLine(pen, vertex(0).convert2screenPointF, vertex(1).convert2screenPointF)
        Catch ex As Exception
        End Try

    End Function


End Class
