''' <summary>
''' Holds offsets, a rotation and scale factors, and starts as the identity with scale 1, no
''' rotation and zero offsets.
''' </summary>
Public Class sTransform

    Private _scale As Double
    ''' <summary>
    ''' Setting scale overwrites all three axis scales. Setting an axis afterwards leaves scale
    ''' unchanged.
    ''' </summary>
    Public Overloads Property scale As Double
        Get
            Return Me._scale
        End Get
        Set(ByVal Val As Double)
            Me._scale = Val
            Me._scaleX = Val
            Me._scaleY = Val
            Me._scaleZ = Val
        End Set
    End Property

    Public Property dx As Double
    Public Property dy As Double
    Public Property dz As Double
    Public Property rot As Double

    Public Property scaleX As Double
    Public Property scaleY As Double
    Public Property scaleZ As Double


    Sub New()
        scale = 1
        rot = 0

        dx = 0
        dy = 0

    End Sub

End Class
