''' <summary>
'''  Table Entity for CalnotoCAD
''' </summary>
'''<remarks>
'''An experimental Entity to be used to draw tables and legends
'''</remarks>
Public Class sTable
    Inherits sEntityGeneric
    ''' <summary>
    ''' lines and texts are rebuilt by render and reused by draw until cacheDirty is set.
    ''' </summary>
    Friend lines As New List(Of slineType)
    Friend texts As New List(Of sTextType)
    Friend insertionPt As New sVertexType
    Friend textHt As Double = 0.5
    ''' <summary>
    ''' The constructor sets rowHt to 1.5 × textHt, e.g. 0.5 gives 0.75.
    ''' </summary>
    Friend rowHt As Double
    Friend width As Double = 40
    Friend columnCount As Integer = 2
    Friend rowCount As Integer = 1
    Friend scale As Double = 1

    Friend headerText As String
    Friend clearBack As Boolean = True
    ''' <summary>
    ''' backColor and backAlpha are passed to caller.getBrushFromColor for the background fill.
    ''' </summary>
    Friend backColor As Integer = 7
    Friend backAlpha As Integer = 50
    Friend alignCenter As Boolean = True
    Friend drawLines As Boolean = True
    ''' <summary>
    ''' Each array is one row; cells are placed by index into the column positions.
    ''' </summary>
    Friend tableContents As New List(Of String())

    Sub New(ByVal insertionPoint As sVertexType,
            ByVal textHeight As Double, ByVal totalWidth As Double, ByVal columns As Integer,
            Optional ByVal header As String = Nothing,
            Optional lay As String = "0",
            Optional col As String = "ByLayer")
        MyBase.New("0", "ByLayer")
        insertionPt = insertionPoint
        textHt = textHeight
        rowHt = textHt * 1.5
        width = totalWidth
        columnCount = columns
        If header IsNot Nothing Then headerText = header
        layer = lay
        color = col

    End Sub

    Friend Sub addRow(ByVal stringArray As String())
        tableContents.Add(stringArray)
        cacheDirty = True
    End Sub

    ''' <summary>
    ''' Height is rows × rowHt plus 1.2 × rowHt for a header. For example, 3 rows at 0.75 with a
    ''' header give 2.25 + 0.9 = 3.15.
    ''' </summary>
    Friend Function getHeight() As Double
        Dim ret As Double = tableContents.Count * rowHt
        If headerText IsNot Nothing Then ret += rowHt * 1.2
        Return ret
    End Function

    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        Try
            If cacheDirty Then render()
            If clearBack Then
                Dim ysize As Double = getHeight()
                ' The background is filled first, at x and negated y, width by getHeight, so the
                ' lines and texts paint over it.
                surf.FillRectangle(caller.getBrushFromColor(backColor, "0", backAlpha), New RectangleF(insertionPt.x, -insertionPt.y, width, ysize))
            End If
            If drawLines Then
                For Each ln In lines
                    ln.draw(surf, caller, scale)
                Next
            End If
            For Each txt In texts
                txt.draw(surf, caller, scale)
            Next
        Catch ex As Exception
            render()
        End Try
    End Function

    ''' <summary>
    ''' customOrigin lets renderToBlock build the same layout at another point than insertionPt.
    ''' </summary>
    Private Sub render(Optional customOrigin As sVertexType = Nothing)
        Dim d As sVertexType
        If customOrigin IsNot Nothing Then
            d = customOrigin
        Else
            d = insertionPt
        End If

        lines.Clear()
        texts.Clear()
        ' columnsPositions holds the columnCount + 1 boundary offsets, e.g. width 40 with 2
        ' columns gives 0, 20 and 40.
        Dim dy As Double = rowHt, columnsPositions(columnCount + 1) As Object
        Dim columnwidth As Double = width / columnCount
        For j = 0 To columnCount
            columnsPositions(j) = j * columnwidth
        Next

        Dim actOrigin As New sVertexType(d.x, d.y, 0)
        ' With a header, a top line is drawn at d.y, the body starts 1.2 × rowHt lower, and the
        ' header text is centred at 1.2 × textHt.
        If headerText IsNot Nothing Then
            lines.Add(New slineType(d.x, d.y, d.x + width, d.y, layer, color))
            actOrigin = New sVertexType(d.x, d.y - (rowHt * 1.2), 0)
            texts.Add(New sTextType(headerText, d.x + width / 2, d.y - (textHt * 1.4), textHt * 1.2, 0, layer, color) With {.alignment = sTextType.ALIGN_BOTTOM_CENTER})
        End If
        Dim vertB As New sVertexType(actOrigin.x, actOrigin.y - tableContents.Count * rowHt, 0)
        Dim lineA As New slineType(actOrigin.x, actOrigin.y, actOrigin.x + width, actOrigin.y, layer, color)
        ' sliceB is the left edge, running from d down to the bottom of the last row.
        Dim sliceB As New slineType(d, vertB, layer, color)
        lines.Add(lineA) : lines.Add(sliceB)
        ' One line is added below each row by offsetting the body's top line by rowHt × i.
        For i = 1 To tableContents.Count
            lines.Add(lineA.calcOffset(rowHt * i))
        Next
        ' Column lines are offsets of the left edge. Inner ones start at the body top so they stay
        ' out of the header, while the last spans the full height.
        For j = 1 To columnCount
            Dim linez As slineType = sliceB.calcOffset(-columnsPositions(j))
            If j <> columnCount Then linez.vertex(0).y = actOrigin.y
            lines.Add(linez)
        Next

        For i = 0 To tableContents.Count - 1
            Dim dataA As String() = tableContents(i)
            For j = 0 To tableContents(i).GetLength(0) - 1
                ' A cell first starts rowHt right of its column boundary. With alignCenter it is
                ' then centred, e.g. column 1 of 2 across width 40 gives x + 30.
                Dim textA As New sTextType(dataA(j), actOrigin.x + columnsPositions(j) + dy, actOrigin.y - rowHt * i - (textHt * 1.2), textHt, 0, layer, color)
                Try
                    If (alignCenter) Then textA.insertP.x = actOrigin.x + columnsPositions(j) + (columnsPositions(j + 1) - columnsPositions(j)) / 2 : textA.alignment = sTextType.ALIGN_BOTTOM_CENTER
                Catch ex As Exception
                End Try
                texts.Add(textA)
            Next
        Next
        cacheDirty = False

    End Sub

    Friend Function renderToBlock(ByRef block As classEntitiesCollection, origin As sVertexType) As classEntitiesCollection
        ' After building at the given origin, cacheDirty is set so the next draw rebuilds at
        ' insertionPt. The lines and labels are added to the passed block, which is returned.
        render(origin)
        cacheDirty = True
        For Each ln In lines : block.addLine(ln) : Next
        For Each txt In texts : block.addLabel(txt) : Next
        Return block
    End Function

    ''' <summary>
    ''' Only insertionPt moves; the grid and texts are rebuilt from it on the next draw.
    ''' </summary>
    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        insertionPt.move(dx, dy, dz)
        cacheDirty = True
    End Sub

End Class
