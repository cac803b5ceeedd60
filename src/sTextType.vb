''' <summary>
''' A single-line text entity with an insertion point, height, rotation in degrees and alignment
''' code. draw works only when the insertion point lies on the visible surface. It moves the surface
''' origin to that point with y negated, rotates, measures the string, and shifts it left according
''' to the alignment. It then draws the text and restores the saved transform. rotateDeg turns the
''' insertion point and adjusts rotation by the same angle.
''' </summary>
Public Class sTextType
    Inherits sEntityGeneric

    Friend text As String
    Friend insertP As New sVertexType
    Friend rotation As Single
    Friend ht As Single = 1
    Friend alignment As Integer
    'constants
    Friend Const ALIGN_BOTTOM_CENTER = 10
    Friend Const ALIGN_BOTTOM_RIGHT = 11

    Sub New()
        MyBase.New("0", "ByLayer")
        text = "_text"
        rotation = 0
    End Sub

    ''' <summary>
    ''' The base is built with defaults, and then layer and color are overwritten from the
    ''' parameters. z of the insertion point keeps its initial value.
    ''' </summary>
    Sub New(_text As String, _X As Double, _Y As Double, _ht As Single, _rotation As Single, Optional _layer As String = "0", Optional _color As String = "ByLayer")
        MyBase.New("0", "ByLayer")
        text = _text
        ht = _ht
        rotation = _rotation
        layer = _layer
        color = _color
        insertP.x = _X
        insertP.y = _Y
    End Sub
    Friend Overrides Function draw(ByRef surf As System.Drawing.Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        ' Visibility is judged by the insertion point alone, so text whose anchor is off-surface
        ' is skipped even if part of it would show.
        If surf.IsVisible(CSng(insertP.x), CSng(-insertP.y)) Then
            Dim xform = surf.Transform
            Dim font = caller.getFont(ht * 1)
            surf.TranslateTransform(insertP.x, -insertP.y)
            ' The angle is negated because y is negated, so drawing-space rotation turns the
            ' opposite way on screen.
            If Not rotation = 0 Then surf.RotateTransform(-Val(rotation))
            Dim bsh As SolidBrush = caller.getBrushFromColor(color, layer, 255)
            Dim SF As System.Drawing.SizeF = surf.MeasureString(text, font, New PointF(0, 0), StringFormat.GenericTypographic)
            Dim offsetX As Single = 0
            If alignment = ALIGN_BOTTOM_CENTER Then
                ' For a measured width of 40, centre alignment gives offsetX -20 and right
                ' alignment gives -44.
                offsetX = -SF.Width / 2
            ElseIf alignment = ALIGN_BOTTOM_RIGHT Then
                offsetX = -SF.Width * 1.1
            End If
            Try
                ' DrawString places the text's top at y; with a measured height of 10 the top sits
                ' 8.15 above the insertion point and the bottom 1.85 below it.
                surf.DrawString(text, font, bsh, offsetX, -SF.Height * 0.815#)
            Catch ex As Exception

            End Try

            ' Restoring the saved transform keeps the translation and rotation from leaking into
            ' entities drawn afterwards.
            surf.Transform = xform
        End If
    End Function

    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        insertP.x += dx
        insertP.y += dy
        insertP.z += dz
    End Sub

    Friend Overrides Sub rotateDeg(angleDeg As Double)
        insertP.rotateDeg(angleDeg)
        rotation -= angleDeg
    End Sub

End Class
