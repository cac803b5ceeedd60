' Routes mouse input and command lines for an interactive drawing view. clickManager turns a click
' into a world vertex, preferring the snapped pointer position. It then either feeds the vertex to
' the active accessory or offers the click to the double-click and no-command hooks, and a right
' click commits or exits the running command. When an accessory reports completion, nextstep calls
' commit, which raises commandExited through broadcastResult. exitCommand records the command as
' LastCommand and resets the accessory, flags and pointer. ACCESSORY_TYPE values select the
' completion and preview rules in accessory.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Base command handler. activeCommand NO_COMMAND means no command is running. Subclasses
''' override dispatcher, commit, getSnapPoint and the click hooks.
''' </summary>
Public Class baseClassCLI

    'inputs
    Friend command_stack As New List(Of String)
    Friend parentProject As baseClassProject
    Friend drState As baseclassDrawingUI
    ''' <summary>
    ''' When True, a right click during a command commits it instead of exiting. exitCommand sets it
    ''' back to False.
    ''' </summary>
    Friend flag_RightClickCommits As Boolean = False
    ''' <summary>
    ''' Passed to accessory.addVertex as advanceOnAdd. exitCommand restores it to True.
    ''' </summary>
    Friend flag_AddVertexAdvances As Boolean = True
    'results
    Friend LastCommand As Integer = sCommand.NO_COMMAND
    Friend activeCommand As Integer = sCommand.NO_COMMAND
    Friend activeAccessory As accessory

#Region "EventReceiver callback"

    ''' <summary>
    ''' Payload of commandExited as raised by broadcastResult: the command, a message, and whether
    ''' the command finished.
    ''' </summary>
    Public Class EventArgsCLI  'custom EventArgs class
        Inherits EventArgs

        Public Property commandID As Integer
        Public Property message As String
        Public Property commandCompleted As Boolean

    End Class

    ''' <summary>
    ''' Passed as the sender when commandExited is raised, so handlers receive this object instead
    ''' of the CLI.
    ''' </summary>
    Friend eventReceiver As Object

    Public Event commandExited As EventHandler  'to be called by the Broadcastresult(...)

    Private Sub OnReceive(ByVal e As EventArgs)
        RaiseEvent commandExited(Me, e)
    End Sub

    Public Overridable Function broadcastResult(ByVal commandID As Integer, ByVal msg As String, ByVal commandCompleted As Boolean) As Boolean
        Dim outEventArg As New EventArgsCLI
        outEventArg.commandID = commandID
        outEventArg.message = msg
        outEventArg.commandCompleted = commandCompleted
        RaiseEvent commandExited(eventReceiver, outEventArg)
    End Function

#End Region

#Region "External Access Functions"
    Public Sub New()

    End Sub
    Public Sub New(ByVal _pr As baseClassProject, ByVal _drUI As baseclassDrawingUI)
        Me.parentProject = _pr
        Me.drState = _drUI
    End Sub
    Public Overridable Function getPointer() As sPointerType
        Return drState.pointer
    End Function
    Friend Function getLastCommand() As Long
        Return LastCommand
    End Function
#End Region

    ''' <summary>
    ''' Splits on spaces and commas and drops empty pieces, so "exptri out.xml,--nodialog" gives
    ''' three tokens.
    ''' </summary>
    Public Function tokenize(ByVal command_line As String) As String()
        Return command_line.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Sub repeatLastCommand()
        initCommand(LastCommand)
    End Sub

    ''' <summary>
    ''' With repeat True, the command stays active and only the accessory's vertices are cleared, so
    ''' the same command takes new input. LastCommand and the snapped flag are updated either way.
    ''' </summary>
    Public Sub exitCommand(Optional ByVal repeat As Boolean = False)

        LastCommand = activeCommand
        If Not IsNothing(activeAccessory) Then
            activeAccessory.reset()
        End If
        If repeat = False Then
            activeCommand = sCommand.NO_COMMAND
            activeAccessory = Nothing
            flag_RightClickCommits = False
            flag_AddVertexAdvances = True

            getPointer.pointerType = sPointerType.POINTER_TYPE.cursor
            getPointer.snapType = sPointerType.POINTER_SNAP_TYPE.free
        End If
        getPointer.snapped = False

    End Sub


    Public Function clickManager(ByVal sender As Object, ByVal e As MouseEventArgs, ByVal drstate As baseclassDrawingUI, ByVal doubleClick As Boolean) As Boolean
        Dim outVal As Boolean = False
        Dim v As sVertexType
        ' The click is translated to world coordinates, but the snap point replaces it whenever
        ' the pointer is snapped.
        Dim p As PointF = drstate.translateScreenCoord(e.X, e.Y)

        If getPointer.snapped Then
            v = New sVertexType(getPointer.snapX, getPointer.snapY, 0)
        Else
            v = New sVertexType(p.X, p.Y, 0)
        End If

        ' Offers the click to doubleClickManager first. If that declines, it continues as an
        ' ordinary click.
        If doubleClick Then
            If doubleClickManager(sender, e, drstate) Then
                Return True
            End If
        End If

        If e.Button = System.Windows.Forms.MouseButtons.Left Then ' left click
            If inCommand() Then
                ' True from addVertex means the shape has enough steps, so nextstep runs with
                ' repeat True and the click counts as handled.
                If activeAccessory.addVertex(v, flag_AddVertexAdvances) Then
                    nextstep(True)
                    outVal = True
                End If
            Else
                If noCommandClickManager(sender, e, drstate) Then
                    Return True
                End If
            End If
        ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
            ' Outside a command, a right click opens the context menu and the result stays False.
            If Not inCommand() Then
                contextMenuShow()
            Else
                If flag_RightClickCommits Then
                    commit(False)
                Else
                    exitCommand()
                End If
                outVal = True
            End If
        End If

        Return outVal

    End Function

    Friend Function inCommand() As Boolean
        If activeCommand = sCommand.NO_COMMAND Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Sub contextMenuShow()
        drState.contextMenuShow()
    End Sub

    ''' <summary>
    ''' Recomputes the snap point on each redraw before drawing, so clicks use the latest frame's
    ''' snap. The pointer is drawn last, above the preview.
    ''' </summary>
    Public Overridable Sub drawAuxObjects(ByVal surf As Graphics)
        getPointer.setSnapPoint(getSnapPoint(getPointer.snapType))
        If Not IsNothing(activeAccessory) Then
            activeAccessory.draw(surf, drState)
        End If
        getPointer.draw(surf)
    End Sub

    ''' <summary>
    ''' The base version returns True for any non-empty line without acting on it, and False for an
    ''' empty one.
    ''' </summary>
    Public Overridable Function dispatcher(ByVal command_line As String) As Boolean
        Dim result As Boolean
        Select Case command_line
            Case ""
            Case Else
                result = True
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Only records the command and redraws. Accessory setup and flags are left to overrides.
    ''' </summary>
    Public Overridable Function initCommand(ByVal com As Long) As Boolean
        activeCommand = com
        drState.updateView()
        Return True
    End Function
    Public Overridable Function doubleClickManager(ByVal sender As Object, ByVal e As MouseEventArgs, ByVal drstate As baseclassDrawingUI) As Boolean
        Return False
    End Function
    Public Overridable Function noCommandClickManager(ByVal sender As Object, ByVal e As MouseEventArgs, ByVal drstate As baseclassDrawingUI) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' The base class commits on every completed step.
    ''' </summary>
    Public Overridable Function nextstep(Optional ByVal repeat As Boolean = False) As Boolean
        Return commit(repeat)
    End Function
    Public Overridable Function commit(Optional ByVal repeat As Boolean = False) As Boolean

        broadcastResult(activeCommand, "Callback test", True)
        Return True
    End Function
    ''' <summary>
    ''' Returns Nothing, which drawAuxObjects passes to setSnapPoint.
    ''' </summary>
    Friend Overridable Function getSnapPoint(ByVal type As Long) As sVertexType
        Return Nothing
    End Function

End Class

''' <summary>
''' Values stored in accessory.type. TEXTALPHANUMBER and WATCHER are numbered apart from the shape
''' types 1 to 6.
''' </summary>
Friend Enum ACCESSORY_TYPE
    LINE = 1
    POLYLINE = 2
    RECT = 3
    NULL = 4
    CIRCLE = 5
    PROPRECT = 6

    TEXTALPHANUMBER = 1001
    WATCHER = 1002
End Enum
