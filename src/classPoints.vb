''' <summary>
''' General 3D definition class not necessarily an entity, but the base of any
''' entity or manipulation system. contains several methods for transformation
''' </summary>
''' <remarks>Screen mapping inverts the Y axis, since on screen y augments downwards.</remarks>
Public Class sVertexType

#Region "coordinates and constructors"
    ''----------------------------------------------------------
    '' NO construction starting from a set of algorithm.
    '' keep this class for data and very basic transformations.
    '' expand it to more advanced transf. in a separate module
    ''----------------------------------------------------------
    Public Property x As Double = 0  ')             'easting
    Public Property y As Double = 0   ')             'northing
    Public Property z As Double = 0 ')             'elevation

    ''' <summary>
    ''' Leaves the vertex at the origin, 0,0,0.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(ByVal pX As Double, ByVal pY As Double, Optional ByVal pZ As Double = 0)
        Me.x = pX
        Me.y = pY
        Me.z = pZ
    End Sub

    ''' <summary>
    ''' MemberwiseClone keeps the runtime type, so called on a polyline vertex through an
    ''' sVertexType reference it also copies bulge and widths. All fields are Doubles, so the
    ''' copy shares nothing with the source.
    ''' </summary>
    Friend Function clone() As sVertexType
        Return MemberwiseClone()
    End Function

#End Region

