''' <summary>
''' The host's part. With an input and an output file it runs the batch; otherwise it opens the
''' preview window, and with a file named it imports, triangulates and flips that section there.
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal args() As String)
        If args.Length >= 2 Then
            Dim connector As New TriangulatorConnector(args(0), args(1))
            connector.tri()
        Else
            Application.Run(New previewForm)
        End If
    End Sub

End Module

Class previewForm
    Inherits Form

    Private drState As New classdrawingUI(New classProject("preview"), "preview")

    Public Sub New()
        Text = "Section preview (right-click for commands, L for layers)"
        ClientSize = New Size(900, 600)
        KeyPreview = True
        Dim picBox As New PictureBox With {.Dock = DockStyle.Fill, .BackColor = Color.Black}
        Controls.Add(picBox)
        drState.init(picBox)
        drState.initKeyHandlers(Me)
        AddHandler KeyUp, Sub(sender, e) If e.KeyCode = Keys.L Then drState.toggleLayerPanel()
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        Dim fileName As String = TriangulatorConnector.GetImportFilenameFromCommandLine()
        If fileName Is Nothing Then Return
        drState.CLI.dispatcher("impdeep """ + fileName + """ --nodialog")
        drState.CLI.dispatcher("tria")
        drState.CLI.dispatcher("flip")
    End Sub

End Class
