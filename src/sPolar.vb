''' <summary>
''' Stores a distance and an angle kept internally in radians. Each get or set converts to or from
''' degrees (180 per π) or grads (200 per π).
''' </summary>
Public Class sPolar

    Public Property distance As Double

    Private _angleInRad As Double

    Sub New()

    End Sub

    Sub New(ByVal dist As Double, angleInRad As Double)

        distance = dist
        _angleInRad = angleInRad

    End Sub

    Friend Function getAngleRad()
        Return _angleInRad
    End Function
    Friend Function getAngleDeg()
        Return _angleInRad * 180 / Math.PI
    End Function
    Friend Function getAngleGrad()
        Return _angleInRad * 200 / Math.PI
    End Function

    Friend Sub setAngleRad(ByVal angle As Double)
        _angleInRad = angle
    End Sub
    ''' <summary>
    ''' Example: setAngleDeg(90) stores π/2, so getAngleGrad then returns 100.
    ''' </summary>
    Friend Sub setAngleDeg(ByVal angle As Double)
        _angleInRad = angle * Math.PI / 180
    End Sub
    Friend Sub setAngleGrad(ByVal angle As Double)
        _angleInRad = angle * Math.PI / 200
    End Sub

End Class
