' Describes a rectangular viewport by a lower-left origin, width and height in drawing units, and
' draws it on a GDI+ surface with y negated, optionally filled and labelled. Its size can be set
' from two corners or from a corner and a size. getScale finds the factor that fits it into a
' pixel area. position is kept apart from origin, and move changes only position.
Imports System.Drawing.Drawing2D

Public Class sViewport
    Inherits sEntityGeneric

    Public Property name As String
    Public Property origin As New sVertexType
    Public Property position As New sVertexType
    Public Property width As Double
    Public Property height As Double
    Public Property scale As Double = 1
    Public Property rotation As Double
    Public Property displayFilled As Boolean = False
    Public Property exportableAsLayout As Boolean = False
    Public Property displayName As Boolean = False

    Sub New(ByVal vPortName As String)

        MyBase.New("0", "ByLayer")

        name = vPortName

    End Sub

    Sub New(ByVal vPortName As String, ByVal Xpos As Double, ByVal Ypos As Double, _
            ByVal vPortWidth As Double, ByVal vPortHeight As Double)

        MyBase.New("0", "ByLayer")

        name = vPortName
        position.x = Xpos
        position.y = Ypos
        width = vPortWidth
        height = vPortHeight

    End Sub

    Public Function getRatio() As Double
        Return height / width
    End Function

    ''' <summary>
    ''' A missing pixelHeight is derived from the aspect ratio. The smaller factor is returned so
    ''' the whole viewport fits. Example: 200 by 100 into 800 by 300 pixels gives factors 4 and 3,
    ''' so the result is 3.
    ''' </summary>
    Public Function getScale(pixelWidth As Integer, Optional pixelHeight As Integer = 0) As Double

        If pixelHeight = 0 Then
            pixelHeight = pixelWidth * getRatio()
        End If

        Dim scaleX As Double = pixelWidth / width
        Dim scaleY As Double = pixelHeight / height

        If scaleX < scaleY Then
            Return scaleX
        Else
            Return scaleY
        End If

    End Function

    ''' <summary>
    ''' Screen y grows downward, so the top is -origin.y - height. For example, origin (10,20) with
    ''' height 5 spans y -25 to -20.
    ''' </summary>
    Public Function getDrawRectF() As RectangleF

        Return New RectangleF(origin.x, -origin.y - height, width, height)

    End Function

    ''' <summary>
    ''' Accepts any two opposite corners and normalizes them to a lower-left origin and a positive
    ''' size.
    ''' </summary>
    Public Sub setViewportByPoints(p1 As sVertexType, p2 As sVertexType)

        origin.x = Math.Min(p1.x, p2.x)
        origin.y = Math.Min(p1.y, p2.y)
        width = Math.Abs(p2.x - p1.x)
        height = Math.Abs(p2.y - p1.y)

    End Sub

    Public Sub setViewportByPointAndSize(ByRef p1 As sVertexType, Width As Double, Height As Double)

        origin.x = p1.x
        origin.y = p1.y
        Me.width = Width
        Me.height = Height

    End Sub

    Friend Overrides Function draw(ByRef surf As System.Drawing.Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean

        If displayFilled Then

            ' Alpha 30 keeps the fill translucent beneath the outline.
            Dim myBrush As SolidBrush = caller.getBrushFromColor(color, layer, 30)
            surf.FillRectangles(myBrush, {getDrawRectF()})

        End If

        Dim myPen As Pen = caller.getPenFromAttributes(Me, scale)

        surf.DrawRectangles(myPen, {getDrawRectF()})

        If displayName Then

            Dim tempMatrix As Matrix = surf.Transform
            ' Dividing by scale keeps the font size and the label offset constant on screen as the
            ' zoom changes.
            Dim textFont As Font = caller.getFont(CSng(12 / scale))

            surf.TranslateTransform(0, -1)

            Dim textBrush As SolidBrush = caller.getBrushFromColor(color, layer, 255)

            Try
                ' Drawing failures are swallowed, so the saved transform is still restored.
                surf.DrawString(name, textFont, textBrush, CSng(origin.x), CSng(-origin.y - (18 / scale)))
            Catch ex As Exception
            End Try

            surf.Transform = tempMatrix

        End If

    End Function

    Friend Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)

        position.x += dx
        position.y += dy
        position.z += dz

    End Sub

End Class
