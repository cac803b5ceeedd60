''' <summary>
''' A point entity at a single vertex, drawn as a small X centred on that vertex. move shifts the
''' coordinates directly, and rotateDeg delegates to the vertex. getPosition returns the same
''' instance rather than a copy, so position searches see later moves.
''' </summary>
Public Class sPointType
    Inherits sEntityGeneric
    Implements CalnotoCadExtras.searchableByPosition
    Friend position As sVertexType
    Sub New()
        MyBase.New("0", "ByLayer")
        position = New sVertexType
    End Sub

    Friend Overrides Function draw(ByRef surf As System.Drawing.Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        Try
            Dim pen = caller.getPenFromAttributes(Me, scale)
            ' Offset handed to both diagonals, so the cross runs from (-d,-d) to (d,d) around the
            ' position.
            Dim d = 0.1
            surf.DrawLine(pen, position.convert2offsetScreenPointF(d, d), position.convert2offsetScreenPointF(-d, -d))
            surf.DrawLine(pen, position.convert2offsetScreenPointF(d, -d), position.convert2offsetScreenPointF(-d, d))
        Catch ex As Exception
        End Try

    End Function
    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        position.x += dx
        position.y += dy
        position.z += dz
    End Sub

    Friend Overrides Sub rotateDeg(angleDeg As Double)
        position.rotateDeg(angleDeg)
    End Sub

    Public Function getPosition() As sVertexType Implements searchableByPosition.getPosition
        Return position
    End Function
End Class
