Public Class classTrigonizer
    ''' <summary>
    ''' Shared output list of terrain points: generate, Densify, testPointListPopulate and
    ''' testWallListPopulate append to it, importFromDeepX replaces it with the generator's own
    ''' list, and renum renames its entries in list order.
    ''' </summary>
    Public pointArray As New List(Of sTopoPointType)
    ''' <summary>
    ''' The bounding box of this polygon sets the extent of every sweep line in generate and of the
    ''' grid in GetGridDensifyPoints; importFromDeepX also appends its vertices as points.
    ''' </summary>
    Public outerBound As New sPolylineType
    ''' <summary>
    ''' Running name for points made by testPointListPopulate; renum resets it to 1 and leaves it
    ''' one past the last name given.
    ''' </summary>
    Public counter As Integer = 0
    ''' <summary>
    ''' Polylines crossed by vertical sweep lines in generate; importFromDeepX also adds them to
    ''' breaklineEntitiesSource.
    ''' </summary>
    Public generatorSurfaces As New List(Of sPolylineType)
    ''' <summary>
    ''' Lines crossed by horizontal sweep lines in generate.
    ''' </summary>
    Public generatorSurfacesVertical As New List(Of slineType)
    Public deepXgen As deepSectionGenerator
    ''' <summary>
    ''' GetGridDensifyPoints also uses these polylines as areas where no grid point may fall, and
    ''' testWallListPopulate adds each wall outline here.
    ''' </summary>
    Public breaklineEntitiesSource As New List(Of sPolylineType) ' Breaklines to be DENSIFIED. It imports all original input geometries which united in the required breaklines.

    Public densifiers As New List(Of deepSectionGenerator.LinearDensifier)  'THIS IS NOT USED HERE!!!

    ''' <summary>
    ''' Collects candidate points in a local list and appends them to pointArray only at the end, so
    ''' existing points stay. It relies on outerBound, the generator lists and
    ''' breaklineEntitiesSource being filled first, as importFromDeepX does when generateSimpleDTM
    ''' is off.
    ''' </summary>
    Function generate(ByRef deepGenerator As deepSectionGenerator)

        Dim stepHorizontal As Double = deepGenerator.stepHorizontal
        Dim stepVertical As Double = deepGenerator.stepVertical

        Dim importedVertices As New List(Of sTopoPointType)

        'Adding breakline points to the importedVertices array
        For Each A As sPolylineType In breaklineEntitiesSource
            ' Every breakline vertex enters the point set unchanged.
            For Each vert As sVertexType In A.vertex
                Dim vertex As New sTopoPointType(vert)
                importedVertices.Add(vertex)
            Next

            'Calculate intersection points between breaklines
            For Each B As sPolylineType In breaklineEntitiesSource
                If A Is B Then Continue For
                ' A closed polyline gets one more segment index, for the segment that closes it.
                Dim lastSeg1 As Integer = A.maxVertex - 1
                If A.closed Then lastSeg1 += 1
                For indexseg1 As Integer = 0 To lastSeg1
                    Dim seg1 As slineType = A.getSegmentFromIndex(indexseg1)
                    Dim lastSeg2 As Integer = B.maxVertex - 1
                    If B.closed Then lastSeg2 += 1
                    For indexseg2 As Integer = 0 To lastSeg2
                        Dim seg2 As slineType = B.getSegmentFromIndex(indexseg2)
                        Dim newVertex As sVertexType = seg1.calcIntersectionWithLineContained(seg2, True, slineType.INCLUDE_NONE)
                        ' A Nothing result means the two segments do not meet, and nothing is
                        ' added.
                        If newVertex IsNot Nothing Then
                            Dim newImportVertex As New sTopoPointType(newVertex)
                            importedVertices.Add(newImportVertex)
                        End If
                    Next
                Next
            Next

        Next

        ' Sweep lines run across this box from edge to edge, so they reach every generator inside
        ' it.
        Dim boundBox As RectangleF = outerBound.getBoundBox

        'Calculate intersections from vertical linear generators
        For Each genPolyline As sPolylineType In generatorSurfaces
            ' For example, Left 0, Width 10 and step 2.5 give full-height lines at x = 0, 2.5, 5,
            ' 7.5 and 10. Every crossing with the polyline becomes a point.
            For xx = boundBox.Left To boundBox.Left + boundBox.Width Step stepHorizontal
                Dim vsegm As New slineType(xx, boundBox.Bottom, xx, boundBox.Bottom + boundBox.Height, "0", "ByLayer")
                Dim intersectionPoints As List(Of sVertexType) = genPolyline.calcIntersectPointsWithLine(vsegm)
                For Each pvert As sVertexType In intersectionPoints
                    importedVertices.Add(New sTopoPointType(pvert))
                Next
            Next
        Next

        'Calculate intersections from vertical linear generators
        For Each genLine As slineType In generatorSurfacesVertical
            ' These sweep lines are horizontal, span the full box width at each yy, and give at
            ' most one crossing per generator line.
            For yy = boundBox.Y To boundBox.Y + boundBox.Height Step stepVertical
                Dim vsegm As New slineType(boundBox.X, yy, boundBox.X + boundBox.Width, yy, "0", "ByLayer")
                Dim pvert As sVertexType = genLine.calcIntersectionWithLineContained(vsegm, False, slineType.INCLUDE_NONE)
                If pvert IsNot Nothing Then importedVertices.Add(New sTopoPointType(pvert))
            Next
        Next

        'Calculating a single dem line into the bottom of cross section

        Dim SegmDemline As New slineType(deepGenerator.piLeft, deepGenerator.piBottom, deepGenerator.piRight, deepGenerator.piBottom, "0", "ByLayer")
        ' Each vertical sweep line at the same x positions as above meets the bottom line from
        ' piLeft to piRight at piBottom. This gives one bottom point per column.
        For xx = boundBox.Left To boundBox.Left + boundBox.Width Step stepHorizontal
            Dim vsegm As New slineType(xx, boundBox.Bottom, xx, boundBox.Bottom + boundBox.Height, "0", "ByLayer")
            Dim pvert As sVertexType = SegmDemline.calcIntersectionWithLine(vsegm)
            importedVertices.Add(New sTopoPointType(pvert))
        Next

        ' Appended rather than assigned, so points already in pointArray, such as the outer
        ' boundary vertices, are kept.
        For Each impoint As sTopoPointType In importedVertices
            pointArray.Add(impoint)
        Next

    End Function


    ''' <summary>
    ''' When generateSimpleDTM is off, it runs generateFromProperties and then shares the
    ''' generator's lists by reference rather than copying them. In the simple case outerBound and
    ''' the other lists keep their current contents.
    ''' </summary>
    Function importFromDeepX(ByRef deepgen As deepSectionGenerator) As Boolean
        If Not deepgen.generateSimpleDTM Then

            'Extracts all hydrodem elements that will be united in the breaklines
            deepgen.generateFromProperties()
            outerBound = deepgen.outerBound
            generatorSurfaces = deepgen.generatorSurfaces
            generatorSurfacesVertical = deepgen.generatorSurfacesVertical
            breaklineEntitiesSource = deepgen.generatorBreaklines

            ' breaklineEntitiesSource is the same List object as deepgen.generatorBreaklines, so
            ' this AddRange also grows the generator's list. From here on the generator surfaces
            ' count as breaklines in generate and as exclusion areas in GetGridDensifyPoints.
            breaklineEntitiesSource.AddRange(deepgen.generatorSurfaces)
            densifiers = deepgen.densifiers
        End If

        ' From here pointArray is deepgen.pointArray itself, so the boundary vertices added below,
        ' and every later addition, also land in the generator's list.
        pointArray = deepgen.pointArray

        For Each pvert As sVertexType In outerBound.vertex
            Dim newImportVertex As New sTopoPointType(pvert)
            pointArray.Add(newImportVertex)
        Next

        deepXgen = deepgen

    End Function
#Region "Densifier"

    ''' <summary>
    ''' Builds the linear and grid densification points. It removes every grid point lying within
    ''' half the horizontal densify step of a linear point or an existing point, then appends both
    ''' sets. Linear points are never pruned. With stepDensifyHorizontal 2 the tolerance is 1.
    ''' </summary>
    Sub Densify(ByRef deepGenerator As deepSectionGenerator,
                flagCheckInsideBoundary As Boolean,
                flagCheckOutsideBounds As Boolean)
        Dim linPoints As List(Of sTopoPointType) = GetLinearDensifyPoints(deepGenerator)
        Dim gridPoints As List(Of sTopoPointType) = GetGridDensifyPoints(deepGenerator, flagCheckInsideBoundary, flagCheckOutsideBounds)
        ' If stepDensifyHorizontal is 0 or less, precision is not positive, and
        ' checkDuplicatePointsTwoArrays falls back to its 0.000001 tolerance.
        Dim precision As Double = deepGenerator.stepDensifyHorizontal / 2
        checkDuplicatePointsTwoArrays(linPoints, gridPoints, precision)
        checkDuplicatePointsTwoArrays(pointArray, gridPoints, precision)
        For Each p As sTopoPointType In linPoints
            pointArray.Add(p)
        Next
        For Each p As sTopoPointType In gridPoints
            pointArray.Add(p)
        Next
    End Sub
    ''' <summary>
    ''' For each densifier it builds layers of points on lines offset parallel to the start–end
    ''' segment. Optional quarter-circle fans of points can be added around either end.
    ''' </summary>
    Function GetLinearDensifyPoints(ByRef deepGenerator As deepSectionGenerator) As List(Of sTopoPointType)
        Dim LinearPoints As New List(Of sTopoPointType)
        For Each Densifier As deepSectionGenerator.LinearDensifier In deepGenerator.densifiers
            Dim seg As New slineType(Densifier.startPoint, Densifier.endPoint, "0", "ByLayer")
            Dim endToStart As sPolar = Densifier.endPoint.ThemBproper(Densifier.startPoint)
            ' Segment length, used to turn distances along the offset lines into fractions.
            Dim Distance As Double = endToStart.distance
            Dim firstDensity As Double = Densifier.FirstLayerDensity
            Dim generateSingleLayerForEven As Boolean = False
            Dim phase As Double = 0
            For row = 1 To Densifier.NumberOfLayers
                ' Spacing and layer gap both grow geometrically from row 1, so the first layer
                ' already has one Falloff factor. With FirstLayerDensity 2 and Falloff 1.5,
                ' spacing is 3 in row 1 and 4.5 in row 2.
                Dim layerDensity As Double = Densifier.FirstLayerDensity * Math.Pow(Densifier.Falloff, row)
                Dim layerDistance As Double = Densifier.InitialLayerDistance * Math.Pow(Densifier.Falloff, row)
                ' Even rows are shifted by half their spacing, so their points stagger against the
                ' rows beside them.
                If row Mod 2 = 0 Then
                    phase = layerDensity / 2
                Else
                    phase = 0
                End If
                ' With FirstLayerDistance 1, InitialLayerDistance 0.5 and Falloff 2, row 1 lies at
                ' 1 + 1·1 = 2 and row 2 at 1 + 2·2 = 5 from the segment.
                Dim DistanceLayer As Double = Densifier.FirstLayerDistance + layerDistance * row
                ' The positive and negative offsets give the two sides of the segment. The second
                ' side is used only when generateBothSides is set.
                Dim SegmentLayer As slineType = seg.calcOffset(DistanceLayer)
                Dim SegmentLayer2 As slineType = seg.calcOffset(-DistanceLayer)
                ' Rounded down after the phase, so no point passes the segment end, e.g. 10/2.25 =
                ' 4.44 gives 4. The loop below includes both ends, so that makes 5 points per side.
                Dim noOfVerts As Integer = Math.Floor((Distance - phase) / layerDensity)
                For ind = 0 To noOfVerts
                    Dim fractionalDistance As Double = phase + ind * layerDensity
                    Dim pp1 As sVertexType = SegmentLayer.getPointAtDistanceFraction(fractionalDistance / Distance)
                    LinearPoints.Add(New sTopoPointType(pp1))
                    If Densifier.generateBothSides Then
                        ' The other side is walked with the complementary fraction, so its points
                        ' run from the opposite end.
                        Dim pp2 As sVertexType = SegmentLayer2.getPointAtDistanceFraction((Distance - fractionalDistance) / Distance)
                        LinearPoints.Add(New sTopoPointType(pp2))
                    End If
                Next
                If Densifier.generateRadialStart Or Densifier.generateRadialEnd Then
                    ' Gives an arc spacing of about 4·layerDensity/π ≈ 1.27·layerDensity on the
                    ' circle of radius DistanceLayer. For example, density 1 and radius 2 give
                    ' 4/(2π) ≈ 0.637 rad.
                    Dim AngularStepRad As Double = 4 * layerDensity / (DistanceLayer * Math.PI)
                    If Densifier.generateRadialStart Then
                        ' Cap point on the segment's axis, DistanceLayer from the start along
                        ' endToStart's angle. The end cap below uses the opposite angle.
                        Dim pNewsS As sVertexType = Densifier.startPoint.themA_rad(endToStart.getAngleRad, DistanceLayer)
                        LinearPoints.Add(New sTopoPointType(pNewsS))
                    End If
                    If Densifier.generateRadialEnd Then
                        Dim pNewsE As sVertexType = Densifier.endPoint.themA_rad(endToStart.getAngleRad + Math.PI, DistanceLayer)
                        LinearPoints.Add(New sTopoPointType(pNewsE))
                    End If
                    ' Fans out from one step up to 1.05 steps short of π/2, so no fan point lands
                    ' next to where the offset lines begin. With a step of 0.637 the upper bound
                    ' is about 0.902, so only one angle per side is used.
                    For indAngular As Double = AngularStepRad To Math.PI / 2 - AngularStepRad * 1.05 Step AngularStepRad
                        If Densifier.generateRadialStart Then
                            Dim pNews As sVertexType = Densifier.startPoint.themA_rad(endToStart.getAngleRad - indAngular, DistanceLayer)
                            LinearPoints.Add(New sTopoPointType(pNews))
                            If Densifier.generateBothSides Then
                                Dim pNewsB As sVertexType = Densifier.startPoint.themA_rad(endToStart.getAngleRad + indAngular, DistanceLayer)
                                LinearPoints.Add(New sTopoPointType(pNewsB))
                            End If
                        End If
                        If Densifier.generateRadialEnd Then
                            Dim pNews As sVertexType = Densifier.endPoint.themA_rad(endToStart.getAngleRad + indAngular - Math.PI, DistanceLayer)
                            LinearPoints.Add(New sTopoPointType(pNews))
                            If Densifier.generateBothSides Then
                                Dim pNewsB As sVertexType = Densifier.endPoint.themA_rad(endToStart.getAngleRad - indAngular + Math.PI, DistanceLayer)
                                LinearPoints.Add(New sTopoPointType(pNewsB))
                            End If
                        End If
                    Next
                End If
            Next
        Next
        Return LinearPoints
    End Function
    ''' <summary>
    ''' Builds a staggered grid inside outerBound's bounding box, one step in from each edge. Each
    ''' point can be filtered by the outer boundary and by breakline areas.
    ''' </summary>
    Function GetGridDensifyPoints(ByRef deepGenerator As deepSectionGenerator,
                                  flagCheckInsideBoundary As Boolean,
                                  flagCheckOutsideBounds As Boolean) _
        As List(Of sTopoPointType)
        Dim stepHorizontal As Double = deepGenerator.stepDensifyHorizontal
        Dim stepVertical As Double = deepGenerator.stepDensifyVertical
        Dim boundBox As RectangleF = outerBound.getBoundBox
        Dim gridPoints As New List(Of sTopoPointType)
        Dim toggleOddEvenHorizontal As Boolean = True
        Dim phase As Double = 0
        ' The first column is at Left + step, and the last column is at or before Right − step.
        For xx = boundBox.Left + stepHorizontal To boundBox.Left + boundBox.Width - stepHorizontal Step stepHorizontal
            If toggleOddEvenHorizontal Then
                ' The first column and every second one after it are raised by half the vertical
                ' step. With stepVertical 2, those columns sit 1 unit higher.
                phase = stepVertical / 2
            Else
                phase = 0
            End If
            For yy = boundBox.Y + stepVertical To boundBox.Y + boundBox.Height - stepVertical Step stepVertical
                Dim pp As New sVertexType(xx, yy + phase, 0.0)
                Dim validPoint As Boolean = True
                If flagCheckInsideBoundary Then
                    ' Points outside the outer boundary are dropped.
                    If Not Me.outerBound.containsVertex(pp, True) Then
                        validPoint = False
                    End If
                End If
                ' Points inside any breakline polygon, including walls and generator surfaces, are
                ' dropped as well.
                If flagCheckOutsideBounds And validPoint Then
                    For Each pline As sPolylineType In Me.breaklineEntitiesSource
                        If pline.containsVertex(pp, False) Then
                            validPoint = False
                        End If
                    Next
                End If
                If validPoint Then gridPoints.Add(New sTopoPointType(pp))
            Next
            toggleOddEvenHorizontal = Not toggleOddEvenHorizontal
        Next
        Return gridPoints
    End Function

