''' <summary>
''' A closed polyline filled either with a solid colour and alpha or with a texture brush supplied
''' by the owning collection. It can also draw its outline through the base polyline drawing.
''' </summary>
Public Class sHatchType
    Inherits sPolylineType

    'Fields
    Friend drawBoundary As Boolean = False
    Friend fillColor As String = "ByLayer"
    Friend fillAlpha As Integer = 255
    Friend isSolid As Boolean = True
    Friend pattern As String = "ANSI31"
    Friend textureScale As Double = 1
    Friend fixedScale As Boolean = True


    Sub New(Optional _layer As String = "0", Optional _color As String = "ByLayer")
        MyBase.New()

        layer = _layer
        color = _color

        closed = True

    End Sub

    ''' <summary>
    ''' Copies the colour and layer, adds a clone of each vertex of the given polyline, and then
    ''' forces the shape closed.
    ''' </summary>
    Sub New(ByRef poly As sPolylineType)
        MyBase.New()

        color = poly.color
        layer = poly.layer

        For Each v In poly.vertex
            Me.addVertex(v.clone)
        Next

        closed = True

    End Sub

    ''' <summary>
    ''' Draws nothing when there are no vertices. When the cached path is marked dirty, it is
    ''' rebuilt before filling.
    ''' </summary>
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef baseScale As Double) As Boolean

        Try
            If vertex.Count > 0 Then

                If cacheDirty Then render()

                If isSolid Then
                    Dim fillBrush As SolidBrush = caller.getBrushFromColor(fillColor, layer, fillAlpha)
                    surf.FillPath(fillBrush, polylinePath)
                Else
                    Dim texture As TextureBrush = caller.getTextureBrushFromAttributes(Me, baseScale)
                    surf.FillPath(texture, polylinePath)
                End If


                If drawBoundary Then
                    MyBase.draw(surf, caller, baseScale)
                End If

            End If

        Catch ex As Exception
            ' Any failure while filling rebuilds the path, and nothing more is drawn in this call.
            render()
        End Try


    End Function

    ''' <summary>
    ''' Draws only the outline and skips the fill.
    ''' </summary>
    Friend Function drawAsPolyline(ByRef surf As Graphics, caller As classEntitiesCollection, baseScale As Double) As Boolean

        MyBase.draw(surf, caller, baseScale)

    End Function

End Class
