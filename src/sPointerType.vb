''' <summary>
''' Tracks the pointer in screen pixels and in drawing units, plus an optional snap point. It draws
''' the cursor widget and the snap marker on a surface that already carries the drawing transform.
''' setCoordsByMouse must run before draw, because draw divides its pixel sizes by the stored
''' transform's scale to keep markers a fixed on-screen size at any zoom. setSnapPoint decides
''' whether a marker appears, and snapType picks its shape. Y is stored pointing upward and negated
''' when drawn.
''' </summary>
Public Class sPointerType
    Public screenX As Integer
    Public screenY As Integer
    Public X As Double
    Public Y As Double
    Private mouseArgs As System.Windows.Forms.MouseEventArgs
    ''' <summary>
    ''' Replaced by each setCoordsByMouse call; draw divides by its scale.
    ''' </summary>
    Private transform As New sTransform

    Structure sPointerWidget
        Const OFF = 0
        Const NORMAL = 1
        Const CROSS = 2
        Const PICKBOX = 3
    End Structure

    ''' <summary>
    ''' In draw, only ENDPOINT, POINT and INCLINOMETER produce a marker; the other codes draw
    ''' nothing.
    ''' </summary>
    Structure sSnapType
        Const OFF = 0
        Const POINT = 1
        Const ENDPOINT = 3
        Const PERPENTICULAR = 4
        Const NEAREST = 5
        Const ALL = 100
        Const TOPOPOINT = 101
        Const INCLINOMETER = 102
        Const SNAPTABLE = 255

    End Structure

    Enum POINTER_TYPE
        cursor = sPointerWidget.NORMAL
    End Enum

    Enum POINTER_SNAP_TYPE
        free = sSnapType.OFF
    End Enum

    ''' <summary>
    ''' Uses the same formula as translateScreenCoord, so rotation is not taken into account.
    ''' </summary>
    Public Sub setCoordsByMouse(ByVal e As System.Windows.Forms.MouseEventArgs, ByRef draw_transform As sTransform)
        mouseArgs = e
        screenX = e.X
        screenY = e.Y
        transform = draw_transform
        X = (screenX - draw_transform.dx) / draw_transform.scale
        Y = -(screenY - draw_transform.dy) / draw_transform.scale
    End Sub

    Public snapped As Boolean
    Public snapX As Double
    ''' <summary>
    ''' Passing Nothing clears snapped but leaves the previous snapX and snapY in place.
    ''' </summary>
    Public Sub setSnapPoint(ByVal pt As sVertexType)
        If Not IsNothing(pt) Then
            snapped = True
            snapX = pt.x
            snapY = pt.y
        Else
            snapped = False
        End If
    End Sub
    Public snapY As Double
    Public snapType As Integer

    Public pointerType As Integer


    ''' <summary>
    ''' Draws the widget first, then the snap marker on top; OFF and NORMAL pointer types draw no
    ''' widget.
    ''' </summary>
    Public Sub draw(ByVal surf As Drawing.Graphics)

        Select Case Me.pointerType

            Case sPointerWidget.CROSS
                ' A pen width of 0 makes GDI+ draw one-pixel lines whatever the transform. Each
                ' arm reaches 50 pixels from the pointer.
                Dim pen As New System.Drawing.Pen(Drawing.Brushes.Wheat, 0)
                Dim size As Double = (50 / transform.scale)
                surf.DrawLine(pen, New System.Drawing.PointF(Me.X - size, -Me.Y), New System.Drawing.PointF(Me.X + size, -Me.Y))
                surf.DrawLine(pen, New System.Drawing.PointF(X, -Me.Y - size), New System.Drawing.PointF(X, -Me.Y + size))
                pen.Dispose()

            Case sPointerWidget.PICKBOX
                ' Draws a 17-pixel square with a one-pixel outline, centred on the pointer.
                Dim pen As New System.Drawing.Pen(Drawing.Brushes.Cyan, 1 / transform.scale)
                Dim size As Double = (17 / transform.scale)
                surf.DrawRectangles(pen, New Drawing.RectangleF() {New Drawing.RectangleF(Me.X - size / 2, -Me.Y - size / 2, size, size)})
                pen.Dispose()
        End Select


        If Not Me.snapped Then Exit Sub


        Select Case Me.snapType

            Case sSnapType.OFF
                Exit Sub

            Case sSnapType.ENDPOINT
                ' Draws a 15-pixel square with a two-pixel outline, centred on the snap point.
                Dim pen As New Drawing.Pen(Drawing.Brushes.Blue, 2 / transform.scale)
                Dim size As Double = (15 / transform.scale)
                Try
                    surf.DrawRectangles(pen, New Drawing.RectangleF() {New Drawing.RectangleF(snapX - size / 2, -snapY - size / 2, size, size)})
                Catch ex As Exception
                End Try
                pen.Dispose()

            Case sSnapType.POINT
                Dim pen As New Drawing.Pen(Drawing.Brushes.Blue, 2 / transform.scale)
                ' Draws a circle with a 5-pixel radius.
                Dim size As Double = (5 / transform.scale)
                Try
                    surf.DrawEllipse(pen, New Drawing.RectangleF(snapX - size, -snapY - size, 2 * size, 2 * size))
                Catch ex As Exception

                End Try
                pen.Dispose()

            Case sSnapType.INCLINOMETER
                Dim pen As New Drawing.Pen(Drawing.Brushes.Blue, 2 / transform.scale)
                Try
                    ' Draws two concentric circles with radii of 2 and 2.5 pixels.
                    surf.DrawEllipse(pen, New Drawing.RectangleF(snapX - 2 / transform.scale, -snapY - 2 / transform.scale, 4 / transform.scale, 4 / transform.scale))
                    surf.DrawEllipse(pen, New Drawing.RectangleF(snapX - 2.5 / transform.scale, -snapY - 2.5 / transform.scale, 5 / transform.scale, 5 / transform.scale))
                Catch ex As Exception

                End Try
                pen.Dispose()

        End Select
    End Sub

End Class