#Region "Transformations"

    ''' <summary>
    '''  simple translation in space
    ''' </summary>
    ''' <param name="dX">delta X</param>
    ''' <param name="dY">delta Y</param>
    ''' <revision>2009.02.12</revision>
    Friend Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        x += dx
        y += dy
        z += dz
    End Sub

    ''' <summary>
    ''' simple translation based on vertex classes. 
    ''' </summary>
    ''' <param name="deltaVertex">the transformation point</param>
    ''' <remarks></remarks>
    Friend Sub move(ByRef deltaVertex As sVertexType)
        Me.move(deltaVertex.x, deltaVertex.y, deltaVertex.z)

    End Sub

    '----------------------------------------- drawings

    ''' <summary>
    ''' Trivial rotation around the origin, angle in radiants
    ''' </summary>
    ''' <param name="angleRad">the angle to rotate in radiants</param>
    ''' <revision>created 2009.02.13</revision>
    Friend Sub rotateRad(ByVal angleRad As Double)
        ' These locals shadow the x and y properties so that both results use the old
        ' coordinates. Writing Me.x first would feed the new x into y.
        Dim x As Double, y As Double, cosPhi As Double, sinPhi As Double
        ' The angle is negated, so a positive angle turns clockwise about the origin: pi/2
        ' maps (1,0) to (0,-1).
        cosPhi = Math.Cos(-angleRad)
        sinPhi = Math.Sin(-angleRad)
        x = Me.x * cosPhi - Me.y * sinPhi
        y = Me.x * sinPhi + Me.y * cosPhi

        ''do not change z
        Me.x = x
        Me.y = y
    End Sub

    ''' <summary>
    ''' Trivial rotation around the origin, angle in degrees
    ''' </summary>
    ''' <param name="angleDeg">the angle to rotate in degrees</param>
    ''' <revision>created 2009.02.13</revision>
    Friend Sub rotateDeg(ByVal angleDeg As Double)
        Try
            ' Degrees to radians: 90 becomes pi/2.
            Me.rotateRad(angleDeg * Math.PI / 180)
        Catch ex As Exception
        End Try
    End Sub


    ' ''----------------------------------------------- new points 
    ''' <summary>
    ''' build a point from here to there course and distance, Bowditch like, in degrees
    ''' </summary>
    ''' <param name="az">azimuth in degrees</param>
    ''' <param name="dist">distance between the two points</param>
    ''' <returns>a type sVertexType where to fill in the values of the point</returns>
    ''' <remarks>the angle has to be measured clockwise from the Y axes, and computations are done in radians</remarks>
    Friend Function themA_deg(ByVal az As Double, ByVal dist As Double) As sVertexType
        ' Example: from (0,0), az 90 and dist 10 give (10,0).
        Return themA_rad(az * Math.PI / 180, dist)
    End Function

    ''' <summary>
    ''' build a point from here to there course and distance, Bowditch like, in grads
    ''' </summary>
    ''' <param name="az">azimuth in grads</param>
    ''' <param name="dist">distance between the two points</param>
    ''' <returns>a type sVertexType where to fill in the values of the point</returns>
    ''' <remarks>the angle has to be measured clockwise from the Y axes, and computations are done in radians</remarks>
    Friend Function themA_grad(ByVal az As Double, ByVal dist As Double) As sVertexType
        ' 400 grads make a full turn, so 100 grads points along +X.
        Return themA_rad(az * Math.PI / 200, dist)
    End Function

    ''' <summary>
    ''' build a point from here to there course and distance, Bowditch like
    ''' </summary>
    ''' <param name="az">azimuth in radians</param>
    ''' <param name="dist">distance between the two points</param>
    ''' <returns>a type sVertexType where to fill in the values of the point</returns>
    ''' <remarks>the angle has to be measured clockwise from the Y axes, and computations are done in radians</remarks>
    Friend Function themA_rad(ByVal az As Double, ByVal dist As Double) As sVertexType
        Dim p As New sVertexType
        ' Sine feeds x and cosine feeds y because the azimuth runs clockwise from +Y. The new
        ' point's z stays 0; it is not taken from this vertex.
        p.x = x + dist * Math.Sin(az)
        p.y = y + dist * Math.Cos(az)
        Return p
    End Function

    ''' <summary>
    ''' used to map world coordinates on screen device.
    ''' Notice the need to invert y axis to be consistent with screen representaion.
    ''' </summary>
    ''' <returns>same values but as floats, with y values inverted</returns>
    ''' <remarks></remarks>
    Friend Function convert2screenPointF() As PointF
        '' z is neglected. y is inverted. 
        Return New PointF(x, -y)
    End Function

    ''' <summary>
    ''' used to map world coordinates on screen device both translated and offseted.
    ''' Notice the need to invert y axis. translate accordingly.
    ''' </summary>
    ''' <returns>same values but as floats, with y values inverted, offset as required, usually dx=left upper corner X and dY = right top corner Y</returns>
    ''' <remarks></remarks>
    Friend Function convert2offsetScreenPointF(ByVal dx As Double, dy As Double) As PointF
        '' z is neglected. y is inverted. 
        ' This is the same as shifting y by dy and then inverting: x=3, y=5, dx=1, dy=2 gives
        ' (4,-7). The result is narrowed to Single.
        Return New PointF(x + dx, -y - dy)
    End Function

    Friend Function distanceToVertex(ByRef p2 As sVertexType) As Double
        ' Planar distance; z differences are ignored.
        Return Math.Sqrt((p2.x - x) ^ 2 + (p2.y - y) ^ 2)  '' Z is neglected
    End Function

    ''---------------------------------- strong command..
    ''' <summary>
    ''' Bowditch-like polar build
    ''' return the polar definition of the passed point starting from y positive axis
    ''' </summary>
    ''' <param name="SB">second vertex, on the way to be polarized</param>
    ''' <returns>a sPolar structure sorted</returns>
    ''' <remarks>
    ''' consistent with Bowditch but tricky. angles are computed in grads.
    ''' I made a set of enhancements and tested for all cases. 
    ''' </remarks>
    Public Function ThemBproper(ByRef SB As sVertexType) As sPolar
        ' The result is in grads, clockwise from +Y, from 0 up to 400. Example: dx=1, dy=-1
        ' gives partAngle 50 and az 150.
        Dim dx As Double, dy As Double, partAngle As Double, az As Double
        Dim P As New sPolar
        '' begin computations
        dx = SB.x - x
        dy = SB.y - y

        P.distance = Math.Sqrt(dx ^ 2 + dy ^ 2)
        '' note a zero distance (return angle zero, zero distance)
        If dy <> 0 Then
            ' Abs drops the sign from Atan, and the cases below rebuild the quadrant. With dy
            ' = 0 the division is skipped, partAngle stays 0, and the axis cases set az
            ' directly.
            partAngle = Math.Abs(Math.Atan(dx / dy) * 200 / Math.PI)     '' tricky!
        End If
        '' four big cases, all others dy=0 (axes)

        If dx > 0 Then
            If dy > 0 Then
                az = partAngle
            ElseIf dy < 0 Then
                az = 200 - partAngle
            Else
                az = 100
            End If
        ElseIf dx < 0 Then
            If dy > 0 Then
                az = 400 - partAngle
            ElseIf dy < 0 Then
                az = 200 + partAngle
            Else
                az = 300
            End If
        ElseIf dy = 0 Then
            ' Coincident points give angle 0 and distance 0.
            az = 0  ' point is the same, dy=dy=0
        ElseIf dy > 0 Then
            az = 0
        ElseIf dy < 0 Then
            az = 200
        End If

        P.setAngleGrad(az)
        Return P
    End Function

    ''' <summary>
    ''' return the polar definition of the passed point starting from y positive axis
    ''' </summary>
    ''' <param name="SB">second vertex, on the way to be polarized</param>
    ''' <returns>a sPolar structure sorted</returns>
    ''' <remarks>for angles measured in radians from y positive axis</remarks>
    Friend Function ThemB(ByRef SB As sVertexType) As sPolar

        ' Unlike ThemBproper, the angle passed on runs counterclockwise from +Y and is not
        ' reduced to one turn. For example, dx=1, dy=1 passes -pi/4, and dx=-1, dy=1 passes
        ' 9pi/4, the same direction as pi/4.
        Dim dx As Double, dy As Double, partAngle As Double
        Dim Pl As New sPolar
        '' begin computations
        dx = SB.x - x
        dy = SB.y - y

        Pl.distance = Math.Sqrt(dx ^ 2 + dy ^ 2)

        ''four big cases, all others dy=0 (axes)
        If Math.Abs(dy) < 0.0000001 Then  ' for all cases [dy=0]
            If dx = 0 Then
                Pl.setAngleRad(0)
            End If
            If dx > 0 Then
                Pl.setAngleRad(-Math.PI / 2)
            End If
            If dx < 0 Then
                Pl.setAngleRad(-1.5 * Math.PI)
            End If
        ElseIf dy > 0 Then        '' 1st and 4th cases
            partAngle = Math.Atan(dx / dy)
            If dx >= 0 Then
                Pl.setAngleRad(-partAngle)  ''[1st case: dx>0 dy>0]
            Else
                Pl.setAngleRad(2 * Math.PI - partAngle)   ''[4TH Case: dx<0 dy>0]
            End If
        Else                      '' 2nd and third cases
            partAngle = Math.Atan(dx / dy)
            ' Straight down is set to pi directly, with the same 1e-7 tolerance on dx.
            If Math.Abs(dx) < 0.0000001 Then
                Pl.setAngleRad(Math.PI)  '' no direction (notthe same as case [dy>0; dx=0]
            Else
                Pl.setAngleRad(Math.PI - partAngle)   ''[2ND Case: dx<0 dy<0]
            End If      '' [3rd case: dx>0 dy<0]
        End If   ''

        Return Pl

    End Function


#End Region

#Region "Projections and inversions"

    ''' <summary>
    ''' puts the actual node on the passed line, by invoking the perpendicular from this node.
    ''' </summary>
    ''' <param name="line">the passed line</param>
    ''' <returns>the projected point on the line</returns>
    ''' <remarks></remarks>
    Friend Function projectOnLine(ByRef line As slineType) As sVertexType
        ' The code reads eq.a as the x position when eq.V is set and as the y intercept
        ' otherwise, with eq.k as the slope.
        Dim m, s, qm As Double, eq As sLineEquation
        Dim p As New sVertexType
        eq = line.getEquation
        '' unify it there
        m = eq.k : s = eq.a
        If (eq.V = True) Then
            p.y = y : p.x = eq.a
        ElseIf m <> 0 Then
            ' This finds the foot of the perpendicular: the normal through this point has
            ' slope -1/m and intercept qm. Example: line y = x and point (2,0) give qm 2 and
            ' projection (1,1).
            qm = Me.y + (1 / m) * x
            p.x = (qm - s) / (m + 1 / m)
            p.y = eq.k * p.x + s
        Else
            ' Horizontal line: x is kept and y is the intercept.
            p.x = x : p.y = eq.a
        End If
        ' z is carried over from this point, since the line gives none.
        p.z = z       ' even the same z inside so I've not to invoke the z params checking
        Return p

    End Function

    ''' <summary>
    ''' controls coincidence w/o invoking 3D. Check the ''Z'' variable in case
    ''' you want a full 3D check.
    ''' </summary>
    ''' <param name="otherPoint">Is the second sVertexType to be checked</param>
    ''' <returns>True or False</returns>
    ''' <remarks>updated 2011.05.16</remarks>
    Friend Function checkCoincidence(ByRef otherPoint As sVertexType, ByVal check3Dcoincidence As Boolean, Optional ByVal precision As Double = 0.000001) As Boolean

        ' Each axis is tested separately against precision, so the test area is a square
        ' rather than a circle. dx = dy = 9e-7 counts as coincident although the distance is
        ' about 1.27e-6. Differences equal to precision fail.
        Dim dx As Double, dy As Double, dz As Double
        '' default condition
        checkCoincidence = False

        dx = Math.Abs(x - otherPoint.x)
        dy = Math.Abs(y - otherPoint.y)
        dz = Math.Abs(z - otherPoint.z)   '' I pre-compute all the values to minimize checks

        '' if passes 2D, then it returns true.
        If dx < precision And dy < precision Then checkCoincidence = True

        ''if not
        If check3Dcoincidence Then

            ' The z test can only turn a 2D match off, never on.
            checkCoincidence = checkCoincidence And (dz < precision)

        End If
    End Function
#End Region
End Class  '' end of class vertex

''' <summary>
''' Representing a generalistic Polyline vertex. It inherits all the transformations 
''' (ideally) from sVertexType and has specific transformations for representation
''' or modification of bulge and - in future - width of serments.
''' </summary>
''' <remarks></remarks>
Public Class sPolylineVertexType
    Inherits sVertexType

    Public Property bulge As Double = 0
    Public Property startWidth As Double
    Public Property endWidth As Double

    Sub New()
    End Sub

    ''' <summary>
    ''' ''spevialize the creation of these things.
    ''' </summary>
    ''' <param name="pX"></param>
    ''' <param name="pY"></param>
    ''' <param name="pZ"></param>
    ''' <remarks></remarks>
    Sub New(ByVal pX As Double, ByVal pY As Double, Optional ByVal pZ As Double = 0)
        x = pX
        y = pY
        z = pZ
    End Sub

    ''' <summary>
    ''' Copies the coordinates, so later changes to ver do not reach this vertex.
    ''' </summary>
    Sub New(ByRef ver As sVertexType, Optional ByVal vBuldge As Double = 0)
        x = ver.x
        y = ver.y
        z = ver.z
        Me.bulge = vBuldge
    End Sub

    ''' <summary>
    ''' Drops bulge and widths.
    ''' </summary>
    Friend Function toVertex() As sVertexType
        Return New sVertexType(x, y, z)
    End Function

    ''' <summary>
    ''' Copies position and bulge; startWidth and endWidth keep their defaults. This hides the
    ''' base clone rather than overriding it, so which one runs depends on the reference type.
    ''' </summary>
    Friend Overloads Function clone() As sPolylineVertexType
        Dim newone As New sPolylineVertexType(x, y, z)
        newone.bulge = bulge
        Return newone
    End Function


End Class
