''' <summary>
''' Represents the line through two vertices as y = k*x + a. When the points share x, the line is
''' treated as vertical, flagged by V, with a holding that x. intersectXY combines two such lines.
''' </summary>
Friend Class sLineEquation

    Private Const EPSILON As Double = 0.0000001 'level of approximation

    Property k As Double
    Property a As Double
    Property V As Boolean

    Sub New(ByRef p1 As sVertexType, ByRef p2 As sVertexType)

        Dim delta_Y As Double = p2.y - p1.y
        Dim delta_X As Double = p2.x - p1.x

        ' A difference in x below EPSILON counts as vertical, which avoids a huge or infinite
        ' slope.
        If Math.Abs(delta_X) < EPSILON Then
            V = True
            k = 0
            a = p1.x
        Else
            V = False
            k = delta_Y / delta_X
            a = p1.y - (k * p1.x)
        End If

    End Sub

    Friend Function getY(ByVal x As Double) As Double
        Return k * x + a
    End Function

    Friend Function getX(ByVal y As Double) As Double
        If V Then
            Return a
        Else
            Return (y - a) / k
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for two vertical lines or for slopes within EPSILON of each other. When
    ''' exactly one line is vertical, its a gives x and the other line gives y.
    ''' </summary>
    Friend Function intersectXY(ByRef line2 As sLineEquation) As sVertexType

        Dim tempVertex As sVertexType = Nothing

        If line2.V Then
            If V Then
                Return Nothing
            Else
                Dim X As Double = line2.getX(1)
                Dim tY As Double = Me.getY(X)
                Return New sVertexType(X, tY, 0)
            End If
        End If

        If V Then
            Dim X As Double = Me.getX(1)
            Dim tY As Double = line2.getY(X)
            Return New sVertexType(X, tY, 0)
        Else

            If Math.Abs(Me.k - line2.k) < EPSILON Then
                Return Nothing
            Else
                ' Example: y=2x+1 and y=-x+4 give x=(4-1)/(2-(-1))=1, and then y=3.
                Dim X As Double = (line2.a - Me.a) / (Me.k - line2.k)
                Dim tY As Double = Me.getY(X)
                Return New sVertexType(X, tY, 0)
            End If

        End If

    End Function
End Class