#End Region

    ''' <summary>
    ''' Pairwise scan of pointArray with a fixed 0.000001 tolerance. A point already marked for
    ''' removal is not used to mark others, so the first point of a coincident group survives.
    ''' </summary>
    Function checkDuplicatePoints() As Boolean

        Dim nodesToBeEliminated As New List(Of Integer)
        For ii As Integer = 0 To pointArray.Count - 1

            If nodesToBeEliminated.Contains(ii) Then Continue For
            For jj As Integer = 0 To pointArray.Count - 1
                If pointArray(ii) Is pointArray(jj) Then
                    Continue For
                End If
                If pointArray(ii).position.checkCoincidence(pointArray(jj).position, False, 0.000001) Then
                    nodesToBeEliminated.Add(jj)
                End If
            Next
        Next
        ' Removing from the highest index down keeps the indices that remain valid.
        nodesToBeEliminated.Sort()
        nodesToBeEliminated.Reverse()

        For Each ii As Integer In nodesToBeEliminated
            pointArray.RemoveAt(ii)
        Next


    End Function

    ''' <summary>
    ''' Removes from secondArray every entry that coincides with some entry of firstArray;
    ''' firstArray is never changed. The result is True once any removal is marked.
    ''' </summary>
    Function checkDuplicatePointsTwoArrays(ByRef firstArray As List(Of sTopoPointType),
                                           ByRef secondArray As List(Of sTopoPointType),
                                           Optional precision As Double = -1) As Boolean
        Dim nodesToBeEliminated As New List(Of Integer)
        checkDuplicatePointsTwoArrays = False
        For ii As Integer = 0 To firstArray.Count - 1
            For jj As Integer = 0 To secondArray.Count - 1
                If firstArray(ii) Is secondArray(jj) Then
                    Continue For
                End If
                Dim coincided As Boolean = False
                If precision > 0 Then
                    coincided = firstArray(ii).position.checkCoincidence(secondArray(jj).position, False, precision)
                Else
                    coincided = firstArray(ii).position.checkCoincidence(secondArray(jj).position, False, 0.000001)
                End If

                If coincided Then
                    ' This guard keeps an index from being listed twice, which would otherwise
                    ' remove an extra element in the loop below.
                    If Not nodesToBeEliminated.Contains(jj) Then
                        nodesToBeEliminated.Add(jj)
                        checkDuplicatePointsTwoArrays = True
                    End If
                End If
            Next
        Next
        ' Indices are removed in descending order so earlier removals do not shift later ones.
        nodesToBeEliminated.Sort()
        nodesToBeEliminated.Reverse()
        For Each ii As Integer In nodesToBeEliminated
            secondArray.RemoveAt(ii)
        Next

    End Function

    ''' <summary>
    ''' Fills the rectangle with a staggered grid: columns 0.6·resolutionDist apart, rows
    ''' resolutionDist apart, and every second column shifted up by half a row. With resolution 10,
    ''' columns fall at x0, x0+6, x0+12, and so on, and the second column starts at y0+5. Points are
    ''' named from counter, flagged isHT, appended to pointArray and also returned.
    ''' </summary>
    Function testPointListPopulate(ByRef bottomLeft As sVertexType, ByRef topRight As sVertexType, ByVal resolutionDist As Double) As List(Of sTopoPointType)
        Dim newPoints As New List(Of sTopoPointType)

        Dim togglePhase As Double = 0
        For xx = bottomLeft.x To topRight.x Step resolutionDist * 0.6
            For yy = bottomLeft.y + togglePhase To topRight.y Step resolutionDist
                Dim newPolyVertex As New sTopoPointType
                newPolyVertex.position = New sVertexType(xx, yy)
                newPolyVertex.name = counter
                newPolyVertex.isHT = True
                newPoints.Add(newPolyVertex)
                counter += 1
            Next
            If togglePhase > 0 Then
                togglePhase = 0
            Else
                togglePhase = resolutionDist / 2
            End If
        Next
        For Each nPoint As sTopoPointType In newPoints
            pointArray.Add(nPoint)
        Next
        Return newPoints
    End Function

    ''' <summary>
    ''' Places points on three parallel lines, the centre line and lines offset by ±width/2. Its
    ''' rectangle outline is added to breaklineEntitiesSource, so grid densification can keep points
    ''' out of the wall.
    ''' </summary>
    Function testWallListPopulate(ByRef bottom As sVertexType, ByRef top As sVertexType, ByVal width As Double, ByVal resolutionDist As Double) As List(Of sTopoPointType)
        Dim newPoints As New List(Of sTopoPointType)
        Dim togglePhase As Double = 0

        Dim segment As New slineType(bottom, top, "0", "ByLayer")
        Dim segmentLeft As slineType = segment.calcOffset(-width / 2)
        Dim segmentRight As slineType = segment.calcOffset(width / 2)

        ' The three points at the far end, vertex(1), are added first, because the loop below
        ' stops short of it.
        newPoints.Add(New sTopoPointType(segmentLeft.vertex(1)))
        newPoints.Add(New sTopoPointType(segment.vertex(1)))
        newPoints.Add(New sTopoPointType(segmentRight.vertex(1)))

        ' For example, length 10 and resolutionDist 3 give loc = 0, 3, 6 and 9 (bound 9.997),
        ' which is 4 triples plus the end triple, or 15 points.
        Dim totalLength As Double = segment.length

        ' resolutionDist must be positive, because a zero Step never ends the loop. The loop stops
        ' short of the far end, which has its points already.
        For loc As Double = 0 To segment.length - resolutionDist / 1000 Step resolutionDist
            Dim pointLeft As sVertexType = segmentLeft.getPointAtDistanceFraction(loc / totalLength)
            Dim pointCenter As sVertexType = segment.getPointAtDistanceFraction(loc / totalLength)
            Dim pointRight As sVertexType = segmentRight.getPointAtDistanceFraction(loc / totalLength)
            newPoints.Add(New sTopoPointType(pointLeft))
            newPoints.Add(New sTopoPointType(pointCenter))
            newPoints.Add(New sTopoPointType(pointRight))
        Next

        For Each nPoint As sTopoPointType In newPoints
            pointArray.Add(nPoint)
        Next
        ' Closed rectangle built from both offset lines: the left line from start to end, then the
        ' right line from end back to start.
        Dim wallPoly As New sPolylineType
        wallPoly.closed = True
        wallPoly.color = 122
        wallPoly.addVertex(segmentLeft.vertex(0))
        wallPoly.addVertex(segmentLeft.vertex(1))
        wallPoly.addVertex(segmentRight.vertex(1))
        wallPoly.addVertex(segmentRight.vertex(0))
        breaklineEntitiesSource.Add(wallPoly)
        Return newPoints
    End Function

    ''' <summary>
    ''' Names the points 1 to n in list order. Points made later by testPointListPopulate carry on
    ''' from n + 1.
    ''' </summary>
    Sub renum()
        counter = 1
        For Each mpoint As sTopoPointType In pointArray
            mpoint.name = counter
            counter += 1
        Next

    End Sub

End Class


'here we define a dtm vertex object with an id. Any qualifiers (type/entity) must be in a subclass
Public Class sDtmVertexL
    Inherits sVertexType

    Property id As Integer
    Property name As String

    Sub New()


    End Sub

    Function clone() As sDtmVertexL
        ' MemberwiseClone makes a shallow copy, so reference-type members are shared with the
        ' original.
        Return MyBase.MemberwiseClone
    End Function

End Class

''' <summary>
''' Triangle held as three indices into a terrain point list passed in by the caller. Its geometry
''' is rebuilt from that list on each call.
''' </summary>
Public Class sDtmTriangleL


    ''' <summary>
    ''' These indices must be valid in the terrainPoints list given to getTrianglePoly, or its
    ''' indexing throws.
    ''' </summary>
    Property v0 As Long
    Property v1 As Long
    Property v2 As Long
    Property id As Integer
    Property isActive As Boolean = True

    Sub New()

    End Sub

    Friend Function getTrianglePoly(ByRef terrainPoints As List(Of sDtmVertexL)) As sPolylineType
        ' Each call builds a new closed three-vertex polyline from the current terrain points.
        Dim triPoly As New sPolylineType("TRIANGLES", 5)

        triPoly.addVertex(terrainPoints(v0))
        triPoly.addVertex(terrainPoints(v1))
        triPoly.addVertex(terrainPoints(v2))
        triPoly.closed = True
        Return triPoly
    End Function

    '  function to get a vertex based on its index (0, 1 or 2)
    '  returns a sDtmVertexL object or nothing
    Friend Function getVertex(triangleVertexIndex As Integer, ByRef terrainPoints As List(Of sDtmVertexL)) As sDtmVertexL
        ' result stays Nothing when the index is outside 0–2 or the stored vertex index is outside
        ' terrainPoints.
        Dim result As sDtmVertexL
        Dim vertexArrayIndex As Integer
        If triangleVertexIndex >= 0 And triangleVertexIndex <= 2 Then
            Select Case triangleVertexIndex
                Case 0
                    vertexArrayIndex = v0
                Case 1
                    vertexArrayIndex = v1
                Case 2
                    vertexArrayIndex = v2
            End Select
            If vertexArrayIndex >= 0 And vertexArrayIndex < terrainPoints.Count Then
                result = terrainPoints(vertexArrayIndex)
            End If
        End If
        Return result
    End Function

    Friend Function getCentroid(ByRef terrainPoints As List(Of sDtmVertexL)) As sVertexType
        ' Builds a fresh triangle polyline on every call, so the result follows any change to
        ' terrainPoints.
        Return getTrianglePoly(terrainPoints).getCentroid
    End Function

    Friend Function getArea(ByRef terrainPoints As List(Of sDtmVertexL)) As Double
        Return getTrianglePoly(terrainPoints).getArea
    End Function


End Class
