''' <summary>
''' Holds a terrain model: points keyed by integer id, triangles taken from a Delaunay run, and an
''' edge dictionary whose entries record up to two adjacent triangle ids. Triangulate fills the
''' triangles, keeping only those built from input points and marking those whose centroid falls
''' outside the boundary as inactive. It then rebuilds the edges and marks those crossing breaklines
''' that are not already edges. flipAffectedEdges swaps such diagonals, calculateIso cuts contour
''' segments from height-sorted triangles, and generateIsoPoly links those segments end to end. Most
''' mutators set cacheDirty, so drawTriangles rebuilds the drawable collection through render only
''' when something changed.
''' </summary>
Public Class classDTM
    Implements vertexProvider


    ''' <summary>
    ''' Stores the two vertex ids smaller first, so New edgeKey(7, 3) and New edgeKey(3, 7) both
    ''' hold v0 = 3, v1 = 7 and find the same dictionary entry for an edge in either direction.
    ''' </summary>
    Structure edgeKey
        Property v0 As Integer
        Property v1 As Integer

        Sub New(vv0 As Integer, vv1 As Integer)
            If vv0 <= vv1 Then
                v0 = vv0
                v1 = vv1
            Else
                v0 = vv1
                v1 = vv0
            End If
        End Sub
    End Structure
    ''' <summary>
    ''' A terrain or contour point; the base sVertexType carries x, y, z, and id is the key it is
    ''' stored under in terrainIsoPoints.
    ''' </summary>
    Public Class sIsoVertex
        Inherits sVertexType
        Implements searchableByPosition
        Friend Property id As Integer
        Friend Property name As String
        Friend Property duplicateOf As Integer
        Friend Property belongsToDtmEdge As New List(Of Integer)
        Friend Property belongsToIsoEdge As New List(Of Integer)
        Friend Property belongsToTriangle As New List(Of Integer)
        Sub New()
        End Sub

        ''' <summary>
        ''' Copies position and name only; id stays 0 until the caller assigns it, as
        ''' importTerrainFromPoints does.
        ''' </summary>
        Sub New(fromVer As sTopoPointType)
            MyBase.x = fromVer.position.x
            MyBase.y = fromVer.position.y
            MyBase.z = fromVer.position.z
            Me.name = fromVer.name

        End Sub
        ''' <summary>
        ''' With ignoreZ the copy is flattened to z = 0, which the triangle polygons use so that
        ''' centroid, area and boundary tests work in plan.
        ''' </summary>
        Friend Function getPositionVertex(ignoreZ As Boolean) As sVertexType
            If ignoreZ Then
                Return New sVertexType(Me.x, Me.y, 0)
            Else
                Return New sVertexType(Me.x, Me.y, Me.z)
            End If

        End Function

        ''' <summary>
        ''' MemberwiseClone is shallow, so the clone shares the three belongsTo lists with the
        ''' original.
        ''' </summary>
        Friend Function clone() As sIsoVertex
            Return MemberwiseClone()
        End Function

        ''' <summary>
        ''' Returns this instance itself rather than a copy, so changes to the result move the
        ''' point.
        ''' </summary>
        Public Function getPosition() As sVertexType Implements searchableByPosition.getPosition
            Return Me
        End Function
    End Class
    ''' <summary>
    ''' One contour piece inside one triangle; v0 and v1 index into isoVertex, and parentTri is the
    ''' id of the triangle that produced it.
    ''' </summary>
    Friend Class sIsoSegment
        Friend v0, v1, parentTri As Long
        ''' <summary>
        ''' fillP holds the triangle's lowest vertex id when the second point lies on the v0–v1
        ''' edge, and its highest vertex id when it lies on v1–v2.
        ''' </summary>
        Friend fillP As Long
        ''' <summary>
        ''' prevSeg and nextSeg are indices into isoSeg set by generateIsoPoly, -1 meaning unlinked;
        ''' tagged counts how many links the segment has received.
        ''' </summary>
        Friend prevSeg As Long = -1
        Friend nextSeg As Long = -1
        Friend tagged As Integer = 0
    End Class
    ''' <summary>
    ''' A mesh edge or breakline between two vertex ids; unlike edgeKey it keeps the vertex order it
    ''' was built with.
    ''' </summary>
    Friend Class dtmEdge
        Friend v0, v1 As Long
        ''' <summary>
        ''' Ids of up to two adjacent triangles, -1 for an empty slot; a filled slot is always kept
        ''' in position 0, and an edge with one empty slot lies on the outer rim of the mesh.
        ''' </summary>
        Friend trig() As Integer = {-1, -1}
        Friend tagged As Boolean = True
        ''' <summary>
        ''' isAffected is set by getAffectedEdges on mesh edges that cross an unsatisfied breakline;
        ''' isSatisfied is set on breaklines that already coincide with a mesh edge.
        ''' </summary>
        Friend isAffected As Boolean = False
        Friend isSatisfied As Boolean = False
        Friend Sub New(vv0 As Integer, vv1 As Integer)
            v0 = vv0
            v1 = vv1
        End Sub
        ''' <summary>
        ''' Returns Nothing when either id is negative; otherwise both ids must be keys of
        ''' terrainIsoPoints or the lookup throws.
        ''' </summary>
        Friend Function getEdgeLine(ByRef terrainPoints As Dictionary(Of Integer, classDTM.sIsoVertex)) As slineType
            If v0 < 0 Or v1 < 0 Then Return Nothing
            Return New slineType(terrainPoints.Item(v0), terrainPoints(v1), "TRIANGLES", 5)
        End Function
        ''' <summary>
        ''' Rejects a triangle already recorded and a third triangle, and fills slot 0 first:
        ''' {-1,-1} plus 4 gives {4,-1}, plus 9 gives {4,9}, and adding 11 then returns False.
        ''' </summary>
        Friend Function addToTriangle(index As Integer) As Boolean
            If trig(0) = index Or trig(1) = index Then Return False
            If trig(0) > -1 And trig(1) > -1 Then Return False
            If trig(0) > -1 Then trig(1) = index Else trig(0) = index
            Return True
        End Function
        Friend Function getKey() As edgeKey
            Return New edgeKey(v0, v1)
        End Function
        ''' <summary>
        ''' Shifts slot 1 down when slot 0 is removed, so {4,9} minus 4 becomes {9,-1}; an id that
        ''' is not present returns False and changes nothing.
        ''' </summary>
        Friend Function removeFromTriangle(index As Integer) As Boolean
            If trig(0) = index Then
                trig(0) = trig(1)
                trig(1) = -1
                Return True
            ElseIf trig(1) = index Then
                trig(1) = -1
                Return True
            End If
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Three vertex ids plus an id; type is 0 for triangulated, 1 for flip-created and 2 for
    ''' imported triangles, and render picks colour and layer from it.
    ''' </summary>
    Friend Class dtmTriangle
        Friend v0, v1, v2 As Long
        Friend id As Integer
        Friend type As Integer = 0
        Friend isActive As Boolean = True

        Sub New(vv0 As Integer, vv1 As Integer, vv2 As Integer, trigID As Integer)
            v0 = vv0
            v1 = vv1
            v2 = vv2
            Me.id = trigID
        End Sub
        Sub New(inTrig As classDelaunay.sTriangle, trigID As Integer)
            v0 = inTrig.v0
            v1 = inTrig.v1
            v2 = inTrig.v2
            Me.id = trigID
        End Sub
        ''' <summary>
        ''' A compare-and-swap network that leaves z(v0) &lt;= z(v1) &lt;= z(v2); calculateIso
        ''' depends on v0 being lowest and v2 highest. For heights 5, 1, 3 the second swap gives 3,
        ''' 1, 5, the third gives 1, 3, 5, and the last check leaves that order. Ties keep their
        ''' order because the tests are strict.
        ''' </summary>
        Sub sortTriangleVectors(ByRef terrainPoints As Dictionary(Of Integer, classDTM.sIsoVertex))
            Dim v3 As Long
            If terrainPoints(v2).z < terrainPoints(v1).z Then
                v3 = v1
                v1 = v2
                v2 = v3
            End If
            If terrainPoints(v2).z < terrainPoints(v0).z Then
                v3 = v0
                v0 = v2
                v2 = v3
            End If
            If terrainPoints(v1).z < terrainPoints(v0).z Then
                v3 = v0
                v0 = v1
                v1 = v3
            End If

            If terrainPoints(v2).z < terrainPoints(v1).z Then
                v3 = v1
                v1 = v2
                v2 = v3
            End If

        End Sub
        ''' <summary>
        ''' Edge 0 is v0–v1, 1 is v1–v2 and 2 is v2–v0; any other index yields the key (0, 0).
        ''' </summary>
        Friend Function getEdgeKey(edgeIndex As Integer) As edgeKey
            If edgeIndex = 0 Then Return New edgeKey(v0, v1)
            If edgeIndex = 1 Then Return New edgeKey(v1, v2)
            If edgeIndex = 2 Then Return New edgeKey(v2, v0)
            Return New edgeKey(0, 0)
        End Function
        ''' <summary>
        ''' Same edge numbering as getEdgeKey, except that any index other than 1 or 2 yields the
        ''' v0–v1 edge.
        ''' </summary>
        Friend Function getEdge(edgeIndex As Integer) As dtmEdge

            If edgeIndex = 1 Then Return New dtmEdge(v1, v2)
            If edgeIndex = 2 Then Return New dtmEdge(v2, v0)
            Return New dtmEdge(v0, v1)

        End Function
        ''' <summary>
        ''' A shared edge already in the dictionary just gains this triangle id, so registering both
        ''' neighbours of an edge fills its two slots. Registering the same triangle twice changes
        ''' nothing, because addToTriangle rejects duplicates.
        ''' </summary>
        Friend Sub registerEdges(ByRef edgeDictionary As Dictionary(Of edgeKey, dtmEdge))
            For i As Integer = 0 To 2
                Dim ekey As edgeKey = getEdgeKey(i)
                If edgeDictionary.ContainsKey(ekey) Then
                    edgeDictionary.Item(ekey).addToTriangle(id)
                Else
                    Dim dtme As dtmEdge = getEdge(i)
                    dtme.addToTriangle(id)
                    edgeDictionary.Add(ekey, dtme)
                End If
            Next

        End Sub
        ''' <summary>
        ''' Removes only this triangle's id; the edge entries stay in the dictionary even when both
        ''' slots end up empty.
        ''' </summary>
        Friend Sub unregisterEdges(ByRef edgeDictionary As Dictionary(Of edgeKey, dtmEdge))
            For i As Integer = 0 To 2
                Dim ekey As edgeKey = getEdgeKey(i)
                If edgeDictionary.ContainsKey(ekey) Then
                    edgeDictionary.Item(ekey).removeFromTriangle(id)
                End If
            Next

        End Sub
        ''' <summary>
        ''' Marks which of the three vertices match an edge endpoint and returns the first unmarked
        ''' one; for triangle (2, 5, 8) and edge (5, 8) it returns 2, and with fewer than two
        ''' matches it returns -1.
        ''' </summary>
        Friend Function getOppositeVertex(ByRef edge As dtmEdge) As Integer
            Dim v() As Integer = {v0, v1, v2}
            Dim vCheck() As Integer = {0, 0, 0}
            For i As Integer = 0 To 2
                If v(i) = edge.v0 Or v(i) = edge.v1 Then
                    vCheck(i) += 1
                End If
            Next
            If vCheck(0) + vCheck(1) + vCheck(2) < 2 Then Return -1
            For i As Integer = 0 To 2
                If vCheck(i) = 0 Then Return v(i)
            Next

        End Function
        ''' <summary>
        ''' Builds the closed flat polygon on layer TRIANGLES that centroid, area and drawing are
        ''' taken from, so those measures ignore height.
        ''' </summary>
        Friend Function getTrianglePoly(ByRef terrainPoints As Dictionary(Of Integer, classDTM.sIsoVertex)) As sPolylineType
            Dim pVertex As New sPolylineType("TRIANGLES", 5)
            pVertex.addVertex(terrainPoints(v0).getPositionVertex(True))
            pVertex.addVertex(terrainPoints(v1).getPositionVertex(True))
            pVertex.addVertex(terrainPoints(v2).getPositionVertex(True))
            pVertex.closed = True
            Return pVertex

        End Function
        Friend Function getCentroid(ByRef terrainPoints As Dictionary(Of Integer, classDTM.sIsoVertex)) As sVertexType
            Return getTrianglePoly(terrainPoints).getCentroid
        End Function
        Friend Function getArea(ByRef terrainPoints As Dictionary(Of Integer, classDTM.sIsoVertex)) As Double
            Return getTrianglePoly(terrainPoints).getArea
        End Function
        ''' <summary>
        ''' Without a boundary isActive is left as it was and returned; otherwise the result follows
        ''' whether the flat centroid lies inside the boundary.
        ''' </summary>
        Friend Function setInBoundary(ByRef terrainPoints As Dictionary(Of Integer, classDTM.sIsoVertex), boundary As sPolylineType) As Boolean
            If Not boundary Is Nothing Then
                If Not boundary.containsVertex(getCentroid(terrainPoints), False) Then
                    Me.isActive = False
                Else
                    isActive = True

                End If
            End If
            Return isActive

        End Function
        Friend Function getLiteTriangle()
            Dim tD As New sDtmTriangleL
            tD.v0 = v0
            tD.v1 = v1
            tD.v2 = v2
            tD.id = id
            tD.isActive = isActive

            Return tD
        End Function


    End Class
    ''' <summary>
    ''' Replaced with a fresh instance by every Triangulate; triangleToFaceDXF reads the raw
    ''' triangles kept in it.
    ''' </summary>
    Friend delaunyTriangulator As New classDelaunay
    Friend terrainIsoPoints As New Dictionary(Of Integer, sIsoVertex)
    ''' <summary>
    ''' Keyed by triangle id; dtmEdge.trig stores these keys.
    ''' </summary>
    Friend triangleDictionary As New Dictionary(Of Integer, dtmTriangle)
    ''' <summary>
    ''' Rebuilt wholesale by populateEdgeDictionary whenever triangles change, so its contents are
    ''' derived from triangleDictionary.
    ''' </summary>
    Friend edgeDictionary As New Dictionary(Of edgeKey, dtmEdge)
    ''' <summary>
    ''' Spatial search over this object's points through the vertexProvider members; it must be
    ''' rebuilt with generateSortedLists after the points change, as pointIDandSort does.
    ''' </summary>
    Friend sorted As vertex3DBinarySearch = New vertex3DBinarySearch(Me)
    Private flagDTMInitialized As Boolean = False
    Friend breaklineEntitiesSource As New List(Of sPolylineType)
    Friend breaklinePairsSource As New List(Of dtmEdge)
    ''' <summary>
    ''' Breakline edges by normalised key, regenerated from the two source lists by
    ''' generateBreakLinesFromSource.
    ''' </summary>
    Friend breakLines As New Dictionary(Of edgeKey, dtmEdge)
    Friend boundary As sPolylineType
    ''' <summary>
    ''' isoSeg and isoVertex are assigned together by calculateIso, and isoSeg indices only make
    ''' sense against that same isoVertex list.
    ''' </summary>
    Friend isoSeg As List(Of sIsoSegment)
    Friend isoVertex As List(Of sIsoVertex)
    Friend maxIsoSeg As Long
    Friend maxIsoVer As Long
    ''' <summary>
    ''' Contour interval; calculateIso draws contours at whole multiples of it.
    ''' </summary>
    Friend isodiastash As Double = 0.5
    ''' <summary>
    ''' fl_DTMcalculated gates calculateIso and edge drawing, fl_drawTri gates triangle drawing, and
    ''' fl_drawIso is set once contours exist.
    ''' </summary>
    Friend fl_fillTri, fl_drawTri, fl_drawIso, fl_DTMcalculated As Boolean
    ''' <summary>
    ''' Starts True so the first drawTriangles call builds dtmBlock through render before drawing
    ''' it.
    ''' </summary>
    Friend cacheDirty As Boolean = True
    Protected boundBox As RectangleF
    ''' <summary>
    ''' Returns 0 both for an empty dictionary and when the highest key is 0; flipAffectedEdges adds
    ''' 1 to obtain fresh ids.
    ''' </summary>
    Friend Function getMaxTriangleID() As Integer
        Dim maxid As Integer = 0
        For Each ptri As KeyValuePair(Of Integer, dtmTriangle) In Me.triangleDictionary
            If maxid < ptri.Key Then maxid = ptri.Key
        Next
        Return maxid
    End Function
    ''' <summary>
    ''' Replaces points and triangles with the lite copy and marks every triangle as imported type
    ''' 2. It rebuilds edges and affected marks and sets the calculated flags, so no triangulation
    ''' is run and the result is rendered at once.
    ''' </summary>
    Friend Sub importFromDTMlite(ByRef dtmLite As sDtmLite)
        terrainIsoPoints.Clear()
        Dim i As Integer = 0
        For Each dtmv As sDtmVertexL In dtmLite.vertexList
            Dim v As New sIsoVertex
            v.id = dtmv.id
            v.name = dtmv.name
            v.x = dtmv.x
            v.y = dtmv.y
            v.z = dtmv.z
            terrainIsoPoints.Add(v.id, v)
        Next
        triangleDictionary.Clear()
        For Each dtmt As sDtmTriangleL In dtmLite.triangleList
            Dim v As New dtmTriangle(dtmt.v0, dtmt.v1, dtmt.v2, dtmt.id)
            v.isActive = True
            v.type = 2
            triangleDictionary.Add(v.id, v)
        Next

        ' Edges must exist before getAffectedEdges can compare them with the existing breakLines.
        populateEdgeDictionary()
        getAffectedEdges()
        flagDTMInitialized = True
        fl_DTMcalculated = True
        fl_drawTri = True
        cacheDirty = True
        Me.render()
    End Sub
    ''' <summary>
    ''' Points get consecutive ids from the starting value computed below; clearing the initialised
    ''' flag makes the next Triangulate renumber, re-sort and regenerate breaklines.
    ''' </summary>
    Friend Sub importTerrainFromPoints(pointArray As List(Of sTopoPointType), append As Boolean)
        If append = False Then terrainIsoPoints.Clear()
        ' With existing keys {0, 3, 7} new ids start at 8; an empty dictionary starts at 0.
        Dim i As Integer = If(terrainIsoPoints.Count > 0, terrainIsoPoints.Keys.Max + 1, 0)
        For Each pt As sTopoPointType In pointArray
            Dim v As New sIsoVertex(pt)
            ' Appended points take ids after the highest one present.
            v.id = i
            terrainIsoPoints.Add(v.id, v)
            i = i + 1

        Next
        flagDTMInitialized = False
        cacheDirty = True
    End Sub
    ''' <summary>
    ''' Assigns ids 0, 1, 2… in dictionary enumeration order without changing the keys, then
    ''' rebuilds the sorted search lists.
    ''' </summary>
    Friend Function pointIDandSort()
        Dim i As Integer = 0
        For Each spoint As KeyValuePair(Of Integer, sIsoVertex) In Me.terrainIsoPoints
            spoint.Value.id = i
            i += 1
        Next
        sorted.generateSortedLists()

    End Function
    ''' <summary>
    ''' Stores the polyline reference only; breakLines does not change until
    ''' generateBreakLinesFromSource runs.
    ''' </summary>
    Friend Function addBreaklineSource(ByRef poly As sPolylineType) As Boolean
        breaklineEntitiesSource.Add(poly)
        cacheDirty = True
    End Function
    ''' <summary>
    ''' Splits the straight line between points p1 and p2 at every point lying on it. Candidates
    ''' come from the sorted range search; each one is kept if it is within 0.001 of the line and
    ''' its distance from p1 is above 0 and below the full length. The kept points are ordered by
    ''' that distance.
    ''' </summary>
    Friend Function getEdgesBetween(p1 As Integer, p2 As Integer) As List(Of dtmEdge)
        Dim v0 As sVertexType = terrainIsoPoints(p1)
        Dim v1 As sVertexType = terrainIsoPoints(p2)
        Dim ptlist As List(Of Integer) = sorted.findPointsInRange(v0, v1, False)
        Dim sline As New slineType(v0, v1, "0", "ByLayer")
        Dim distlist As New List(Of Tuple(Of Integer, Double))
        Dim sP0p2 As Double = v0.distanceToVertex(v1)
        For Each p As Integer In ptlist
            If sline.pointOnWhichSide(terrainIsoPoints(p), 0.001) = 0 Then
                Dim sPp0 As Double = v0.distanceToVertex(terrainIsoPoints(p))
                If sPp0 > 0 And sPp0 < sP0p2 Then
                    Dim dp As New Tuple(Of Integer, Double)(p, sPp0)
                    distlist.Add(dp)
                End If
            End If
        Next
        ''sort
        distlist.Sort(Function(pt1, pt2) pt1.Item2.CompareTo(pt2.Item2))
        Dim elist As New List(Of dtmEdge)
        ' Chains p1, the ordered points, then p2: points 4 at distance 2 and 6 at distance 5
        ' between 1 and 9 give edges (1,4), (4,6) and (6,9); with no points between, a single edge
        ' p1–p2 results.
        If distlist.Count > 0 Then
            elist.Add(New dtmEdge(p1, distlist(0).Item1))
            For i As Integer = 0 To distlist.Count - 2
                elist.Add(New dtmEdge(distlist(i).Item1, distlist(i + 1).Item1))
            Next
            elist.Add(New dtmEdge(distlist(distlist.Count - 1).Item1, p2))

        Else
            elist.Add(New dtmEdge(p1, p2))
        End If
        cacheDirty = True
        Return elist
    End Function
    ''' <summary>
    ''' Rebuilds breakLines from the source polylines and explicit pairs; it needs the sorted lists
    ''' to be current, since polyline corners are matched to existing points by x and y.
    ''' </summary>
    Friend Function generateBreakLinesFromSource(flagIncludePointsBetween As Boolean)


        breakLines.Clear()
        For Each bePair As sPolylineType In Me.breaklineEntitiesSource
            Dim poly As New List(Of Integer)
            For Each corner As sPolylineVertexType In bePair.vertex
                ' Each corner is snapped to a point id within 0.01 in plan; a corner with no match
                ' yields a negative id.
                Dim cor As Integer = sorted.findPointID(corner.x, corner.y, 0, False, 0.01)

                poly.Add(cor)
            Next
            ' A closed polyline repeats its first corner, so the closing side also becomes a
            ' breakline.
            If bePair.closed = True And bePair.vertex.Count > 0 Then
                poly.Add(poly(0))
            End If
            For i As Integer = 0 To poly.Count - 2
                ' Any segment with an unmatched corner is dropped; with the flag set the segment
                ' is split at points lying on it, and edges already stored under the same key are
                ' left as they were.
                If poly(i) > -1 And poly(i + 1) > -1 Then
                    If flagIncludePointsBetween = True Then
                        For Each edge As dtmEdge In getEdgesBetween(poly(i), poly(i + 1))
                            Dim eKey As edgeKey = edge.getKey
                            If Not Me.breakLines.ContainsKey(eKey) Then
                                breakLines.Add(eKey, edge)

                            Else

                            End If
                        Next
                    Else

                        Dim edge As New dtmEdge(poly(i), poly(i + 1))
                        Dim eKey As edgeKey = edge.getKey
                        If Not Me.breakLines.ContainsKey(eKey) Then
                            breakLines.Add(eKey, edge)
                        End If
                    End If
                End If
            Next
        Next
        ' The pairs are added once, after the source polylines, whether or not there are any.
        For Each dl As dtmEdge In Me.breaklinePairsSource

            ' Copies only the vertex ids, so the stored breakline starts with fresh flags
            ' regardless of the source pair's.
            Dim edge As New dtmEdge(dl.v0, dl.v1)
            Dim eKey As edgeKey = edge.getKey
            If Not Me.breakLines.ContainsKey(eKey) Then
                breakLines.Add(eKey, edge)

            End If
        Next


        cacheDirty = True

        Return True
    End Function
    ''' <summary>
    ''' Order matters: ids and sorted lists must be rebuilt before breakline generation can snap
    ''' corners to points. Always returns False.
    ''' </summary>
    Friend Function initialize() As Boolean
        Me.pointIDandSort()
        Me.generateBreakLinesFromSource(True)
        flagDTMInitialized = True
        cacheDirty = True
        Return False
    End Function
    ''' <summary>
    ''' Triangulates the current points, keeps triangles made only of input points, sorts each
    ''' triangle's vertices by height, and deactivates triangles whose centroid is outside the
    ''' boundary. It then rebuilds edges and marks edges crossing breaklines.
    ''' </summary>
    Friend Function Triangulate() As Integer

        delaunyTriangulator = New classDelaunay
        If Not flagDTMInitialized Then Me.initialize()
        delaunyTriangulator.importTerrainFromPoints(terrainIsoPoints)
        delaunyTriangulator.Triangulate()
        triangleDictionary.Clear()
        Dim pcount As Integer = 0
        ' The triangulator's vertex indices are matched against the count of input points, so any
        ' index above count - 1 marks a triangle that uses a point not in terrainIsoPoints.
        Dim maxv As Integer = terrainIsoPoints.Count - 1
        For i As Integer = 0 To delaunyTriangulator.maxTriangles

            'only triangles comprized if input pts
            If delaunyTriangulator.triangles(i).v0 > maxv Or delaunyTriangulator.triangles(i).v1 > maxv Or delaunyTriangulator.triangles(i).v2 > maxv Then Continue For

            ' Surviving triangles get consecutive ids 0, 1, 2…, independent of the triangulator's
            ' own numbering.
            Dim tri As New dtmTriangle(delaunyTriangulator.triangles(i), pcount)
            ' Sorting here gives calculateIso its lowest-to-highest vertex order.
            tri.sortTriangleVectors(Me.terrainIsoPoints)
            Dim pc As sVertexType = tri.getTrianglePoly(terrainIsoPoints).getCentroid
            'check if the centroid lies in the boundary
            If Not boundary Is Nothing Then
                If Not boundary.containsVertex(pc, True) Then tri.isActive = False
            End If
            triangleDictionary.Add(tri.id, tri)
            pcount += 1
        Next
        ' Edges are rebuilt only after all triangles exist, so every shared edge receives both
        ' triangle ids.
        populateEdgeDictionary()
        getAffectedEdges()
        fl_DTMcalculated = True
        cacheDirty = True
    End Function


    ''' <summary>
    ''' Includes inactive triangles, so edges around them are still registered and drawn.
    ''' </summary>
    Friend Sub populateEdgeDictionary()
        edgeDictionary.Clear()
        For Each tri As KeyValuePair(Of Integer, dtmTriangle) In triangleDictionary
            tri.Value.registerEdges(Me.edgeDictionary)
        Next

    End Sub

    ''' <summary>
    ''' First marks breaklines that already exist as mesh edges as satisfied. Then each mesh edge is
    ''' tested against every unsatisfied breakline for an intersection. A key is added once per
    ''' breakline it crosses, so it can appear more than once in the result. Flags are only set
    ''' here, never cleared.
    ''' </summary>
    Friend Function getAffectedEdges() As List(Of edgeKey)
        Dim edgeAffected As New List(Of edgeKey)
        For Each bdBreak As KeyValuePair(Of edgeKey, dtmEdge) In Me.breakLines
            Dim dedge As dtmEdge = bdBreak.Value
            If edgeDictionary.ContainsKey(New edgeKey(dedge.v0, dedge.v1)) Then

                dedge.isSatisfied = True
            End If
        Next
        For Each dedge As KeyValuePair(Of edgeKey, dtmEdge) In Me.edgeDictionary
            Dim slinedtm As slineType = dedge.Value.getEdgeLine(Me.terrainIsoPoints)
            For Each bdBreak As KeyValuePair(Of edgeKey, dtmEdge) In Me.breakLines
                Dim bdedge As dtmEdge = bdBreak.Value
                If bdedge.isSatisfied Then Continue For
                Dim sLineBD As slineType = bdedge.getEdgeLine(Me.terrainIsoPoints)

                If Not sLineBD Is Nothing Then
                    ' getEdgeLine returns Nothing for negative ids, which is why the breakline
                    ' line is checked before the intersection test.
                    If Not sLineBD.calcIntersectionWithLineContained(slinedtm, True, slineType.INCLUDE_NONE) Is Nothing Then
                        dedge.Value.isAffected = True
                        edgeAffected.Add(dedge.Key)
                    End If
                End If
            Next
        Next
        Return edgeAffected
    End Function

    ''' <summary>
    ''' For each listed edge shared by two triangles, it builds the two triangles on the other
    ''' diagonal, which joins the two opposite vertices. Returns how many flips were rejected.
    ''' </summary>
    Friend Function flipAffectedEdges(ByRef edgelist As List(Of edgeKey)) As Integer
        Dim trigTagged As New List(Of Integer)
        Dim i As Integer = 0
        For Each ekey As edgeKey In edgelist
            If edgeDictionary.ContainsKey(ekey) Then
                Dim de As dtmEdge
                de = edgeDictionary.Item(ekey)
                Dim tr0 As Integer = de.trig(0)
                Dim tr1 As Integer = de.trig(1)
                ' Rim edges and edges already flipped earlier in this loop have an empty slot and
                ' are skipped, so duplicate keys in the list do no harm.
                If tr0 < 0 Then
                    Continue For
                ElseIf tr1 < 0 Then
                    Continue For

                End If

                Dim trigAreaBefore As Double = triangleDictionary(tr0).getArea(Me.terrainIsoPoints) + triangleDictionary(tr1).getArea(Me.terrainIsoPoints)
                ' Old triangles stay in the dictionary until after the loop, so each new max
                ' lookup also counts them and the ids of the two new triangles never collide.
                Dim trid As Integer = getMaxTriangleID() + 1
                Dim trNewOpp0 As Integer = triangleDictionary(tr0).getOppositeVertex(de)
                Dim trNewOpp1 As Integer = triangleDictionary(tr1).getOppositeVertex(de)
                Dim trNew0 As New dtmTriangle(trNewOpp0, de.v0, trNewOpp1, trid)
                trNew0.type = 1
                Dim trNew1 As New dtmTriangle(trNewOpp0, de.v1, trNewOpp1, trid + 1)
                trNew1.type = 1
                Dim tA0 As Double = trNew0.getArea(Me.terrainIsoPoints)
                Dim tA1 As Double = trNew1.getArea(Me.terrainIsoPoints)
                Dim trigAreaAfter As Double = tA0 + tA1
                ' A flip is rejected if either new triangle is thinner than 0.01 in area, or if
                ' the new pair's total area differs from the old pair's by 0.01 or more; for a
                ' unit square split both ways, 0.5 + 0.5 equals 0.5 + 0.5 and the flip is
                ' accepted.
                If tA0 < 0.01 Or tA1 < 0.01 Then
                    i = i + 1
                Else
                    If Math.Abs(trigAreaAfter - trigAreaBefore) < 0.01 Then
                        trNew0.sortTriangleVectors(Me.terrainIsoPoints)
                        trNew1.sortTriangleVectors(Me.terrainIsoPoints)

                        trNew0.setInBoundary(terrainIsoPoints, boundary)
                        trNew1.setInBoundary(terrainIsoPoints, boundary)

                        ' Edge links are updated at once, so later edges in the list see the new
                        ' triangles as their neighbours.
                        triangleDictionary(tr0).unregisterEdges(Me.edgeDictionary)
                        triangleDictionary(tr1).unregisterEdges(Me.edgeDictionary)
                        trigTagged.Add(triangleDictionary(tr0).id)
                        trigTagged.Add(triangleDictionary(tr1).id)
                        triangleDictionary.Add(trNew0.id, trNew0)
                        triangleDictionary.Add(trNew1.id, trNew1)

                        trNew0.registerEdges(Me.edgeDictionary)
                        trNew1.registerEdges(Me.edgeDictionary)

                        de.tagged = True
                    Else
                        i = i + 1
                    End If
                End If

            End If
        Next
        ' Old triangles are deleted only after the loop, and the edge dictionary is then rebuilt
        ' to drop entries left without triangles.
        For Each idt As Integer In trigTagged
            triangleDictionary.Remove(idt)
        Next
        Me.populateEdgeDictionary()
        cacheDirty = True
        Return i

    End Function

    ''' <summary>
    ''' Exports only active triangles but every point, so the lite copy may contain points no
    ''' triangle uses.
    ''' </summary>
    Friend Function generateDTMlite() As sDtmLite
        Dim dtm As New sDtmLite
        For Each tryKey As KeyValuePair(Of Integer, dtmTriangle) In triangleDictionary
            Dim ftry As dtmTriangle = tryKey.Value
            If ftry.isActive Then
                Dim tD As sDtmTriangleL = ftry.getLiteTriangle
                dtm.triangleList.Add(tD)
            End If
        Next

        For Each ver As KeyValuePair(Of Integer, sIsoVertex) In Me.terrainIsoPoints
            Dim fver As sIsoVertex = ver.Value
            Dim lv As New sDtmVertexL
            lv.id = fver.id
            lv.name = fver.name
            lv.x = fver.x
            lv.y = fver.y
            lv.z = fver.z
            dtm.vertexList.Add(lv)
        Next
        dtm.initialize()
        Return dtm
    End Function

    ''' <summary>
    ''' Cuts contours through every triangle, inactive ones included, using v0 as the lowest and v2
    ''' as the highest vertex. Each contour level yields one new segment with two new points of its
    ''' own, so neighbouring triangles never share point indices.
    ''' </summary>
    Friend Sub calculateIso()
        If fl_DTMcalculated = False Then Exit Sub
        Dim isodist As Double = isodiastash
        Dim isosegments As New List(Of sIsoSegment)
        Dim isoPts As New List(Of sIsoVertex)
        Dim cntpts As Long = 0
        For Each trig As KeyValuePair(Of Integer, dtmTriangle) In triangleDictionary
            Dim ctri As dtmTriangle = trig.Value
            Dim hfrom As Double = getAboveIsoHt(terrainIsoPoints(ctri.v0).z, isodist)
            ' The small extra keeps the last level reachable despite rounding in the stepped loop.
            ' With heights 10.2, 10.7 and 11.3 and an interval of 0.5, hfrom is 10.5 and hto is
            ' 11.0005, giving levels 10.5 and 11.0.
            Dim hto As Double = getBelowIsoHt(terrainIsoPoints(ctri.v2).z, isodist) + (isodist * 0.001)

            For z As Double = hfrom To hto Step isodist
                Dim ns As New sIsoSegment
                Dim np As New sIsoVertex
                np = getHtpt(terrainIsoPoints(ctri.v0), terrainIsoPoints(ctri.v2), z)
                isoPts.Add(np)
                ns.v0 = cntpts
                cntpts += 1
                ' A level below the middle vertex crosses edge v0–v1, otherwise edge v1–v2; in the
                ' example, 10.5 uses v0–v1 and 11.0 uses v1–v2, while the first point always lies
                ' on v0–v2.
                If z < Me.terrainIsoPoints(ctri.v1).z Then
                    Dim fp As New sIsoVertex
                    fp = getHtpt(terrainIsoPoints(ctri.v0), terrainIsoPoints(ctri.v1), z)
                    isoPts.Add(fp)
                    ns.fillP = ctri.v0
                    ns.v1 = cntpts
                Else
                    Dim fp As New sIsoVertex
                    fp = getHtpt(terrainIsoPoints(ctri.v1), terrainIsoPoints(ctri.v2), z)
                    isoPts.Add(fp)
                    ns.fillP = ctri.v2
                    ns.v1 = cntpts
                End If
                ns.parentTri = ctri.id
                cntpts += 1

                isosegments.Add(ns)
            Next
        Next

        ' maxIsoVer is the total number of contour points, two per segment.
        Me.maxIsoSeg = isosegments.Count
        Me.maxIsoVer = cntpts

        isoSeg = isosegments
        isoVertex = isoPts
        fl_drawIso = True
        cacheDirty = True
    End Sub
    ''' <summary>
    ''' Links every segment to neighbours whose endpoints coincide. prevSeg records the match at a
    ''' segment's v0 end and nextSeg the match at its v1 end. The partner's field is chosen by which
    ''' of its own ends matched, so two v0 ends meeting set both prevSeg fields. The result lives
    ''' only in those links.
    ''' </summary>
    Public Function generateIsoPoly()
        Dim plist(Me.maxIsoVer) As Short
        Dim pl As New List(Of sPolylineType)
        For Each s As sIsoSegment In Me.isoSeg
            s.nextSeg = -1
            s.prevSeg = -1
            s.tagged = 0
        Next

        ' Every pair is compared, so the cost grows with the square of the segment count; partners
        ' already holding two links are passed over.
        For i As Integer = 0 To isoSeg.Count - 1
            For j As Integer = 0 To isoSeg.Count - 1
                If isoSeg(j).tagged < 2 Then
                    If isoSeg(i) Is isoSeg(j) Then
                        Continue For
                    End If
                    'already set going this way
                    If isoSeg(i).prevSeg < 0 Then
                        ' If A's v1 meets B's v0, then A.nextSeg becomes B and B.prevSeg becomes
                        ' A, and both tagged counts rise by one.
                        If isSamePoint(isoSeg(i).v0, isoSeg(j).v0) Then
                            isoSeg(i).prevSeg = j
                            isoSeg(j).prevSeg = i
                            isoSeg(i).tagged += 1
                            isoSeg(j).tagged += 1
                        ElseIf isSamePoint(isoSeg(i).v0, isoSeg(j).v1) Then
                            isoSeg(i).prevSeg = j
                            isoSeg(j).nextSeg = i
                            isoSeg(i).tagged += 1
                            isoSeg(j).tagged += 1
                        End If
                    End If
                    If isoSeg(i).nextSeg < 0 Then

                        If isSamePoint(isoSeg(i).v1, isoSeg(j).v0) Then
                            isoSeg(i).nextSeg = j
                            isoSeg(j).prevSeg = i
                            isoSeg(i).tagged += 1
                            isoSeg(j).tagged += 1
                        ElseIf isSamePoint(isoSeg(i).v1, isoSeg(j).v1) Then
                            isoSeg(i).nextSeg = j
                            isoSeg(j).nextSeg = i
                            isoSeg(i).tagged += 1
                            isoSeg(j).tagged += 1
                        End If
                    End If
                End If
            Next
        Next
        cacheDirty = True
        Return True


    End Function

    ''' <summary>
    ''' Contour points from neighbouring triangles are computed separately, so ends are matched by
    ''' coordinates within epsilon on x, y and z rather than by index.
    ''' </summary>
    Public Function isSamePoint(v0 As Long, v1 As Long)
        If Math.Abs(Me.isoVertex(v0).x - Me.isoVertex(v1).x) > epsilon Then Return False
        If Math.Abs(Me.isoVertex(v0).y - Me.isoVertex(v1).y) > epsilon Then Return False
        If Math.Abs(Me.isoVertex(v0).z - Me.isoVertex(v1).z) > epsilon Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the cached collection only when something has changed since the last render.
    ''' </summary>
    Public Sub drawTriangles(ByRef surf As Graphics, ByRef state As classDisplayState)
        If cacheDirty Then render()
        dtmBlock.drawGDI(surf, state)

    End Sub
    ''' <summary>
    ''' Draws the contour segments straight to the surface without the cache; isoSeg and isoVertex
    ''' must come from the same calculateIso run.
    ''' </summary>
    Public Sub drawIso(ByRef surf As Graphics, ByRef state As classDisplayState)
        ' A GDI+ pen of width 0 always draws one pixel wide.
        Dim redPen As New Pen(Color.OrangeRed, 0)

        If Not IsNothing(isoSeg) Then
            For Each liter As sIsoSegment In isoSeg
                surf.DrawLine(redPen, isoVertex(liter.v0).convert2screenPointF(), isoVertex(liter.v1).convert2screenPointF())

            Next

        End If
        redPen.Dispose()

    End Sub
    ''' <summary>
    ''' Rebuilds dtmBlock and triangleEntities from scratch: source breaklines, mesh edges,
    ''' triangles, contours, breakline edges and the boundary, in that order.
    ''' </summary>
    Public Sub render()
        dtmBlock = New classEntitiesCollection
        triangleEntities = New sSimpleBlock("TRIANGLES", "ByLayer")
        For Each pBreak As sPolylineType In Me.breaklineEntitiesSource
            dtmBlock.addPolyline(pBreak)
        Next
        If fl_DTMcalculated Then

            For Each s As KeyValuePair(Of edgeKey, dtmEdge) In Me.edgeDictionary
                Dim slineIns As slineType = s.Value.getEdgeLine(Me.terrainIsoPoints)
                ' Rim edges, with one empty triangle slot, are drawn heavy in colour 4 and
                ' interior edges dashed in colour 8; edges marked as affected override both.
                If s.Value.trig(0) = -1 Or s.Value.trig(1) = -1 Then
                    slineIns.color = 4
                    slineIns.lineWeight = 30
                Else
                    slineIns.color = 8
                    slineIns.lineType = "DASH"

                End If
                'here mark intersecting edges for flip
                If s.Value.isAffected Then
                    slineIns.color = 3
                    slineIns.lineType = "CONTINUOUS"
                    slineIns.lineWeight = 40
                End If
                triangleEntities.addEntity(slineIns, False).layer = "EDGES"
            Next
            If fl_drawTri Then
                For Each tr As KeyValuePair(Of Integer, dtmTriangle) In Me.triangleDictionary
                    Dim poly As sPolylineType = tr.Value.getTrianglePoly(Me.terrainIsoPoints)
                    Dim layer As String
                    If Not tr.Value.isActive Then
                        poly.color = 9
                        poly.lineType = "DASH"

                    Else
                        layer = "C"

                        If tr.Value.type = 1 Then
                            poly.color = 140
                            layer = "N"

                        ElseIf tr.Value.type = 2 Then
                            poly.color = 197
                            layer = "I"

                        End If
                        triangleEntities.addEntity(poly, False).layer = layer
                    End If

                Next
            End If
        End If
        If Not isoSeg Is Nothing Then
            For Each lit As sIsoSegment In isoSeg
                ' Segments with a negative point index are skipped.
                If Not (lit.v0 < 0 Or lit.v1 < 0) Then
                    Dim sliso As New slineType(isoVertex.Item(lit.v0), isoVertex.Item(lit.v1), "ISO", 4)

                    triangleEntities.addEntity(sliso, False).layer = "ISO"
                End If

            Next
        End If
        For Each edge As KeyValuePair(Of edgeKey, dtmEdge) In Me.breakLines
            Dim bled As dtmEdge
            bled = edge.Value
            ' A breakline whose line cannot be built is skipped: getEdgeLine returning Nothing
            ' fails on the colour assignment, and a missing point key fails in the lookup; both
            ' land in the empty Catch.
            Try
                Dim slineBL As slineType
                slineBL = bled.getEdgeLine(Me.terrainIsoPoints)
                slineBL.color = 6
                triangleEntities.addEntity(slineBL, False).layer = "BREAKLINES"
                ' A circle of radius 0.2 marks each breakline's first vertex.
                triangleEntities.addEntity(New sCircleType(slineBL.vertex(0), 0.2), False).layer = "BREAKLINES"
            Catch ex As Exception

            End Try
        Next
        ' The boundary is drawn from a copy of its vertices, so its own style is left untouched.
        If Not boundary Is Nothing Then
            Dim bndDtm As New sPolylineType("TRIANGLES", 2)
            bndDtm.closed = True
            bndDtm.lineWeight = 50
            bndDtm.addVertexArray(boundary.vertex)
            dtmBlock.addPolyline(bndDtm)
        End If
        dtmBlock.addSimpleBlock(triangleEntities)
        ' Cleared last, so an exception earlier in render leaves the cache marked dirty.
        cacheDirty = False
    End Sub
    ''' <summary>
    ''' triangleEntities and dtmBlock are replaced by every render call; dtmBlock is Nothing until
    ''' the first one.
    ''' </summary>
    Friend triangleEntities As sSimpleBlock
    Friend contourEntities As sSimpleBlock
    Friend dtmBlock As classEntitiesCollection

    ''' <summary>
    ''' The index is a dictionary key, not a position, so it must come from getPointIndicesList.
    ''' </summary>
    Function getPointByIndex(index As Integer) As searchableByPosition Implements vertexProvider.getPointByIndex
        Return terrainIsoPoints.Item(index)

    End Function

    Function getPointIndicesList() As List(Of Integer) Implements vertexProvider.getPointIndicesList
        Return Me.terrainIsoPoints.Keys.ToList
    End Function

    Public Function getHtpt(p1 As sVertexType, p2 As sVertexType, ht As Double) As sIsoVertex
        '/*      getHtpt calculates and returns a point on the line joining    */
        '/*      points p1 and p2 at the point havng height value = ht        */


        Dim hpt As New sIsoVertex
        ' Interpolates linearly by height: p1 at x = 0 with z = 10 and p2 at x = 4 with z = 12, at
        ' height 11, give ds / dz = -1 / -2 = 0.5 and x = 2.
        Dim dz = (p1.z - p2.z)
        Dim ds = (p1.z - ht)

        ' A flat edge has no single crossing, so the returned point keeps default coordinates and
        ' only the name marks it.
        If (Math.Abs(dz) < 0.00000001) Then '/* p2[2]==p1[2] */
            hpt.name = "N/A"
            Return hpt
        End If
        hpt.x = p1.x + (ds / dz) * (p2.x - p1.x)
        hpt.y = p1.y + (ds / dz) * (p2.y - p1.y)
        hpt.z = ht
        Return hpt
    End Function

    ''' <summary>
    ''' A height exactly on a multiple returns the next multiple up, so 10.0 gives 10.5, and
    ''' -0.3 gives 0.
    ''' </summary>
    Public Function getAboveIsoHt(ht As Double, isodiastash As Double) As Double

        Return Math.Floor(ht / isodiastash) * isodiastash + isodiastash
    End Function
    ''' <summary>
    ''' Rounds the result to hundredths with Convert.ToInt32, which rounds halves to even. Height
    ''' 11.3 at an interval of 0.5 gives 11.0. A height whose value times 100 exceeds the Int32
    ''' range throws OverflowException.
    ''' </summary>
    Public Function getBelowIsoHt(ht As Double, isodiastash As Double) As Double

        '/*      getBelowIsoHt returns the isoline height just below or on the */
        '/*      given point with height value = ht. The isoline heights are    */
        '/*      defined as all integer multiples of isodiastash.            */

        Return Convert.ToInt32(Math.Floor(ht / isodiastash) * isodiastash * 100) / 100
    End Function
    ''' <summary>
    ''' Maps ht linearly onto 0 to 200: the midpoint gives 100 and RGB(120, 150, 100). Values
    ''' outside htMin to htMax push a component past 255 or below 0, which Color.FromArgb rejects.
    ''' Equal bounds give a non-finite ratio that cannot convert to Integer.
    ''' </summary>
    Public Function getColorBetween(ht As Double, htMin As Double, htMax As Double) As SolidBrush

        Dim scol As Integer = 200 * ((ht - htMin) / (htMax - htMin))
        Return New SolidBrush(Color.FromArgb(255, scol + 20, scol + 50, scol))
    End Function

    ''' <summary>
    ''' Used by isSamePoint as the per-coordinate match tolerance.
    ''' </summary>
    Const epsilon As Double = 0.0000001
    ''' <summary>
    ''' Sign of the 2D cross product of p1 - p3 and p2 - p3; True only when it is strictly negative,
    ''' so a zero result counts with the positive side.
    ''' </summary>
    Function HalfPlaneSign(p1 As sVertexType, p2 As sVertexType, p3 As sVertexType) As Boolean
        If ((p1.x - p3.x) * (p2.y - p3.y) - (p2.x - p3.x) * (p1.y - p3.y)) < 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The point is inside when all three edge tests agree, which works for either winding. For
    ''' triangle (0,0), (1,0), (0,1), the point (0.2, 0.2) gives 0.2, 0.6 and 0.2, so all three are
    ''' False and the point counts as inside.
    ''' </summary>
    Public Function pointInTriangle(pt As sVertexType, v1 As sVertexType, v2 As sVertexType, v3 As sVertexType) As Boolean

        Dim d1 = HalfPlaneSign(pt, v1, v2)
        Dim d2 = HalfPlaneSign(pt, v2, v3)
        Dim d3 = HalfPlaneSign(pt, v3, v1)

        Return (d1 = d2) And (d2 = d3)

    End Function
    ''' <summary>
    ''' Returns -1 for a positive cross term, 0 exactly on the line with no tolerance, and 1
    ''' otherwise.
    ''' </summary>
    Private Function WhichSide(xp As Double, yp As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Integer
        Dim w As Double = ((yp - y1) * (x2 - x1) - (y2 - y1) * (xp - x1))
        If (w > 0.0) Then Return -1

        If (w = 0.0) Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' triangleNo indexes the triangulator's raw triangles, not triangleDictionary, so flips, the
    ''' boundary and the input-point filter do not apply. Values are written with a decimal
    ''' point whatever the culture.
    ''' </summary>
    Public Function triangleToFaceDXF(triangleNo) As String

        ' Builds one DXF 3DFACE entity as group code and value lines: code 0 with the entity name,
        ' code 8 with the layer, then 10/20/30, 11/21/31 and so on for each corner's x, y and z.
        Dim sdxf As String
        Dim lb As String = System.Environment.NewLine

        sdxf = ""
        sdxf = sdxf & "  0" & lb & "3DFACE" & lb
        sdxf = sdxf & "  8" & lb & "3D_TRIANGLES" & lb

        sdxf = sdxf & " 10" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v0).x.ToString(Globalization.CultureInfo.InvariantCulture) & lb
        sdxf = sdxf & " 20" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v0).y.ToString(Globalization.CultureInfo.InvariantCulture) & lb
        sdxf = sdxf & " 30" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v0).z.ToString(Globalization.CultureInfo.InvariantCulture) & lb

        sdxf = sdxf & " 11" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v1).x.ToString(Globalization.CultureInfo.InvariantCulture) & lb
        sdxf = sdxf & " 21" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v1).y.ToString(Globalization.CultureInfo.InvariantCulture) & lb
        sdxf = sdxf & " 31" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v1).z.ToString(Globalization.CultureInfo.InvariantCulture) & lb

        sdxf = sdxf & " 12" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v2).x.ToString(Globalization.CultureInfo.InvariantCulture) & lb
        sdxf = sdxf & " 22" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v2).y.ToString(Globalization.CultureInfo.InvariantCulture) & lb
        sdxf = sdxf & " 32" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v2).z.ToString(Globalization.CultureInfo.InvariantCulture) & lb

        ' The fourth corner repeats v2, which is how a 3DFACE, always four cornered, represents a
        ' triangle.
        sdxf = sdxf & " 13" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v2).x.ToString(Globalization.CultureInfo.InvariantCulture) & lb
        sdxf = sdxf & " 23" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v2).y.ToString(Globalization.CultureInfo.InvariantCulture) & lb
        sdxf = sdxf & " 33" & lb & terrainIsoPoints(Me.delaunyTriangulator.triangles(triangleNo).v2).z.ToString(Globalization.CultureInfo.InvariantCulture) & lb

        Return sdxf

    End Function


End Class
