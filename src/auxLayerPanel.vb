''' <summary>
''' Builds a left-docked, scrollable panel with one checkbox per layer in the given collection, and
''' uses those boxes to switch layers between visible and hidden. The constructor creates the boxes
''' and sets each from the layer's current state. Each box's text is the layer name, and layerToggle
''' and getLayerVisibility use that text as the key into the stored collection, so every layer must
''' be stored under its own name. A toggle repaints the parent so the drawing shows the change.
''' </summary>
Public Class auxLayerPanel : Implements IDisposable
    Private layersPanel As FlowLayoutPanel
    Private layersCol As Collection
    Public Sub New(ByVal parentObject As Object,
                   ByVal layerCollection As Collection,
                   Optional ByVal loc_X As Integer = 0, Optional ByVal loc_Y As Integer = 0,
                   Optional ByVal width As Integer = 220, Optional ByVal height As Integer = 400)
        Dim loc_width As Integer = width
        If IsNothing(Me.layersPanel) Then
            Me.layersPanel = New FlowLayoutPanel()
            Me.layersCol = layerCollection
            Me.layersPanel.BackColor = Color.DarkGray
            Me.layersPanel.Location = New Point(loc_X, loc_Y)
            Me.layersPanel.Height = height
            ' The panel is 30 pixels wider than the checkboxes, so with the default width the
            ' boxes are 220 and the panel 250.
            Me.layersPanel.Width = loc_width + 30
            Me.layersPanel.FlowDirection = FlowDirection.TopDown
            Me.layersPanel.Padding = New Padding(2, 0, 2, 0)
            Me.layersPanel.AutoScroll = True
            Me.layersPanel.WrapContents = False

            Me.layersPanel.Dock = DockStyle.Left
            Me.layersPanel.Parent = parentObject

            Dim cb As CheckBox
            For Each l As sLayerClass In layerCollection
                cb = New CheckBox
                cb.Padding = New Padding(2, 0, 2, 0)
                cb.Width = loc_width
                cb.BackColor = l.getColor

                'Counting the perceived luminance - sometimes called luma (30% red, 59% green, 11% blue)
                Dim lumin As Double = 1 - (0.299 * cb.BackColor.R + 0.587 * cb.BackColor.G + 0.114 * cb.BackColor.B) / 255
                ' lumin is one minus the luma, so dark backgrounds give high values: pure blue
                ' (0,0,255) gives 1 − 0.114 = 0.886, which is above 0.5, so the text turns white,
                ' while yellow (255,255,0) gives about 0.114 and keeps the default text color.
                If lumin > 0.5 Then cb.ForeColor = Color.White

                cb.Text = l.name
                ' A box starts checked only when its layer is on and not frozen.
                cb.Checked = getLayerVisibility(l.name)
                layersPanel.Controls.Add(cb)
                AddHandler cb.CheckedChanged, AddressOf layerToggle
                AddHandler cb.MouseEnter, AddressOf layerPanelFocus 'gia na stamāta to episodio LOST FOCUS os to control toy parent
            Next
            layersPanel.Controls.Add(New CheckBox)
            Me.layersPanel.Visible = True
        Else
            Me.layersPanel.Dispose()
            Me.layersPanel = Nothing
        End If

    End Sub
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Me.layersPanel.Dispose()
        Me.layersPanel = Nothing

    End Sub

    Public Sub layerPanelFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.layersPanel.Focus()
    End Sub
    Public Sub layerToggle(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cb As CheckBox = sender
        ' Looking up a name that is not a key in the collection raises an error.
        Dim tempLayer As sLayerClass = Me.layersCol(cb.Text)
        ' A visible layer (on and not frozen) becomes off and frozen, and every other combination
        ' becomes on and unfrozen.
        If tempLayer.isLayerON And Not tempLayer.isLayerFrozen Then
            tempLayer.isLayerON = False
            tempLayer.isLayerFrozen = True
        Else
            tempLayer.isLayerON = True
            tempLayer.isLayerFrozen = False
        End If
        Me.layersPanel.Parent.Refresh()
    End Sub
    Private Function getLayerVisibility(ByVal name As String) As Boolean
        Dim tempLayer As sLayerClass = Me.layersCol(name)
        Dim flag As Boolean = False
        If tempLayer.isLayerON And Not tempLayer.isLayerFrozen Then flag = True
        Return flag
    End Function
End Class
