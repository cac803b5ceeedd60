''' <summary>
''' Places a named block's entity collection at a position, rotation and scale. It draws the block
''' by changing the Graphics transform for the duration of the call and then restoring the saved
''' matrix, so entities drawn later are unaffected.
''' </summary>
Public Class sBlockReference
    Inherits sEntityGeneric

    Friend blockName As String
    Friend position As New sVertexType(0, 0, 0)
    Friend scale As New sVertexType(1, 1, 1)
    Friend rotation As Double = 0

    Sub New()

        MyBase.New("0", "ByLayer")
    End Sub

    ''' <summary>
    ''' With GDI+'s default prepend order, the block geometry is scaled first, then rotated, then
    ''' moved to position. y and the angle are negated because screen y grows downward. The block
    ''' takes this reference's layer before it is drawn.
    ''' </summary>
    Public Sub draw(ByVal surf As Graphics, ByVal state As classDisplayState, ByVal block As classEntitiesCollection)

        'move saved transformation
        Dim originalMatrix As System.Drawing.Drawing2D.Matrix = surf.Transform

        surf.TranslateTransform(position.x, -position.y)
        surf.RotateTransform(-rotation)
        surf.ScaleTransform(scale.x, scale.y)

        block.blockLayer = layer
        block.drawGDI(surf, state)

        surf.Transform = originalMatrix

    End Sub

    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)

        position.x += dx
        position.y += dy
        position.z += dz

    End Sub

    ''' <summary>
    ''' Turns the insertion point through the position's own rotation and subtracts the angle from
    ''' the stored rotation.
    ''' </summary>
    Friend Overrides Sub rotateDeg(angleDeg As Double)

        position.rotateDeg(angleDeg)
        rotation -= angleDeg

    End Sub

    ''' <summary>
    ''' Fills a rectangle given in block-local coordinates, with y flipped so it spans -y-height to
    ''' -y. The Double arguments are converted to Integer when the Rectangle is built.
    ''' </summary>
    Public Sub clearBack(ByVal surf As Graphics, _
                         ByVal brush As SolidBrush, _
                         ByVal x As Double, _
                         ByVal y As Double, _
                         ByVal width As Double, _
                         ByVal height As Double)

        'move saved transformation
        Dim originalMatrix As System.Drawing.Drawing2D.Matrix = surf.Transform

        surf.TranslateTransform(position.x, -position.y)
        surf.RotateTransform(-rotation)
        surf.ScaleTransform(scale.x, scale.y)

        surf.FillRectangle(brush, New Rectangle(x, -y - height, width, height))

        surf.Transform = originalMatrix

    End Sub

End Class
