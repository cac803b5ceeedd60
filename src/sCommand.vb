''' <summary>
''' Command codes held as constants in a member-less structure; 0 means no command, inserts use
''' 101–107, viewport and text position 1000–1003, inclinometer 2001–2002, DXF export origin 99001.
''' </summary>
Friend Structure sCommand
    Public Const NO_COMMAND = 0
    Public Const INSERT_POINT = 101
    Public Const INSERT_LINE = 102
    Public Const INSERT_POLYLINE = 103

    Public Const INSERT_CIRCLE = 104
    Public Const INSERT_ELLIPSE = 105
    Public Const INSERT_ARC = 106
    Public Const INSERT_RECTANGLE = 107

    Public Const SET_DXF_EXPORT_ORIGIN = 99001

    Public Const SET_VIEWPORT = 1000
    Public Const SET_VIEWPORT_FIXED = 1001

    Public Const ADD_VIEWPORT_FIXED = 1002
    Public Const SET_TEXT_POS = 1003

    Public Const MOVE_INCLINOMETER = 2001

    Public Const DISPLAY_INCLINOMETER_INFO = 2002

End Structure
