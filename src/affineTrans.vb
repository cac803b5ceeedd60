''' <summary>
''' Holds a 2D transform made of a rotation in degrees, separate x and y scale factors and an
''' offset, and applies it to points given either as coordinates or as vertices. Both methods work
''' in the same order: rotate about the origin, then scale about the origin, then add dx and dy. z
''' passes through unchanged.
''' </summary>
Class affineTrans

    Friend dx As Double
    Friend dy As Double

    Friend scaleX As Double
    Friend scaleY As Double

    Friend rotation As Double  'counterclockwise in degrees

    ''' <summary>
    ''' Rotations within this tolerance count as zero, so the trigonometry is skipped and
    ''' coordinates are not disturbed by rounding in cosine and sine.
    ''' </summary>
    Private Const epsilon As Double = 0.0000001

    Sub New(ByVal deltaX As Double, ByVal deltaY As Double, _
            Optional ByVal scale_X As Double = 1, Optional ByVal scale_Y As Double = 1, Optional ByVal rotation_p As Double = 0)

        dx = deltaX
        dy = deltaY
        scaleX = scale_X
        scaleY = scale_Y
        rotation = rotation_p

    End Sub

    ''' <summary>
    ''' Returns a three-element array of x, y and z. Example: rotation 90, both scales 2, dx 5 and
    ''' dy 0 take (1,0) to about (0,-1) after rotating, to (0,-2) after scaling and to (5,-2) after
    ''' the offset.
    ''' </summary>
    Function translatePoint2D(ByVal x As Double, ByVal y As Double, Optional ByVal z As Double = 0) As Double()

        Dim result(2) As Double 'translated points array of double
        'translate with relation to base point
        Dim tempX As Double = x
        Dim tempY As Double = y

        If Math.Abs(rotation) > epsilon Then
            Dim angleRad As Double = deg2rad(rotation)
            Dim cosRotation As Double = Math.Cos(angleRad)
            Dim sinRotation As Double = Math.Sin(angleRad)

            'counterclockwise rotation
            tempX = (x * cosRotation) + (y * sinRotation)
            tempY = (-x * sinRotation) + (y * cosRotation)

        End If

        tempX *= scaleX
        tempY *= scaleY

        result(0) = tempX + dx
        result(1) = tempY + dy
        result(2) = z

        Return result

    End Function

    ''' <summary>
    ''' Uses the same math as translatePoint2D, but only reads inVert and returns the result in a
    ''' new vertex.
    ''' </summary>
    Function translateVertex(ByVal inVert As sVertexType) As sVertexType
        Dim outVert As New sVertexType

        Dim tempX As Double = inVert.x
        Dim tempY As Double = inVert.y

        If Math.Abs(rotation) > epsilon Then
            Dim angleRad As Double = deg2rad(rotation)
            Dim cosRotation As Double = Math.Cos(angleRad)
            Dim sinRotation As Double = Math.Sin(angleRad)

            tempX = (inVert.x * cosRotation) + (inVert.y * sinRotation)
            tempY = (-inVert.x * sinRotation) + (inVert.y * cosRotation)
        End If

        tempX *= scaleX
        tempY *= scaleY

        outVert.x = tempX + dx
        outVert.y = tempY + dy
        outVert.z = inVert.z

        Return outVert
    End Function

    Private Function deg2rad(ByVal angle As Double) As Double
        Return angle * Math.PI / 180
    End Function


End Class
