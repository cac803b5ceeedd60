' Connects a PictureBox to a project. It turns mouse, wheel and key events into pan and zoom
' changes on a screen-to-drawing transform, forwards clicks to a command interpreter, and repaints
' the project through that transform. init must run with the PictureBox before events arrive,
' since handlers use picBoxRef and the stored window size. initKeyHandlers separately wires
' form-level key events. delta_transform keeps the offset captured at mouse-down so a drag pans
' relative to its start. The project's prState.flag_onPan is set on mouse-down and cleared on
' mouse-up, and every zoom path copies the new scale into prState.textscale.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public MustInherit Class baseclassDrawingUI
    ''' <summary>
    ''' Milliseconds allowed between two mouse-ups for the second to count as a double click.
    ''' </summary>
    Public Const DOUBLE_CLICK_INTERVAL As Long = 400
    Public name As String
    Public parentProject As baseClassProject
    ''' <summary>
    ''' A drawing point (X, Y) appears at screen (X*scale + dx, dy - Y*scale); translateScreenCoord
    ''' inverts this, ignoring rot.
    ''' </summary>
    Public draw_transform As New sTransform
    Public delta_transform As New sTransform
    ''' <summary>
    ''' Starts at Date's default value, so the first click is never treated as a double click.
    ''' </summary>
    Public last_button_time As Date

    Public startX As Integer
    Public startY As Integer
    Public pointer As New sPointerType

    Public w_width As Integer
    Public w_height As Integer
    Public picBoxRef As PictureBox
    Public contextMenuMan As classContextMenuManager

    Public layersPanel As auxLayerPanel
    Public gotFocus = False
    'aux vars for zoom with keys
    Public flagKeyDownCTRL As Boolean = False
    Public flagAllowPan As Boolean = True
    Public flagAllowZoom As Boolean = True

    Public CLI As baseClassCLI

    Public Sub New()

    End Sub

    Public Sub New(ByVal pr As baseClassProject, ByVal _name As String)
        parentProject = pr
        name = _name
        CLI = New baseClassCLI(pr, Me)

    End Sub

    ''' <summary>
    ''' All three steps use Append, so a drawing point is rotated about the pointer's screen
    ''' position, then scaled, then offset. The extra paint uses the same transform and runs after
    ''' the project, so command helpers appear on top.
    ''' </summary>
    Public Sub drawing_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim matrix = New Matrix()
        matrix.RotateAt(draw_transform.rot, New Point(pointer.screenX, pointer.screenY), MatrixOrder.Append)

        matrix.Scale(draw_transform.scale, draw_transform.scale, MatrixOrder.Append)
        matrix.Translate(draw_transform.dx, draw_transform.dy, MatrixOrder.Append)

        e.Graphics.Transform = matrix
        parentProject.draw(e.Graphics)
        Me.drawing_ExtraPaint(e.Graphics)
    End Sub


    Private Sub drawing_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        w_height = Me.picBoxRef.Height
        w_width = Me.picBoxRef.Width
    End Sub

    ''' <summary>
    ''' Snapshots the click position and the current offset for drag panning. The middle button, or
    ''' the left button with Ctrl held as tracked by the key handlers, enters pan mode.
    ''' </summary>
    Public Sub drawing_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        startX = e.X
        startY = e.Y
        delta_transform.dx = draw_transform.dx
        delta_transform.dy = draw_transform.dy
        If e.Button = Windows.Forms.MouseButtons.Middle Or (e.Button = Windows.Forms.MouseButtons.Left And flagKeyDownCTRL) Then
            parentProject.prState.flag_onPan = True
        End If
    End Sub

    Private isDoubleclick As Boolean

    ''' <summary>
    ''' Ends any pan and repaints. The time since the previous mouse-up decides double-click status.
    ''' last_button_time is written after clickManager, so the next click is measured against this
    ''' one.
    ''' </summary>
    Public Sub drawing_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If parentProject.prState.flag_onPan Then
            parentProject.prState.flag_onPan = False
            updateView()
        End If
        isDoubleclick = False
        Dim deltaTime As TimeSpan = Now.Subtract(Me.last_button_time)

        If deltaTime.TotalMilliseconds < baseclassDrawingUI.DOUBLE_CLICK_INTERVAL Then
            isDoubleclick = True
        End If


        ' A True result from the command interpreter means something changed and a repaint is
        ' needed.
        If CLI.clickManager(sender, e, Me, isDoubleclick) Then
            Me.updateView()
        End If


        last_button_time = Now
    End Sub

    ''' <summary>
    ''' Focuses the picture box so key events reach it. The pointer coordinates are updated first so
    ''' that the command interpreter and the extra actions read the current position.
    ''' </summary>
    Public Sub drawing_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Me.picBoxRef.Focus()
        pointer.setCoordsByMouse(e, draw_transform)

        Dim redraw As Boolean = False

        If CLI.inCommand Then redraw = True

        If parentProject.prState.flag_onPan And flagAllowPan Then
            ' Offset equals the offset at mouse-down plus the mouse travel. Example: dx 100 at the
            ' press, startX 50, e.X 80 gives dx 130.
            draw_transform.dx = delta_transform.dx + e.X - startX
            draw_transform.dy = delta_transform.dy + e.Y - startY
            redraw = True
        End If

        ' VB's Or evaluates both sides, so the extra action hook runs on every move even when a
        ' repaint is already due.
        redraw = redraw Or drawing_ExtraActions_MouseMove(sender, e)

        updateStatusBar(sender, e)
        If redraw Then updateView()
    End Sub

    Public Sub drawing_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.picBoxRef.Focus()
        gotFocus = True

    End Sub


    ''' <summary>
    ''' Zooms about the cursor. dx*f - (x*f - x) equals x - f*(x - dx), which keeps the drawing
    ''' point under the cursor fixed. Example: f 1.2, dx 0, x 100 gives dx -20. A zero delta changes
    ''' nothing but still repaints.
    ''' </summary>
    Public Sub drawing_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Not flagAllowZoom Then Exit Sub
        If e.Delta > 0 Then
            draw_transform.scale *= 1.2
            draw_transform.dx = draw_transform.dx * 1.2 - (e.X * 1.2 - e.X)
            draw_transform.dy = draw_transform.dy * 1.2 - (e.Y * 1.2 - e.Y)
        ElseIf e.Delta < 0 Then
            draw_transform.scale *= 0.8
            draw_transform.dx = draw_transform.dx * 0.8 - (e.X * 0.8 - e.X)
            draw_transform.dy = draw_transform.dy * 0.8 - (e.Y * 0.8 - e.Y)
        End If

        parentProject.prState.textscale = draw_transform.scale

        pointer.setCoordsByMouse(e, draw_transform)
        updateView()
    End Sub

    ''' <summary>
    ''' Only checks focus; no character currently triggers an action.
    ''' </summary>
    Private Sub drawingForm_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Not gotFocus Then
            Exit Sub
        End If
        If Not Char.IsControl(e.KeyChar) Then
        End If
    End Sub

    ''' <summary>
    ''' Ctrl state is refreshed from the released key's modifiers. Keyboard zoom multiplies dx and
    ''' dy by the same factor as the scale, so it zooms about the top-left screen corner rather than
    ''' the cursor.
    ''' </summary>
    Private Sub drawingForm_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If Not gotFocus Then
            Exit Sub
        End If
        flagKeyDownCTRL = e.Control


        Dim deltaPan As Double = 5

        Select Case e.KeyCode
            Case Windows.Forms.Keys.Space
                updateView()
            Case Windows.Forms.Keys.Subtract, Windows.Forms.Keys.OemMinus
                draw_transform.scale *= 0.8
                draw_transform.dx *= 0.8
                draw_transform.dy *= 0.8

                parentProject.prState.textscale = draw_transform.scale


                updateView()
            Case Windows.Forms.Keys.Add, Windows.Forms.Keys.Oemplus
                draw_transform.scale *= 1.2
                draw_transform.dx *= 1.2
                draw_transform.dy *= 1.2

                parentProject.prState.textscale = draw_transform.scale

                updateView()

            Case Windows.Forms.Keys.Left
                ' deltaPan times scale is the pixel length of 5 drawing units, so each arrow press
                ' pans the same drawing distance at any zoom.
                draw_transform.dx += deltaPan * draw_transform.scale
                updateView()
            Case Windows.Forms.Keys.Right
                draw_transform.dx -= deltaPan * draw_transform.scale
                updateView()
            Case Windows.Forms.Keys.Up
                draw_transform.dy += deltaPan * draw_transform.scale
                updateView()
            Case Windows.Forms.Keys.Down
                draw_transform.dy -= deltaPan * draw_transform.scale
                updateView()
        End Select
    End Sub


    Private Sub drawing_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        gotFocus = False

    End Sub
    ''' <summary>
    ''' Records Ctrl so that drawing_MouseDown can recognise a Ctrl+left-button pan.
    ''' </summary>
    Private Sub drawing_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        If e.Control Then
            flagKeyDownCTRL = True
        Else
            flagKeyDownCTRL = False
        End If
    End Sub

    ''' <summary>
    ''' Inverse of the paint transform without rotation. Example: scale 2, dx 10, dy 300 maps pixel
    ''' (30, 100) to (10, 100).
    ''' </summary>
    Public Function translateScreenCoord(ByVal x As Integer, ByVal y As Integer) As Drawing.PointF
        Dim p As New Drawing.PointF
        p.X = (x - draw_transform.dx) / draw_transform.scale
        p.Y = -(y - draw_transform.dy) / draw_transform.scale
        Return p
    End Function

    ''' <summary>
    ''' The first call opens a 220-pixel-wide layer panel along the left edge at full client height;
    ''' the next call disposes it.
    ''' </summary>
    Public Sub toggleLayerPanel()
        If IsNothing(layersPanel) Then
            layersPanel = New auxLayerPanel(picBoxRef, parentProject.entities.layers, 0, 0, 220, picBoxRef.ClientSize.Height)
        Else
            layersPanel.Dispose()
            layersPanel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Invalidate only queues a repaint; any error, such as picBoxRef not yet being set, is
    ''' ignored.
    ''' </summary>
    Public Sub updateView()
        On Error Resume Next
        picBoxRef.Invalidate()
    End Sub
    Public Sub initCommand(ByVal cmd As Int64)
        CLI.initCommand(cmd)
    End Sub
    Public Sub initCommandVerbose(ByVal cmd As String)
        CLI.dispatcher(cmd)
    End Sub


    ''' <summary>
    ''' Zooms to an extend  
    ''' </summary>
    ''' <param name="padding">An extra padding in drawibg units (may be scaled to -screen pixels)</param> 
    ''' <remarks></remarks>
    Public Sub zoomToDrawingExtends(Optional ByVal padding As Double = 0)
        Try
            zoomToExtend(parentProject.getDrawingBoundBox, padding)
            updateView()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Zooms to an extend  
    ''' </summary>
    ''' <param name="extend">The drawing extends</param> 
    ''' <param name="padding">An extra padding in drawibg units (may be scaled to -screen pixels)</param>
    ''' <remarks></remarks>
    Public Sub zoomToExtend(ByVal extend As RectangleF, Optional ByVal padding As Double = 0)
        ' Zero width or height, such as a single point or a horizontal line, leaves the view
        ' unchanged.
        If IsNothing(extend) Or (extend.Width = 0 Or extend.Height = 0) Then
            Exit Sub
        End If

        Dim w_ = extend.Width
        Dim h_ = extend.Height

        ' The smaller ratio is chosen so that both dimensions fit. Example: window 800x600, extent
        ' 400x100, no padding gives 2 and 6, so the scale is 2.
        Dim scale_w = w_width / (w_ + padding)
        Dim scale_h = w_height / (h_ + padding)
        Dim pad_x As Double = 0
        Dim pad_y As Double = 0

        If scale_w < scale_h Then
            draw_transform.scale = scale_w
        Else
            draw_transform.scale = scale_h
        End If

        ' Half of the leftover visible space centres the extent. In the example above, pad_x =
        ' (400 - 400) / 2 = 0 and pad_y = (300 - 100) / 2 = 100 drawing units.
        pad_x = ((w_width + padding) / draw_transform.scale - w_) / 2
        pad_y = ((w_height + padding) / draw_transform.scale - h_) / 2

        ' Places extent.X - pad_x at the left edge. dy puts extent.Y - pad_y at screen row
        ' w_height, the bottom, because Y is flipped.
        draw_transform.dx = -1 * (extend.X - pad_x) * draw_transform.scale
        draw_transform.dy = (extend.Y - pad_y) * draw_transform.scale + w_height

        parentProject.prState.textscale = draw_transform.scale
    End Sub

    ''' <summary>
    ''' Hook for subclasses; returning True requests a repaint after the mouse move.
    ''' </summary>
    Public Overridable Function drawing_ExtraActions_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Return False
    End Function

    ''' <summary>
    ''' Wires the picture box events, captures its size and resets the scale to 1; the dx and dy
    ''' offsets are kept.
    ''' </summary>
    Public Overridable Sub init(ByVal picBox As PictureBox)
        Me.picBoxRef = picBox
        AddHandler picBox.MouseDown, AddressOf drawing_MouseDown
        AddHandler picBox.MouseMove, AddressOf drawing_MouseMove
        AddHandler picBox.MouseWheel, AddressOf drawing_MouseWheel
        AddHandler picBox.MouseUp, AddressOf drawing_MouseUp
        AddHandler picBox.Resize, AddressOf drawing_Resize
        AddHandler picBox.MouseEnter, AddressOf drawing_MouseEnter
        AddHandler picBox.Paint, AddressOf drawing_Paint
        AddHandler picBox.MouseEnter, AddressOf drawing_MouseEnter
        AddHandler picBox.MouseLeave, AddressOf drawing_MouseLeave
        AddHandler picBox.PreviewKeyDown, AddressOf drawing_PreviewKeyDown

        w_height = Me.picBoxRef.Height
        w_width = Me.picBoxRef.Width

        draw_transform.scale = 1.0
    End Sub
    Public Overridable Sub initKeyHandlers(ByVal frm As Form)
        AddHandler frm.KeyUp, AddressOf drawingForm_KeyUp
        AddHandler frm.KeyPress, AddressOf drawingForm_KeyPress
    End Sub
    ''' <summary>
    ''' Does nothing when no manager is set; otherwise shows the menu at the current screen mouse
    ''' position.
    ''' </summary>
    Public Overridable Sub contextMenuShow()
        If IsNothing(contextMenuMan) Then Return
        contextMenuMan.showContextMenu(Control.MousePosition, True)
    End Sub


    ''' <summary>
    ''' The base version reacts only to "COMMAND", which does nothing, and beeps for anything else;
    ''' overrides supply real handling.
    ''' </summary>
    Public Overridable Sub contextMenuHandler()
        'menu handler 

        Select Case contextMenuMan.getMenuCommand
            Case "COMMAND"

            Case Else
                Beep()
        End Select
    End Sub

    Public Overridable Sub drawing_ExtraPaint(ByVal surf As System.Drawing.Graphics)
        CLI.drawAuxObjects(surf)
    End Sub

    ''' <summary>
    ''' Hook called on every mouse move, after the pointer and pan state are updated.
    ''' </summary>
    Public Overridable Sub updateStatusBar(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    End Sub

End Class
