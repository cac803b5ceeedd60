' Builds a right-click ContextMenuStrip from a string table and reports clicks through a callback
' plus a command string that is cleared when read. initContextMenu must run first. It creates the
' items, stores each item's default state in a menuItemTag, and indexes the items by command so
' getMenuItem can adjust them.
Option Explicit On
Imports System.Windows.Forms
Imports System.Drawing
Public Class classContextMenuManager
    Dim contextMenu As ContextMenuStrip
    Dim contextMenuItems(,) As String
    Dim callbackAction As Action
    Dim menuCommand As String
    Dim itemDictionary As New Dictionary(Of String, ToolStripMenuItem)

    ''' <summary>
    ''' Each row needs at least four columns. Column 0 is the shown text and column 1 is the click
    ''' command and lookup key. Column 2 equal to "OFF" hides the item and column 3 equal to
    ''' "DISABLED" disables it; any other value leaves it shown or enabled. A repeated column 1
    ''' value makes Dictionary.Add throw.
    ''' </summary>
    Friend Sub initContextMenu(callback As Action, _contextMenuItems As String(,))
        contextMenu = New ContextMenuStrip
        callbackAction = callback
        contextMenuItems = _contextMenuItems
        contextMenu.Items.Clear()
        itemDictionary.Clear()
        For i = 0 To contextMenuItems.GetLength(0) - 1
            Dim mname As String = contextMenuItems(i, 0)
            Dim mlabel As String = contextMenuItems(i, 1)
            Dim visible As Boolean = Not (contextMenuItems(i, 2) = "OFF")
            Dim enabled As Boolean = Not (contextMenuItems(i, 3) = "DISABLED")
            Dim newMenuItem As New ToolStripMenuItem(contextMenuItems(i, 0), Nothing, AddressOf contextMenuItem_click) With {
                .Tag = New menuItemTag(mname) With {
                    .commandTag = mlabel,
                    .visible = visible,
                    .enabled = enabled
                }
            }
            contextMenu.Items.Add(newMenuItem)
            itemDictionary.Add(contextMenuItems(i, 1), newMenuItem)
        Next
        resetContextMenu()
    End Sub

    ''' <summary>
    ''' Restores every item to the defaults kept in its tag, undoing changes made through
    ''' getMenuItem.
    ''' </summary>
    Friend Sub resetContextMenu()
        For Each item As ToolStripMenuItem In contextMenu.Items
            Dim tag As menuItemTag = item.Tag
            item.Visible = tag.visible
            item.Enabled = tag.enabled
        Next
    End Sub

    Friend Sub showContextMenu(mousePos As Point, Optional reset As Boolean = False)
        contextMenu.Show(mousePos)
        If reset Then resetContextMenu()
    End Sub

    ''' <summary>
    ''' An unknown or null name makes the indexer throw, and the catch turns that into Nothing.
    ''' </summary>
    Public Function getMenuItem(name As String) As ToolStripMenuItem
        Try
            Return itemDictionary(name)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The command is stored before the callback runs so the callback can read it with
    ''' getMenuCommand.
    ''' </summary>
    Public Sub contextMenuItem_click(sender As Object, e As EventArgs)
        Dim clickitem As ToolStripMenuItem = sender
        menuCommand = CType(clickitem.Tag, menuItemTag).commandTag
        callbackAction.Invoke()
    End Sub

    ''' <summary>
    ''' Returns each clicked command once and then empties the field; before any click the field is
    ''' still Nothing.
    ''' </summary>
    Public Function getMenuCommand() As String
        Dim out = menuCommand
        menuCommand = ""
        Return out
    End Function

End Class

Public Class menuItemTag
    Friend name As String
    Friend commandTag As String
    Friend visible As Boolean
    Friend checked As Boolean
    Friend enabled As Boolean = True
    Public Sub New(_name As String)
        name = _name
    End Sub
End Class
