''' <summary>
''' A survey point with a position, name, code and two flags. clone copies these fields onto a new
''' point, deep-copying the position. toDXF writes two TEXT entities: the name at the point on layer
''' ONOM_SHM, and the elevation one unit lower on layer HT, both 0.5 high. importVertex takes
''' coordinates from a vertex and blanks the name. move and rotateDeg change the position in place.
''' getBoundBox returns a zero-size box at the point.
''' </summary>
Public Class sTopoPointType
    Inherits sEntityGeneric
    Implements CalnotoCadExtras.searchableByPosition

    Property position As New sVertexType
    Property name As String
    Property pcode As String
    Property isHT As Boolean
    Property is_Station
    Sub New()
        MyBase.New("0", "ByLayer")
    End Sub
    ''' <summary>
    ''' Coordinates are copied into this point's own position, so later changes to vert do not move
    ''' it.
    ''' </summary>
    Sub New(vert As sVertexType)
        MyBase.New("0", "ByLayer")
        position.x = vert.x
        position.y = vert.y
        position.z = vert.z
    End Sub
    ''' <summary>
    ''' Base attributes of the copy come from the parameterless constructor, not from this point.
    ''' </summary>
    Function clone() As sTopoPointType
        Dim newPoint As New sTopoPointType
        With newPoint
            .position = Me.position.clone
            .name = Me.name
            .pcode = Me.pcode
            .isHT = Me.isHT
            .is_Station = Me.is_Station
        End With
        Return newPoint
    End Function
    ''' <summary>
    ''' Group codes follow DXF: 0 entity type, 8 layer, 10/20/30 insertion coordinates, 40 text
    ''' height, 1 text value.
    ''' </summary>
    Function toDXF() As String
        Dim s As String = System.Environment.NewLine
        Dim DXF As String = ""
        DXF += "  0" & s & "TEXT" & s
        DXF += "  8" & s & "ONOM_SHM" & s
        ' Invariant culture keeps "." as the decimal separator whatever the machine's locale.
        DXF += " 10" & s & position.x.ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += " 20" & s & position.y.ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += " 30" & s & position.z.ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += " 40" & s & "0.5" & s
        ' The name is written with a leading space.
        DXF += "  1" & s & " " & name & s

        DXF += "  0" & s & "TEXT" & s
        DXF += "  8" & s & "HT" & s
        DXF += " 10" & s & position.x.ToString(Globalization.CultureInfo.InvariantCulture) & s
        ' The elevation label sits one unit below the point; for y = 100 it is placed at y = 99.
        DXF += " 20" & s & (position.y - 1).ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += " 30" & s & position.z.ToString(Globalization.CultureInfo.InvariantCulture) & s
        DXF += " 40" & s & "0.5" & s
        DXF += "  1" & s & "" & position.z.ToString(Globalization.CultureInfo.InvariantCulture) & s


        Return DXF
    End Function

    Friend Sub importVertex(ByRef pp As sVertexType)
        name = ""
        position.x = pp.x
        position.y = pp.y
        position.z = pp.z
    End Sub
    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        position.x += dx
        position.y += dy
        position.z += dz
    End Sub

    Friend Overrides Sub rotateDeg(angleDeg As Double)
        position.rotateDeg(angleDeg)
    End Sub

    Public Function getPosition() As sVertexType Implements searchableByPosition.getPosition
        Return position
    End Function

    Public Overrides Function getBoundBox() As RectangleF
        ' Width and height are zero; x and y are the raw position without any flip.
        Return New RectangleF(position.x, position.y, 0, 0)
    End Function
End Class
