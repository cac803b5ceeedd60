Imports System.Drawing
Imports System.Drawing.Drawing2D


#Region "circles and arcs"
''' <summary>
''' Standard CIRCLE ENTITY representation class with DXF functionality.
''' It may include a simple DX circumference with a double circle to
''' be filled in, but it is basically an enity type.
''' </summary>
Public Class sCircleType
    Inherits sEntityGeneric

    ''' <summary>
    ''' Each circle owns its own centre object, and the constructor copies coordinates into it.
    ''' </summary>
    Friend center As New sVertexType
    Friend radius As Double
    Friend isFilled As Boolean = False
    ''' <summary>
    ''' Declared without a type, so it holds an Object, and draw converts it to Single. A value
    ''' above 0 is the radius of the hole in a filled ring; 0 or less fills a solid disk.
    ''' </summary>
    Friend filledInsideRadius = 0 ''as value, not an extra generalisation. 
    '' create margins when the entity is filled with colored rings.

    Friend cacheDirty As Boolean = True

    Sub New()
        MyBase.New("0", "ByLayer")

    End Sub
    ''' <summary>
    ''' Only x and y are copied. The centre's z stays 0, and later changes to centerPt do not
    ''' reach this circle.
    ''' </summary>
    Sub New(ByVal centerPt As sVertexType, ByVal radiusCir As Double)
        MyBase.New("0", "ByLayer")
        Me.center.x = centerPt.x : Me.center.y = centerPt.y
        Me.radius = radiusCir
    End Sub
    ''' <summary>
    ''' Trivial geometric circle-circle intersection function.
    ''' </summary>
    ''' <param name="interCircle">Second passed circle</param>
    ''' <returns>A list of vertices containing 0, 1, or 2 points.</returns>
    ''' <revision>new 2009.02.28</revision>
    Friend Function intersectWithCirce(ByRef interCircle As sCircleType) As List(Of sVertexType)
        '' circle 1 is THIS, circle 2 is interCircle
        Dim x0 As Double, x2 As Double, y0 As Double, y2 As Double, r0 As Double, r2 As Double, d As Double
        Dim a As Double, H As Double, x1 As Double, y1 As Double
        Dim pm1 As sVertexType, pm2 As sVertexType, cPts As List(Of sVertexType)

        x0 = center.x : y0 = center.y : r0 = radius
        x2 = interCircle.center.x : y2 = interCircle.center.y : r2 = interCircle.radius
        'distance between the circle centres
        d = Math.Sqrt((center.x - interCircle.center.x) ^ 2 + _
                      (center.y - interCircle.center.y) ^ 2)
        'check if circles disjoint
        If d > (radius + interCircle.radius) Then
            ' No intersection returns Nothing, not an empty list, here and in the next two
            ' checks, so callers must test for Nothing.
            Return Nothing '' same if one inside the other.
        End If
        'check if smaller circle inside larger circle
        If d < Math.Abs(radius - interCircle.radius) Then
            ' Concentric circles with different radii also land here, so from this point on d
            ' is above 0 and the divisions below are defined.
            Return Nothing
        End If
        ''control whether the two centres are the same
        If d = 0 And radius = interCircle.radius Then
            ' Same centre and radius means every point is shared, so no finite list is
            ' returned.
            Return Nothing
        End If
        cPts = New List(Of sVertexType)
        'compute intersections
        a = (radius ^ 2 - interCircle.radius ^ 2 + d ^ 2) / (2 * d)
        H = Math.Sqrt(radius ^ 2 - a * a)
        x1 = x0 + a * (x2 - x0) / d
        y1 = y0 + a * (y2 - y0) / d
        pm1 = New sVertexType(x1 + H * (y2 - y0) / d, y1 - H * (x2 - x0) / d)
        pm2 = New sVertexType(x1 - H * (y2 - y0) / d, y1 + H * (x2 - x0) / d)
        cPts.Add(pm1) '1st solution
        ' Only exact outer tangency yields a single point; nearly touching circles give two
        ' very close points.
        If d <> radius + interCircle.radius Then
            cPts.Add(pm2) '2nd solution
        End If
        Return cPts
    End Function

    ''' <summary>
    ''' Draws the current planar circle on the passed plane with the current
    ''' color.
    ''' Maybe it will vanish in favour to a step-by-step OO description.
    ''' Or not....
    ''' </summary>
    ''' <param name="surf">The graphics plane on which the circle will be projected to</param>
    ''' <param name="caller">the caller of the class, where the pen and brush can be found</param>
    Friend Overrides Function draw(ByRef surf As Graphics _
                                      , ByRef caller As classEntitiesCollection _
                                      , ByRef scale As Double) As Boolean

        ' The top edge r.Y + r.Height is negated for screen use in every branch, as in
        ' drawBoundBox. The return value is never set, so this returns False.
        Dim r As RectangleF = Me.getBoundBox

        If isFilled Then

            ''1) builds conventional brush and not a pen
            Dim cf As SolidBrush = caller.getBrushFromColor _
                         (Me.color, Me.layer, 255)

            ' A value greater than 0 draws a ring; anything else draws a solid disk.
            If filledInsideRadius > 0 Then
                ''2) create a ring path.
                Dim dr As Single = filledInsideRadius
                Dim gp As New GraphicsPath
                gp.AddEllipse(r.X, -r.Y - r.Height, r.Width, r.Height)
                ' For the inner ellipse corner, the highest world point cy + dr becomes the
                ' smallest screen y. With the default Alternate fill mode of GraphicsPath, the
                ' inner ellipse is left as a hole.
                gp.AddEllipse(CSng(center.x - dr), CSng(-(center.y + dr)), 2 * dr, 2 * dr)
                surf.FillPath(cf, gp)
                gp.Dispose()

            Else  ''default

                ''3) draw circle with brush, pass the brush directly to the next function
                surf.FillEllipse(cf, r.X, -r.Y - r.Height, r.Width, r.Height)
            End If

        Else
            ''ugly but fast
            Dim cp As Pen = caller.getPenFromAttributes(Me, scale)
            surf.DrawEllipse(cp, r.X, -r.Y - r.Height, r.Width, r.Height)
        End If


    End Function

    ''' <summary>
    ''' Special variant of the move method for Circles
    ''' </summary>
    ''' <param name="dx">delta X</param>
    ''' <param name="dy">delta Y</param>
    ''' <remarks>The center's move method is invoked.</remarks>
    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        ' Only the centre moves. The radius is unchanged, and cacheDirty marks the box for
        ' recomputation.
        center.move(dx, dy, dz)
        cacheDirty = True   ''recompute bounding box if necessary.        
    End Sub

    Friend Overrides Sub rotateDeg(ByVal angleDeg As Double)
        ' Turns the centre about the origin; a full circle needs no angle change.
        center.rotateDeg(angleDeg)
        cacheDirty = True
    End Sub

    ''' <summary>
    ''' The square around the circle, with Y its lowest edge, as for the other entities.
    ''' </summary>
    Public Overrides Function getBoundBox() As RectangleF
        Return New RectangleF(center.x - radius, center.y - radius, 2 * radius, 2 * radius)
    End Function

End Class ''class circle

''' <summary>
''' Standard ARC ENTITY representation class with DXF functionality.
''' Flows from left to right following the usual trigonometric
''' circle definition.
''' </summary>
''' <remarks></remarks>
Public Class sArcType
    Inherits sEntityGeneric

    Friend center As New sVertexType
    Friend radius As Double
    Friend startAngle As Double  ''always in degrees.
    Friend endAngle As Double
    Friend clockwise As Boolean = True
    ''' <summary>
    ''' This cacheDirty hides the one in sEntityGeneric. move and rotateDeg here set this field,
    ''' while code reaching it through an sEntityGeneric reference sees the base field.
    ''' </summary>
    Friend cacheDirty As Boolean = True

    ''' <summary>Standard addressing for DXF arcs toward the upper half circle CW.
    ''' degrees.
    ''' the start angle is the one placed tgo the right on the screen.
    ''' Actually from the DXF Manual, they run anticlockwise in DXF, namely increse
    ''' toward the upper part of the X axis
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        MyBase.New("0", "ByLayer")

    End Sub

    ''' <summary>
    ''' creation from basic variables
    ''' </summary>
    ''' <param name="centerPt">centre of rotation, first two data then mapped to .x,.y values</param>
    ''' <param name="radiusArc">radius of the arc</param>
    ''' <param name="startAng">starting angle (visually the angle measured anticlock wise from the x axis</param>
    ''' <param name="endAng">angle to be used as end argument.</param>
    Sub New(ByVal centerPt As sVertexType _
                    , ByVal radiusArc As Double _
                    , ByVal startAng As Double _
                    , ByVal endAng As Double)
        MyBase.New("0", "ByLayer")
        Me.center.x = centerPt.x : Me.center.y = centerPt.y
        Me.radius = radiusArc
        Me.startAngle = startAng
        Me.endAngle = endAng
    End Sub

    ''' <summary>
    ''' definition from the known centre poit to fixed start and end.
    ''' </summary>
    ''' <param name="centerPt">center</param>
    ''' <param name="arcRadius">radius</param>
    ''' <param name="p1">extreme 1</param>
    ''' <param name="p2">extreme 2</param>
    ''' <remarks></remarks>
    Friend Sub definebyCenterAndPoints(ByVal centerPt As sVertexType _
                                   , ByVal arcRadius As Double _
                                   , ByVal p1 As sVertexType _
                                   , ByVal p2 As sVertexType _
                                   , ByVal keeporder As Boolean)
        ''the keeporder if true does not change if P1 and P2 are switched
        ''so I switch them anyway from the leftmost to the rightmost.
        ''note the addDegs offset, because we start naturally from the vertical, not the X one.
        Dim tempAngle As Double, topAngle As Double, angleSpan As Double, swapAngle As Double
        Dim addDegs As Integer = -90
        ' Turns the getAngleDeg value into this arc's angle: 90 gives 180, 0 gives 270, and
        ' 270 gives 0. Adding 720 keeps the operand positive, since VB Mod keeps the sign of
        ' the dividend.
        tempAngle = (720 - centerPt.ThemBproper(p1).getAngleDeg + addDegs) Mod 360
        topAngle = (720 - centerPt.ThemBproper(p2).getAngleDeg + addDegs) Mod 360

        If keeporder = False Then
            ' All statements after Then on this line are conditional, so the swap is complete.
            ' Without keeporder, tempAngle ends up the smaller.
            If topAngle < tempAngle Then swapAngle = tempAngle : tempAngle = topAngle : topAngle = swapAngle
        End If

        ' The plain difference is used, whichever way round the circle the arc runs.
        angleSpan = Math.Abs(tempAngle - topAngle)

        ''first start from here, the left horizontal to center
        Me.center = centerPt
        Me.radius = arcRadius
        ' If topAngle plus the span passes 360, the end is placed below the start. For
        ' example, tempAngle 200 and topAngle 300 give span 100 and end 100, while tempAngle
        ' 10 and topAngle 100 give end 100.
        If (topAngle + angleSpan) > 360 Then
            Me.startAngle = tempAngle
            Me.endAngle = tempAngle - angleSpan
        Else
            Me.startAngle = tempAngle
            Me.endAngle = tempAngle + angleSpan
        End If
        ''force to latest important conversion.
        Me.startAngle = (360 + Me.startAngle) Mod 360
        Me.endAngle = (360 + Me.endAngle) Mod 360

        ''default flow: toward the top. 
    End Sub

    ''' <summary>
    ''' Draws the current planar arc on the passed plane.
    ''' May consider anti-clockwise follow direction by using the starting angle
    ''' and a negative arc.
    ''' </summary>
    ''' <param name="surf">The passed plane</param>
    ''' <param name="caller">the caller of the class, where the pen can be found</param>
    ''' <param name="scale">the current scale factor of the model</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function draw(ByRef surf As Graphics _
                                      , ByRef caller As classEntitiesCollection _
                                      , ByRef scale As Double) As Boolean
        Dim SAngle As Single
        Dim spanArc As Single
        Dim bp As RectangleF

        ''draw arc with a pen created the moment
        Dim cp As Pen = caller.getPenFromAttributes(Me, scale)
        ' Graphics.DrawArc counts degrees clockwise from the screen X axis, and 180 -
        ' startAngle turns the stored angle into that count, e.g. startAngle 30 gives 150.
        SAngle = 180 - Me.startAngle
        spanArc = Me.endAngle - Me.startAngle
        ''invert coordinates as in windows.
        If SAngle < 0 Then SAngle += 360
        ' The sweep is kept positive: start 300 and end 30 give -270, which wraps to 90.
        If spanArc < 0 Then spanArc += 360
        bp = getBoundBox()
        ' A failing DrawArc is swallowed, and draw still returns False.
        Try

            ''To uniform with the circle method
            surf.DrawArc(cp, bp.X, -bp.Y - bp.Height, bp.Width, bp.Height, SAngle, spanArc)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Uniform variant of the move method for Arcs
    ''' </summary>
    ''' <param name="dx">delta X</param>
    ''' <param name="dy">delta Y</param>
    ''' <remarks>The center's move method is invoked.</remarks>
    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        ' Only the centre moves; radius and angles are unchanged.
        center.move(dx, dy, dz)
        cacheDirty = True
    End Sub

    Friend Overrides Sub rotateDeg(ByVal angleDeg As Double)
        center.rotateDeg(angleDeg)
        ' sVertexType.rotateDeg turns the centre clockwise, so angles counted counterclockwise
        ' drop by the same amount. They are not folded back into 0..360 here.
        startAngle -= angleDeg : endAngle -= angleDeg
        cacheDirty = True
    End Sub

    ''' <summary>
    ''' The square around the whole circle, with Y its lowest edge, as for the other entities.
    ''' </summary>
    Public Overrides Function getBoundBox() As RectangleF
        Return New RectangleF(center.x - radius, center.y - radius, 2 * radius, 2 * radius)
    End Function

End Class ''class arc

#End Region ''circle and arcs types
