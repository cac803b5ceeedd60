''' <summary>
''' Holds one drawing layer's settings: name, color index, linetype, linetype scale, weight,
''' on/frozen/locked flags and a tag. Two setters keep derived state in step. Setting acadColor also
''' refreshes the Friend color through sg_helper.getDXFcolor, and setting linetype recomputes
''' flagDefaultLinetype. Both constructors assign through these setters, so a new layer always has
''' both derived values filled. clone builds a fresh layer from the parameterless constructor and
''' copies settings across. toString gives a fixed-width one-line summary.
''' </summary>
Public Class sLayerClass
    Property name As String = "0"
    Property linetype As String
        Get
            Return _linetype
        End Get
        Set(value As String)
            _linetype = value
            ' The test ignores case, so "continuous" or "Default" also mark the linetype as
            ' default. value must not be Nothing, because ToUpper is called on it.
            If value.ToUpper = "CONTINUOUS" Or value.ToUpper = "DEFAULT" Then
                flagDefaultLinetype = True
            Else : flagDefaultLinetype = False
            End If
        End Set
    End Property
    Private _linetype As String
    Private _acadColor As Integer = 7
    Property acadColor As Integer
        Set(value As Integer)
            _acadColor = value
            ' The Friend color is only kept in step here, so assign acadColor rather than color to
            ' change a layer's color.
            color = sg_helper.getDXFcolor(value)
        End Set
        Get
            Return _acadColor
        End Get
    End Property
    Property lineTypeScale As Double = 1
    Property lineWeight As Short = 1
    Property handle As Long
    Friend Property color As Color
    Property tag As String
    Property isLayerON As Boolean = True
    Property isLayerFrozen As Boolean = False
    Property isLayerLocked As Boolean = False
    ''' <summary>
    ''' Starts True while _linetype is still Nothing. Both constructors then reset it through the
    ''' linetype setter.
    ''' </summary>
    Property flagDefaultLinetype = True

    Sub New()
        name = "0"
        acadColor = 7
        Linetype = "Continuous"
    End Sub
    Sub New(paramName As String, Optional paramColor As Integer = 7, Optional paramLinetype As String = "Continuous")
        name = paramName
        acadColor = paramColor
        Linetype = paramLinetype
    End Sub
    Function getColor() As Color
        Try
            Return color
        Catch ex As Exception
            color = sg_helper.getDXFcolor(acadColor)
        End Try
    End Function
    Friend Function clone() As sLayerClass
        Dim newObj As New sLayerClass
        newObj.acadColor = acadColor
        ' The Linetype assignment below recomputes this flag, so the copied value lasts only if it
        ' agrees with the copied linetype. handle is not copied, and color is rebuilt by the
        ' acadColor setter above.
        newObj.flagDefaultLinetype = flagDefaultLinetype
        newObj.isLayerFrozen = isLayerFrozen
        newObj.isLayerLocked = isLayerLocked
        newObj.isLayerON = isLayerON
        newObj.Linetype = Linetype
        newObj.lineTypeScale = lineTypeScale
        newObj.lineWeight = lineWeight
        newObj.name = name
        newObj.tag = tag
        Return newObj

    End Function
    Friend Function toString() As String
        Dim SB As New System.Text.StringBuilder
        ' Each column is padded to a fixed width; for example tag "A" becomes "A, " followed by 19
        ' spaces. PadRight never truncates, so longer values push the later columns right.
        SB.Append((tag & ", ").PadRight(22))
        SB.Append((name & ", ").PadRight(25))
        SB.Append((acadColor.ToString & ", ").PadRight(5))
        SB.Append((Linetype & ", ").PadRight(12))
        ' " ON, " is shown only when the layer is on and not frozen; either branch writes five
        ' characters, which keeps the columns aligned.
        If Not isLayerFrozen And isLayerON Then SB.Append(" ON, ") Else SB.Append("OFF, ")
        If lineWeight = 1 Then SB.Append("1") Else SB.Append(lineWeight.ToString)

        Return SB.ToString
    End Function
End Class
