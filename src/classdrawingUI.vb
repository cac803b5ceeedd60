''' <summary>
''' The triangulator's canvas. Its command line is a classCLI, and its right-click menu offers the
''' same commands.
''' </summary>
Public Class classdrawingUI
    Inherits baseclassDrawingUI

    Public Sub New(ByVal pr As classProject, ByVal _name As String)
        MyBase.New(pr, _name)
        CLI = New classCLI(pr, Me)
    End Sub

    ''' <summary>
    ''' Each menu item's label is the command that it runs; import and export show their file
    ''' dialogs.
    ''' </summary>
    Public Overrides Sub init(ByVal picBox As PictureBox)
        MyBase.init(picBox)
        contextMenuMan = New classContextMenuManager
        contextMenuMan.initContextMenu(AddressOf contextMenuHandler, {
            {"Import section...", "impdeep", "", ""},
            {"Triangulate", "tria", "", ""},
            {"Flip edges", "flip", "", ""},
            {"Export triangles...", "exptri", "", ""}})
    End Sub

    Public Overrides Sub contextMenuHandler()
        CLI.dispatcher(contextMenuMan.getMenuCommand)
    End Sub

End Class
