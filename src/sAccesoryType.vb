''' <summary>
''' Named integer codes for accessory kinds, kept as constants in a structure with no instance
''' members; ranges are grouped, shapes 1–7, selection and polar 10–11, snaps 101–103, info and
''' inclinometer 1001–1002.
''' </summary>
Friend Structure sAccesoryType
    Public Const NONE = 0

    Public Const LINE = 1
    Public Const POLYLINE = 2
    Public Const RECTANGLE = 3
    Public Const POINT = 4
    Public Const CIRCLE = 5

    Public Const RECTANGLE_FIXED = 6
    Public Const TEXT = 7

    Public Const SELECTION_BOX = 10

    Public Const POLAR = 11

    Public Const INFO = 1001
    Public Const INCLINOMETER_MOVE = 1002

    Public Const snap_POINT = 101
    Public Const snap_END = 102
    Public Const snap_MID = 103

End Structure
