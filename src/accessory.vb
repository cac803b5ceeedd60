' Holds the in-progress geometry of an interactive drawing command and previews it. Clicks feed
' vertices through addVertex, which advances cmdStep and uses isCompleted to report whether the
' accessory type has enough steps. removeVertex, repeatWithLast and reset roll that state back.
' draw renders a dashed rubber-band preview from the stored vertices to the current pointer,
' negating y for every shape. baseClassCLI keeps one accessory as activeAccessory and calls these
' members from its click handling and drawAuxObjects.
Imports System.Math, System.Drawing
Imports dxSectionTriangulator.vbExtensions

Friend Class accessory

    ''' <summary>
    ''' Holds an ACCESSORY_TYPE value, which selects both the completion rule in isCompleted and the
    ''' preview shape in draw.
    ''' </summary>
    Friend type As Long
    ''' <summary>
    ''' Vertices in click order. Index 0 is the anchor for the LINE, RECT, CIRCLE and WATCHER
    ''' previews.
    ''' </summary>
    Friend tempVertexList As New List(Of sVertexType)
    ''' <summary>
    ''' Read only by draw's PROPRECT case, as the rectangle's width and height.
    ''' </summary>
    Friend size As New sVertexType
    Friend offset As New sVertexType
    ''' <summary>
    ''' Counts the clicks that advanced the step. It trails the vertex count when vertices are added
    ''' with advanceOnAdd False.
    ''' </summary>
    Friend cmdStep As Integer = 0

    Friend name As String

    Public Sub New(ByVal _type As Long)
        type = _type
    End Sub
    ''' <summary>
    ''' Returns True once this click completes the shape, which clickManager uses to run nextstep.
    ''' With advanceOnAdd False the vertex is stored but does not count toward completion.
    ''' </summary>
    Friend Function addVertex(ByVal vert As sVertexType, Optional ByVal advanceOnAdd As Boolean = True) As Boolean
        tempVertexList.Add(vert)
        If advanceOnAdd Then cmdStep += 1
        Return isCompleted()
    End Function

    ''' <summary>
    ''' Both the PointF overload and the x, y overload always advance, and both set z to 0.
    ''' </summary>
    Public Sub addVertex(ByVal pointF As PointF)

        addVertex(New sVertexType(pointF.X, pointF.Y, 0), advanceOnAdd:=True)

    End Sub
    Public Sub addVertex(ByVal _x As Double, ByVal _y As Double)
        addVertex(New sVertexType(_x, _y, 0), advanceOnAdd:=True)
    End Sub

    Friend Function getAccessoryType() As Long
        Return type
    End Function
    ''' <summary>
    ''' Negates y to match the -y used in draw's rectangles and ellipses, so vertex (3, 4) becomes
    ''' PointF (3, -4). An empty list gives a zero-length array, because the bounds are 0 To -1.
    ''' </summary>
    Public Function getVertexListAsPointF() As PointF()


        Dim outArr(0 To tempVertexList.Count - 1) As PointF
        For i As Integer = 0 To tempVertexList.Count - 1
            outArr(i) = New PointF(tempVertexList(i).x, -tempVertexList(i).y)
        Next
        Return outArr
    End Function
    Friend Function getVertexList() As List(Of sVertexType)
        Return tempVertexList
    End Function
    ''' <summary>
    ''' Removes the vertex at pos, or the last one when pos is -1, and returns the remaining step
    ''' count. Nothing is removed while cmdStep is 0. An out-of-range index throws inside Try, so
    ''' the list and cmdStep stay unchanged.
    ''' </summary>
    Friend Function removeVertex(Optional ByVal pos As Long = -1) As Long
        Dim index As Long
        If pos = -1 Then
            index = tempVertexList.Count - 1
        Else
            index = pos
        End If
        If cmdStep > 0 Then
            Try
                tempVertexList.RemoveAt(index)
                cmdStep -= 1
            Catch ex As Exception
            End Try
        End If
        Return cmdStep
    End Function
    ''' <summary>
    ''' Keeps only the last vertex and sets cmdStep to 1, so new input starts from where the last
    ''' shape ended. On an empty list, RemoveRange gets a count of -1 and throws, and nothing
    ''' changes.
    ''' </summary>
    Friend Function repeatWithLast() As Long
        Try
            tempVertexList.RemoveRange(0, tempVertexList.Count - 1)
            cmdStep = 1
        Catch ex As Exception

        End Try
    End Function
    Friend Sub reset()
        tempVertexList.Clear()
        cmdStep = 0
    End Sub
    ''' <summary>
    ''' Counts steps, not vertices. LINE, RECT, POLYLINE, CIRCLE and WATCHER complete at two steps;
    ''' NULL, PROPRECT and TEXTALPHANUMBER complete at one. Any other type never completes. The
    ''' method is Overridable, so a subclass can supply its own rule.
    ''' </summary>
    Friend Overridable Function isCompleted() As Boolean
        Dim completed As Boolean = False
        Select Case type
            Case ACCESSORY_TYPE.NULL
                If cmdStep >= 1 Then
                    completed = True
                End If
            Case ACCESSORY_TYPE.LINE
                If cmdStep >= 2 Then
                    completed = True
                End If
            Case ACCESSORY_TYPE.RECT
                If cmdStep >= 2 Then
                    completed = True
                End If
            Case ACCESSORY_TYPE.PROPRECT
                If cmdStep >= 1 Then
                    completed = True
                End If
            Case ACCESSORY_TYPE.POLYLINE
                If cmdStep >= 2 Then
                    completed = True
                End If
            Case ACCESSORY_TYPE.CIRCLE
                If cmdStep >= 2 Then
                    completed = True
                End If
            Case ACCESSORY_TYPE.WATCHER
                If cmdStep >= 2 Then
                    completed = True
                End If
            Case ACCESSORY_TYPE.TEXTALPHANUMBER
                If cmdStep >= 1 Then
                    completed = True
                End If
        End Select
        Return completed
    End Function
    Friend Sub draw(ByVal surf As Graphics, ByVal state As baseclassDrawingUI)
        Dim cursor As New sVertexType(state.pointer.X, state.pointer.Y, 0)

        Dim penMarquee As Pen = New Pen(Brushes.DarkCyan, 0.0F)
        penMarquee.DashStyle = Drawing2D.DashStyle.Custom
        ' Dash and gap are equal and divided by the view scale, so at scale 2 each value is 2.5.
        Dim customDashValues As Single() = New Single(1) {}
        customDashValues(0) = 5 / state.draw_transform.scale
        customDashValues(1) = 5 / state.draw_transform.scale
        penMarquee.DashPattern = customDashValues

        Select Case type
            Case ACCESSORY_TYPE.NULL
            Case ACCESSORY_TYPE.LINE
                ' Before the first vertex exists, indexing the list throws, and Try skips the
                ' preview instead of failing the paint.
                Try

                    surf.DrawLines(penMarquee, {tempVertexList(0).convert2screenPointF, _
                                                cursor.convert2screenPointF})
                Catch ex As Exception

                End Try
            Case ACCESSORY_TYPE.RECT
                ' Drawn only after the first corner. The rectangle spans the corner and the
                ' pointer in either direction: corner (5, 1) and pointer (2, 3) give x1 2, y1 1,
                ' dx 3 and dy 2, with the top at -y1-dy = -3.
                Select Case cmdStep
                    Case 1
                        Dim x1 As Double = Min(tempVertexList(0).x, cursor.x)
                        Dim y1 As Double = Min(tempVertexList(0).y, cursor.y)
                        Dim dx As Double = Abs(cursor.x - tempVertexList(0).x)
                        Dim dy As Double = Abs(tempVertexList(0).y - cursor.y)

                        Try
                            surf.DrawRectangles(penMarquee, {New RectangleF(x1, -y1 - dy, dx, dy)})

                        Catch ex As Exception

                        End Try
                End Select
            Case ACCESSORY_TYPE.PROPRECT
                ' The pointer is the corner with the smaller x and y, and size sets the extent.
                Dim x1 As Double = cursor.x
                Dim y1 As Double = cursor.y
                Dim dx As Double = size.x
                Dim dy As Double = size.y
                Try
                    surf.DrawRectangles(penMarquee, {New RectangleF(x1, -y1 - dy, dx, dy)})

                Catch ex As Exception

                End Try
            Case ACCESSORY_TYPE.POLYLINE
                ' Joins the placed vertices once there are at least two, then draws one more
                ' segment from the last vertex to the pointer.
                Dim v As PointF() = getVertexListAsPointF()

                If v.Length > 1 Then
                    surf.DrawLines(penMarquee, v)
                End If
                Try
                    surf.DrawLine(penMarquee, tempVertexList(tempVertexList.Count - 1).convert2screenPointF, cursor.convert2screenPointF)

                Catch ex As Exception

                End Try
            Case ACCESSORY_TYPE.CIRCLE
                Dim r As Double
                Try
                    ' The radius is the distance from the centre vertex to the pointer, and the
                    ' bounding square is centred on the centre with its y negated.
                    r = tempVertexList(0).distanceToVertex(cursor)
                    surf.DrawEllipse(penMarquee, New RectangleF(tempVertexList(0).x - r, -tempVertexList(0).y - r, 2 * r, 2 * r))
                Catch ex As Exception

                End Try
            Case ACCESSORY_TYPE.WATCHER
                Try
                    surf.DrawLines(penMarquee, {tempVertexList(0).convert2screenPointF, _
                                                cursor.convert2screenPointF})
                    ' Marks the pointer with a circle of diameter 5 drawing units.
                    surf.DrawEllipse(penMarquee, New RectangleF(cursor.x - 2.5, -cursor.y - 2.5, 5, 5))
                Catch ex As Exception

                End Try


        End Select
        ' The pen is created on each call and disposed here, after every branch.
        penMarquee.Dispose()
    End Sub

End Class
