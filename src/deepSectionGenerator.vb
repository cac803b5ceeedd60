' Holds the parameters of a deep excavation cross-section and turns them into drawing geometry and
' XML. Ground surfaces come in three groups (left, middle, right) plus water lines.
' generateFromProperties reduces each group to a highest-point outline with generateEnvelope. It
' then joins those outlines, the tops of one or two walls and the limits piLeft, piRight and
' piBottom into the closed outerBound polygon. The same call fills the Friend lists with recolored
' surfaces, support polylines, the two side lines and the wall rectangles, while exportToXML and
' importFromXML save and restore the public settings through XmlSerializer.
Imports sectionTriangulator
Imports dxfHelper

Public Class deepSectionGenerator
    Public Property pointArray As New List(Of sTopoPointType)
    Public Property outerBound As New sPolylineType
    Public Property surfacesLeft As New List(Of sPolylineType)
    Public Property surfacesMid As New List(Of sPolylineType)
    Public Property surfacesRight As New List(Of sPolylineType)
    Public Property waterSurfaces As New List(Of sPolylineType)
    Public Property supports As New List(Of generatorSupport)
    Public Property densifiers As New List(Of LinearDensifier)

    Public Property piLeft As Double
    Public Property piRight As Double
    Public Property piTop As Double
    Public Property piBottom As Double

    ''' <summary>
    ''' Wall0 is read unconditionally by generateFromProperties, so it must be set before that call;
    ''' Wall1 is read only when useRightWall is True, which also decides whether the right surface
    ''' group enters the outer bound.
    ''' </summary>
    Public Property Wall0 As generatorWall
    Public Property Wall1 As generatorWall
    Public Property useRightWall As Boolean

    Public Property stepHorizontal As Double = 2.5
    Public Property stepVertical As Double = 2.5
    Public Property stepDensifyHorizontal As Double = 2.5
    Public Property stepDensifyVertical As Double = 2.5
    Public Property generateSimpleDTM As Boolean = False

    ''' <summary>
    ''' x is the left edge and W the width along x; top is the crest elevation and L the depth below
    ''' it, so generateFromProperties draws the rectangle from (x, top) to (x + W, top - L).
    ''' </summary>
    Public Class generatorWall
        Public Property x As Double
        Public Property top As Double
        Public Property L As Double
        Public Property W As Double
    End Class

    ''' <summary>
    ''' x and y anchor the support, while angle, Lfree and Lfix set the direction and the two
    ''' lengths of the polyline that generateFromProperties draws for it.
    ''' </summary>
    Public Class generatorSupport
        Public Property type As Int32
        Public Property x As Double
        Public Property y As Double
        Public Property angle As Double
        Public Property Lfree As Double
        Public Property Lfix As Double
        Public Property w As Double
    End Class

    Public Class LinearDensifier
        Public startPoint As New sVertexType
        Public endPoint As New sVertexType
        Public FirstLayerDistance As Double = 5.0
        Public FirstLayerDensity As Double = 1.0
        Public InitialLayerDistance As Double = 1.0
        Public NumberOfLayers As Int32 = 5
        Public Falloff As Double = 0.7
        Public generateRadialStart As Boolean = True
        Public generateRadialEnd As Boolean = True
        Public generateBothSides As Boolean = True
    End Class

    ''' <summary>
    ''' Adapts a list of sTopoPointType to the vertexProvider interface, exposing the points by
    ''' their list position.
    ''' </summary>
    Friend Class sorterContainer
        Implements vertexProvider

        Private points As List(Of sTopoPointType)

        Public Sub New(ByRef inplist As List(Of sTopoPointType))
            ' The list reference is stored, not copied, so later changes to the caller's list show
            ' through.
            points = inplist
        End Sub

        Public Function getPointByIndex(ByVal index As Int32) As searchableByPosition Implements vertexProvider.getPointByIndex
            Return points(index)
        End Function

        Public Function getPointIndicesList() As List(Of Int32) Implements vertexProvider.getPointIndicesList
            ' Indices are simply 0 to Count - 1 in list order; an empty list gives an empty
            ' result.
            Dim indices As New List(Of Int32)
            For i As Int32 = 0 To points.Count - 1
                indices.Add(i)
            Next
            Return indices
        End Function
    End Class

    ''' <summary>
    ''' Filled by generateFromProperties with the recolored surface and water polylines, then one
    ''' polyline per support; that method only appends, so a second call adds a second set.
    ''' </summary>
    Friend generatorSurfaces As New List(Of sPolylineType)
    ''' <summary>
    ''' Receives the two vertical side lines at piLeft and piRight.
    ''' </summary>
    Friend generatorSurfacesVertical As New List(Of slineType)
    ''' <summary>
    ''' Receives the closed wall rectangles.
    ''' </summary>
    Friend generatorBreaklines As New List(Of sPolylineType)
    Friend breaklineEntitiesSource As New List(Of sPolylineType)

    ''' <summary>
    ''' Reduces a group of polylines to one point per distinct x, taking the highest y among all
    ''' vertices and all crossings between different polylines at that x. Points are sorted by x and
    ''' scanned, and the running (x, y) is emitted when a larger x appears. Example: (0,1), (0,3),
    ''' (2,2), (5,4) give (0,3), (2,2), (5,4). An empty group gives an empty list, and so does a
    ''' group whose points all share one x, because the final point is added only after something
    ''' was emitted. z is always 0.
    ''' </summary>
    Friend Function generateEnvelope(ByRef polyList As List(Of sPolylineType)) As List(Of sVertexType)
        Dim freezedPointsArray As New List(Of sTopoPointType)
        For Each rpp As sPolylineType In polyList
            'Add vertex from the list
            For Each rppV As sPolylineVertexType In rpp.vertex
                Dim item As New sTopoPointType(rppV)
                freezedPointsArray.Add(item)
            Next

            'Find and add the intersection points
            For Each srp As sPolylineType In polyList
                If rpp Is srp Then Continue For

                For r As Int32 = 0 To rpp.maxVertex - 1
                    Dim rsegment As slineType = rpp.getSegmentFromIndex(r)
                    For s As Int32 = 0 To srp.maxVertex - 1
                        Dim ssegment As slineType = srp.getSegmentFromIndex(s)
                        ' A Nothing result means this segment pair does not cross and adds no
                        ' point.
                        Dim intersection As sVertexType = rsegment.calcIntersectionWithLineContained(ssegment, True, slineType.INCLUDE_NONE)
                        If Not intersection Is Nothing Then
                            Dim newPoint As New sTopoPointType(intersection)
                            freezedPointsArray.Add(newPoint)
                        End If
                    Next
                Next
            Next
        Next

        ' Each position is paired with its index in freezedPointsArray so the sort reorders
        ' indices rather than the points themselves.
        Dim ox As New List(Of vertex3DBinarySearch.indexedVertex)
        For i As Int32 = 0 To freezedPointsArray.Count - 1
            Dim tp As sTopoPointType = freezedPointsArray(i)
            Dim nodeLocalPosition As sVertexType = tp.position
            Dim indexedNode As New vertex3DBinarySearch.indexedVertex(nodeLocalPosition, i)
            tp.position = nodeLocalPosition

            ox.Add(indexedNode)
        Next

        Dim sortedList As New List(Of Int32)
        ' The sort compares x only; order among equal x values does not matter because the scan
        ' keeps their maximum y.
        ox.Sort(Function(p1 As vertex3DBinarySearch.indexedVertex, p2 As vertex3DBinarySearch.indexedVertex) p1.x.CompareTo(p2.x))

        For Each ppx As vertex3DBinarySearch.indexedVertex In ox
            sortedList.Add(ppx.id)
        Next

        Dim processedList As New List(Of sVertexType)
        Dim x, y As Double
        ' Seeding x and y from the smallest-x point makes the first iteration fall into the
        ' equal-x branch instead of emitting a spurious point.
        If freezedPointsArray.Count > 0 Then
            x = freezedPointsArray.Item(sortedList(0)).position.x
            y = freezedPointsArray.Item(sortedList(0)).position.y
        End If
        For Each ix As Int32 In sortedList
            Dim iv As sVertexType = freezedPointsArray.Item(ix).position

            If iv.x > x Then
                'Exprincia the x from now on
                Dim nV As New sVertexType(x, y, 0.0)
                processedList.Add(nV)

                x = iv.x
                y = iv.y
            Else
                'Same x point
                y = Math.Max(y, iv.y)
            End If
        Next
        ' The last running point is still pending after the loop, so it is appended here when its
        ' x lies beyond the last emitted one.
        If processedList.Count > 0 Then
            If x > processedList.Item(processedList.Count - 1).x Then
                Dim nV As New sVertexType(x, y, 0.0)
                processedList.Add(nV)
            End If
        End If

        Return processedList
    End Function

    ''' <summary>
    ''' Builds the drawing geometry from the public settings. It needs Wall0 set and non-empty
    ''' envelopes from surfacesLeft and surfacesMid. When useRightWall is True, it also needs Wall1
    ''' and a non-empty envelope from surfacesRight, since vertex(0) and vertex(maxVertex) of those
    ''' envelopes are read directly.
    ''' </summary>
    Friend Sub generateFromProperties()
        'generate the outer bound based on the premise that we have 3 envelopes of surfaces as polylines.
        'also operate the empty parameters with new values and allow user to change easily

        Dim envelopeLeft As New sPolylineType With {
            .color = 9,
            .lineWeight = 30
        }
        envelopeLeft.addVertexArray(generateEnvelope(surfacesLeft))

        Dim envelopeMid As New sPolylineType With {
            .color = 9,
            .lineWeight = 30
        }
        envelopeMid.addVertexArray(generateEnvelope(surfacesMid))

        Dim envelopeRight As New sPolylineType With {
            .color = 9,
            .lineWeight = 30
        }
        envelopeRight.addVertexArray(generateEnvelope(surfacesRight))

        ' The same polyline objects are recolored inside the public lists and added to
        ' generatorSurfaces, so the color change is visible through both.
        For Each polyLeft In surfacesLeft
            polyLeft.color = 3
            generatorSurfaces.Add(polyLeft)
        Next
        For Each polyMid In surfacesMid
            polyMid.color = 132
            generatorSurfaces.Add(polyMid)
        Next
        For Each polyRight In surfacesRight
            polyRight.color = 30
            generatorSurfaces.Add(polyRight)
        Next
        For Each polyWater In waterSurfaces
            polyWater.color = 5
            generatorSurfaces.Add(polyWater)
        Next

        ' The left side line rises from piBottom to the first point of the left envelope, which is
        ' the ground level at its smallest x.
        Dim sidewall0 As New slineType(piLeft, piBottom, piLeft, envelopeLeft.vertex(0).y, "0", "ByLayer")
        Dim sidewall1Top As Double
        ' The right side wall runs from piBottom up to the last outline point on whichever side is
        ' the rightmost part of the top. maxVertex is read here as the last vertex index.
        If useRightWall Then
            sidewall1Top = envelopeRight.vertex(envelopeRight.maxVertex).y
        Else
            sidewall1Top = envelopeMid.vertex(envelopeMid.maxVertex).y
        End If
        Dim sidewall1 As New slineType(piRight, piBottom, piRight, sidewall1Top, "0", "ByLayer")

        generatorSurfacesVertical.Add(sidewall0)
        generatorSurfacesVertical.Add(sidewall1)

        ' Vertices go bottom-left corner, left outline, top edge of Wall0, middle outline,
        ' optionally the top of Wall1 and the right outline, then the bottom-right corner. The
        ' polygon is simple only when each part lies to the right of the one before it.
        Dim outerBoundProperty As New sPolylineType
        outerBoundProperty.addVertex(piLeft, piBottom, 0.0)
        outerBoundProperty.addVertexArray(envelopeLeft.vertex)
        outerBoundProperty.addVertex(Wall0.x, Wall0.top, 0.0)
        outerBoundProperty.addVertex(Wall0.x + Wall0.W, Wall0.top, 0.0)
        outerBoundProperty.addVertexArray(envelopeMid.vertex)
        If useRightWall Then
            outerBoundProperty.addVertex(Wall1.x, Wall1.top, 0.0)
            outerBoundProperty.addVertex(Wall1.x + Wall1.W, Wall1.top, 0.0)
            outerBoundProperty.addVertexArray(envelopeRight.vertex)
        End If
        outerBoundProperty.addVertex(piRight, piBottom, 0.0)
        outerBoundProperty.closed = True
        outerBoundProperty.color = 122
        outerBound = outerBoundProperty


        '# driving/holding walls in section plane could be generated at that phase. left/right independent wall as different polylines/layers
        'then triangulate the section and keep there as a DTM entities. Project the results to cut at the end of operations
        'keep the inplane contours on which the supports orientation and angle will be defined

        Dim WallShape1 As New sPolylineType("WALLS", "ByLayer")
        ' Corners run top-left, top-right, bottom-right, bottom-left, with the bottom at top - L.
        WallShape1.addVertex(Wall0.x, Wall0.top, 0.0)
        WallShape1.addVertex(Wall0.x + Wall0.W, Wall0.top, 0.0)
        WallShape1.addVertex(Wall0.x + Wall0.W, Wall0.top - Wall0.L, 0.0)
        WallShape1.addVertex(Wall0.x, Wall0.top - Wall0.L, 0.0)
        WallShape1.closed = True
        generatorBreaklines.Add(WallShape1)

        If useRightWall Then
            Dim WallShape2 As New sPolylineType("WALLS", "ByLayer")
            WallShape2.addVertex(Wall1.x, Wall1.top, 0.0)
            WallShape2.addVertex(Wall1.x + Wall1.W, Wall1.top, 0.0)
            WallShape2.addVertex(Wall1.x + Wall1.W, Wall1.top - Wall1.L, 0.0)
            WallShape2.addVertex(Wall1.x, Wall1.top - Wall1.L, 0.0)
            WallShape2.closed = True
            generatorBreaklines.Add(WallShape2)
        End If

        For Each sup In supports
            ' The support angle is converted before being passed to themA_deg: angle 0 gives 270
            ' and angle 30 gives 240.
            Dim angle As Double = (360.0 - (sup.angle + 90.0))
            Dim node0 As New sVertexType(sup.x, sup.y, 0.0)
            ' nodeStart and nodeEnd come from node0 with the same angle and the distances Lfree
            ' and Lfree + Lfix, so the polyline runs anchor, end of the free part, end of the
            ' fixed part.
            Dim nodeStart As sVertexType = node0.themA_deg(angle, sup.Lfree)
            Dim nodeEnd As sVertexType = node0.themA_deg(angle, sup.Lfree + sup.Lfix)

            Dim supportMesh As New sPolylineType With {
                .layer = "SUPPORTS",
                .color = 8
            }
            supportMesh.addVertex(node0)
            supportMesh.addVertex(nodeStart)
            supportMesh.addVertex(nodeEnd)

            ' Support polylines land in generatorSurfaces after all surface and water polylines.
            generatorSurfaces.Add(supportMesh)
        Next

    End Sub

    ''' <summary>
    ''' XmlSerializer writes only public read/write properties and public fields, so the Friend
    ''' generator lists are not saved and must be rebuilt with generateFromProperties after import.
    ''' Any failure, including a bad path, beeps and returns False instead of throwing.
    ''' </summary>
    Friend Function exportToXML(ByVal filename As String) As Boolean
        Try
            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(Me.GetType)
            ' The writer is created outside the Using header but is still disposed by it, closing
            ' the file even when Serialize throws.
            Dim sw As New System.IO.StreamWriter(filename)
            Using sw
                serializer.Serialize(sw, Me)
            End Using
            exportToXML = True
        Catch ex As Exception
            Beep()
            exportToXML = False
        End Try
    End Function

    ''' <summary>
    ''' Returns a new instance read from filename, or Nothing after a beep when opening or
    ''' deserializing fails, so callers must check the result.
    ''' </summary>
    Friend Shared Function importFromXML(ByVal filename As String) As deepSectionGenerator
        Try
            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(deepSectionGenerator))
            Dim fs As System.IO.StreamReader = New System.IO.StreamReader(filename)
            Dim generator As deepSectionGenerator
            Using fs
                generator = serializer.Deserialize(fs)
            End Using
            Return generator
        Catch ex As Exception
            Beep()
            Return Nothing
        End Try
    End Function
End Class
