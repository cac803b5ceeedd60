' Holds a polyline as an ordered list of vertices, each carrying a bulge, and provides its
' geometry: bounding box, shoelace area and centroid, offsetting, intersection with a line, a
' point-in-outline test, splitting by a line and line hatching. Every call that changes the vertex
' list sets cacheDirty. getBoundBox recomputes its cached box when that flag is set, and render
' rebuilds the cached GraphicsPath and clears the flag. draw calls render whenever the flag is set
' before it paints the path. Lines and vertices are exchanged through slineType and sVertexType,
' and several operations chain them, as calcOffset does through addSegment.
Imports System.Drawing.Drawing2D
Public Class sPolylineType
	Inherits sEntityGeneric
	''' <summary>
	''' Import modes for addSegment: ALL appends both endpoints, ALL_IF_NEW skips endpoints that
	''' coincide with the current last vertex, and INTERSECT joins the new line onto the last
	''' segment.
	''' </summary>
	Friend Const IMPORT_LINE_TYPE_ALL As Integer = 0
	Friend Const IMPORT_LINE_TYPE_ALL_IF_NEW As Integer = 1
	Friend Const IMPORT_LINE_TYPE_INTERSECT As Integer = 2
	''' <summary>
	''' Record for one split piece used in splitByLineNew: the piece's list index, a signed distance
	''' and a used flag.
	''' </summary>
	Structure sortVertex
		Dim index As Integer
		Dim distance As Double
		Dim used As Boolean
	End Structure
	Public Property elevation As Double
	Public Property extrusionHeight As Double
	Public Property vertex As List(Of sPolylineVertexType)
	Public Property closed As Boolean
	Public Property polylinePath As GraphicsPath

	Sub New()
		MyBase.New("0", "ByLayer")
		elevation = 0
		extrusionHeight = 0
		vertex = New List(Of sPolylineVertexType)
		closed = False
	End Sub
	''' <summary>
	''' The base is always built with "0" and "ByLayer", and the given layer and color are assigned
	''' afterwards.
	''' </summary>
	Sub New(Optional ByVal _layer As String = "0", Optional ByVal _color As String = "ByLayer")
		MyBase.New("0", "ByLayer")
		elevation = 0
		extrusionHeight = 0
		vertex = New List(Of sPolylineVertexType)
		closed = False
		layer = _layer
		color = _color
	End Sub
	''' <summary>
	''' Recomputes only when the cached box is still an empty RectangleF or cacheDirty is set. An
	''' empty vertex list throws at Item(0). Example: vertices (1,2) and (4,-1) give X=1, Y=-1,
	''' Width=3, Height=3.
	''' </summary>
	Public Overrides Function getBoundBox() As RectangleF
		Dim max As New PointF, min As New RectangleF
		If boundBox = min Or cacheDirty Then
			min.X = vertex.Item(0).x
			min.Y = vertex.Item(0).y
			max.X = min.X
			max.Y = min.Y
			For i = 0 To maxVertex()
				min.X = Math.Min(min.X, vertex.Item(i).x)
				min.Y = Math.Min(min.Y, vertex.Item(i).y)
				max.X = Math.Max(max.X, vertex.Item(i).x)
				max.Y = Math.Max(max.Y, vertex.Item(i).y)
			Next
			min.Width = max.X - min.X
			min.Height = max.Y - min.Y
			boundBox = min
		End If
		Return boundBox
	End Function
	''' <summary>
	''' Wraps the coordinates in a new sPolylineVertexType with 0 as its second argument.
	''' </summary>
	Public Sub addVertex(ByVal x As Double, ByVal y As Double, Optional ByVal z As Double = 0.0)
		vertex.Add(New sPolylineVertexType(New sVertexType(x, y, z), 0))
		cacheDirty = True
	End Sub
	Public Sub addVertex(ByRef ver As sVertexType)
		vertex.Add(New sPolylineVertexType(ver, 0))
		cacheDirty = True
	End Sub
	''' <summary>
	''' Stores a clone, so later changes to the caller's vertex do not reach this polyline.
	''' </summary>
	Public Sub addVertex(ByVal ver As sPolylineVertexType)
		vertex.Add(ver.clone)
		cacheDirty = True

	End Sub
	''' <summary>
	''' An out-of-range index is swallowed silently, and cacheDirty is then left unchanged.
	''' </summary>
	Public Sub removeVertex(ByVal index As Integer)
		Try
			vertex.RemoveAt(index)
			cacheDirty = True
		Catch ex As Exception

		End Try
	End Sub
	Public Sub addSegment(ByRef lin As slineType, importType As Integer)
		Select Case importType
			Case IMPORT_LINE_TYPE_ALL
				addVertex(lin.vertex(0))
				addVertex(lin.vertex(1))
			Case IMPORT_LINE_TYPE_ALL_IF_NEW
				' Both endpoints are compared with the same last vertex, using a tolerance of
				' 1e-6. On an empty polyline this mode adds nothing.
				Dim ver As sVertexType = getLastVertex()
				If Not ver Is Nothing Then
					For i = 0 To 1
						If Not ver.checkCoincidence(lin.vertex(i), False, 0.000001) Then addVertex(lin.vertex(i))
					Next
				End If
			Case IMPORT_LINE_TYPE_INTERSECT
				' A last segment exists only when there are at least two vertices.
				Dim seg = getLastSegment()
				If Not seg Is Nothing Then
					Dim tmpSeg = lin.clone()
					' The clone is adjusted against the last segment. The old last vertex is then
					' replaced by the clone's start, and the clone's end is appended.
					tmpSeg.modifyExtendToLine(seg)
					vertex.RemoveAt(maxVertex())
					addVertex(tmpSeg.vertex(0))
					addVertex(tmpSeg.vertex(1))
				Else
					addVertex(lin.vertex(0))
					addVertex(lin.vertex(1))
				End If
		End Select
	End Sub
	''' <summary>
	''' Offsets each open-chain segment; the closing segment is excluded. The results are then
	''' chained in INTERSECT mode, so the first offset line enters whole and each later one is
	''' joined to the previous one. The result is open and uses default layer and color. It returns
	''' Nothing when there are fewer than two vertices.
	''' </summary>
	Friend Function calcOffset(ByVal distance As Double) As sPolylineType
		If vertex.Count <= 1 Then
			Return Nothing
		End If

		Dim segmentOffsetList As New List(Of slineType)
		For segmentIndex = 0 To maxVertex() - 1 Step 1
			Dim segment = getSegmentFromIndex(segmentIndex)
			Dim segmentOffset = segment.calcOffset(distance)
			segmentOffsetList.Add(segmentOffset)
		Next

		Dim polyOffset As New sPolylineType
		For Each s In segmentOffsetList
			polyOffset.addSegment(s, sPolylineType.IMPORT_LINE_TYPE_INTERSECT)
		Next

		Return polyOffset
	End Function
	''' <summary>
	''' Shoelace formula, always wrapping the last vertex back to the first whatever closed says.
	''' Example: the square (0,0),(2,0),(2,2),(0,2) sums 0+4+4+0=8, which gives an area of 4. An
	''' empty list gives 0.
	''' </summary>
	Friend Function getArea() As Double
		Dim A As Double = 0
		Dim Ctx As Double = 0
		Dim Cty As Double = 0
		For idx = 0 To vertex.Count - 1
			Dim xa = vertex.Item(idx).x
			Dim ya = vertex.Item(idx).y
			Dim xb As Double, yb As Double
			If idx = vertex.Count - 1 Then
				xb = vertex.Item(0).x
				yb = vertex.Item(0).y
			Else
				xb = vertex.Item(idx + 1).x
				yb = vertex.Item(idx + 1).y
			End If
			A = A + xa * yb - xb * ya
			Ctx += (xa + xb) * ((xa * yb) - (xb * ya))
			Cty += (ya + yb) * ((xa * yb) - (xb * ya))
		Next
		Return Math.Abs(A / 2)
	End Function
	''' <summary>
	''' Uses the same shoelace sums and divides Ctx and Cty by 6 times the signed area, so either
	''' winding direction gives the same point. For the 2×2 square Ctx=Cty=24 and the area is 4,
	''' which gives (1,1). The z value is not set.
	''' </summary>
	Friend Function getCentroid() As sVertexType
		Dim A As Double = 0
		Dim Ctx As Double = 0
		Dim Cty As Double = 0
		For idx = 0 To vertex.Count - 1
			Dim xa = vertex.Item(idx).x
			Dim ya = vertex.Item(idx).y
			Dim xb As Double, yb As Double
			If idx = vertex.Count - 1 Then
				xb = vertex.Item(0).x
				yb = vertex.Item(0).y
			Else
				xb = vertex.Item(idx + 1).x
				yb = vertex.Item(idx + 1).y
			End If
			A = A + xa * yb - xb * ya
			Ctx += (xa + xb) * ((xa * yb) - (xb * ya))
			Cty += (ya + yb) * ((xa * yb) - (xb * ya))
		Next
		Dim cEntA = A / 2
		' A degenerate zero-area outline falls back to its first vertex, and an empty list throws
		' here.
		If cEntA = 0 Then Return New sVertexType(vertex.Item(0).x, vertex.Item(0).y, 0)
		Dim xC = (1 / (6 * cEntA)) * Ctx
		Dim yC = (1 / (6 * cEntA)) * Cty
		Dim cent = New sVertexType
		cent.x = xC
		cent.y = yC
		Return cent
	End Function
	''' <summary>
	''' Each vertex is cloned here, and then cloned again by the addVertex overload it calls.
	''' </summary>
	Public Sub addVertexArray(ByVal ver As List(Of sVertexType))
		For Each tVer In ver
			addVertex(New sPolylineVertexType(tVer.clone(), 0))
		Next
		cacheDirty = True
	End Sub
	Public Sub addVertexArray(ByVal ver As List(Of sPolylineVertexType))
		For Each tVer In ver
			addVertex(tVer.clone)
		Next
		cacheDirty = True
	End Sub
	Public Sub reverse()
		vertex.Reverse()
		cacheDirty = True
	End Sub
	''' <summary>
	''' Flat x,y,z triples of length 3×Count. An empty list gives an empty array, because the bound
	''' 3×(−1)+2 is −1.
	''' </summary>
	Public Function getAcadPointArray() As Double()
		Dim pnt(0 To maxVertex() * 3 + 2) As Double
		For idx = 0 To maxVertex()
			pnt(idx * 3) = vertex.Item(idx).x
			pnt(idx * 3 + 1) = vertex.Item(idx).y
			pnt(idx * 3 + 2) = vertex.Item(idx).z
		Next
		Return pnt
	End Function
	''' <summary>
	''' An index below the last vertex gives the segment to the next vertex. The last index always
	''' gives the closing segment back to vertex 0, whatever closed says. Larger indexes give
	''' Nothing.
	''' </summary>
	Public Function getSegmentFromIndex(ByVal index As Integer) As slineType
		Dim tmpseg As slineType = Nothing
		Dim lastVerIdx = maxVertex()
		If index < lastVerIdx Then
			tmpseg = New slineType(vertex.Item(index), vertex.Item(index + 1), layer, color)
		ElseIf index = lastVerIdx Then
			tmpseg = New slineType(vertex.Item(index), vertex.Item(0), layer, color)
		Else
			tmpseg = Nothing
		End If
		Return tmpseg
	End Function
	Public Function maxVertex() As Integer
		Return vertex.Count - 1
	End Function
	''' <summary>
	''' Returns Nothing for an empty list by catching the out-of-range exception.
	''' </summary>
	Public Function getLastVertex() As sPolylineVertexType
		Dim ver As sPolylineVertexType
		Try
			ver = vertex.Item(maxVertex())
		Catch ex As Exception
			ver = Nothing
		End Try
		Return ver
	End Function
	''' <summary>
	''' Segment Count−2 runs from the second-last vertex to the last one.
	''' </summary>
	Public Function getLastSegment() As slineType
		If vertex.Count > 1 Then
			Return getSegmentFromIndex(vertex.Count - 2)
		Else
			Return Nothing
		End If
	End Function
	''' <summary>
	''' Drops a vertex only when it lies within 1e-6 in both x and y of the vertex just before it in
	''' the original list. The last-to-first pair is not checked. The list is replaced only when
	''' something was dropped, and an empty list throws at Item(0).
	''' </summary>
	Friend Function removeDuplicateVertices() As Integer
		Dim noOfDuplicates As Integer = 0
		Dim tmpList As New List(Of sPolylineVertexType)
		tmpList.Add(vertex.Item(0))
		For iVer As Integer = 1 To maxVertex()
			Dim xDist = Math.Abs(vertex.Item(iVer).x - vertex.Item(iVer - 1).x)
			Dim yDist = Math.Abs(vertex.Item(iVer).y - vertex.Item(iVer - 1).y)
			If xDist < 0.000001 And yDist < 0.000001 Then
				noOfDuplicates += 1
			Else
				tmpList.Add(vertex.Item(iVer))
			End If
		Next
		If noOfDuplicates > 0 Then vertex = tmpList
		Return noOfDuplicates
	End Function
	''' <summary>
	''' Plain mean of the vertex coordinates, which differs from getCentroid's area centroid for
	''' uneven vertex spacing. It returns Nothing when the list is empty.
	''' </summary>
	Friend Function calcVertexAverage() As sVertexType
		If vertex.Count > 0 Then
			Dim sum_x As Double
			Dim sum_y As Double
			Dim sum_z As Double

			For Each ver As sPolylineVertexType In vertex
				sum_x += ver.x
				sum_y += ver.y
				sum_z += ver.z
			Next
			Dim noOfVers = vertex.Count
			Return New sVertexType(sum_x / noOfVers, sum_y / noOfVers, sum_z / noOfVers)
		Else
			Return Nothing
		End If

	End Function
	''' <summary>
	''' Results come in segment order, and the closing segment is tested only when closed is set.
	''' Only a point that coincides within 1e-6 with the immediately preceding result is dropped.
	''' </summary>
	Friend Function calcIntersectPointsWithLine(ByRef xLine As slineType) As List(Of sVertexType)
		Dim intList As New List(Of sVertexType)
		Dim maxVerIdx = maxVertex()
		For i As Integer = 0 To maxVerIdx
			Dim tmpLine As slineType
			If i < maxVerIdx Then
				tmpLine = New slineType(vertex.Item(i), vertex.Item(i + 1), "0", "ByLayer")
			ElseIf closed Then
				tmpLine = New slineType(vertex.Item(i), vertex.Item(0), "0", "ByLayer")
			Else
				Continue For
			End If
			Dim tmpInt = tmpLine.calcIntersectionWithLineContained(xLine, False, slineType.INCLUDE_START_ONLY)
			If Not tmpInt Is Nothing Then
				Dim contained As Boolean = False
				If intList.Count > 0 Then
					If tmpInt.checkCoincidence(intList(intList.Count - 1), False, 0.000001) Then
						contained = True
					End If
				End If
				If Not contained Then
					intList.Add(tmpInt)
				End If
			End If

		Next
		Return intList
	End Function
	''' <summary>
	''' treatAsClosed only bypasses the early return for an open polyline. Example: for the 2×2
	''' square, the point (1,1) meets the outline at x=0 and x=2, one crossing on each side, so it
	''' returns True. The point (3,1) has both crossings on its left, so it returns False.
	''' </summary>
	Friend Function containsVertex(ByRef pnt As sVertexType, ByVal treatAsClosed As Boolean) As Boolean
		If Not treatAsClosed Then
			If Not closed Then Return False
		End If
		' Horizontal line through the point; the crossings are split by whether they lie at or
		' left of pnt.x.
		Dim testLine = New slineType(pnt.x, pnt.y, pnt.x + 1, pnt.y, "0", "ByLayer")
		Dim intPnts = calcIntersectPointsWithLine(testLine)
		Dim pointsAtLeft As Integer = 0
		Dim pointsAtRight As Integer = 0
		Dim noOfPoints = intPnts.Count
		If noOfPoints = 0 Then Return False
		For Each ip In intPnts
			If ip.x <= pnt.x Then
				pointsAtLeft += 1
			Else
				pointsAtRight += 1
			End If
		Next
		Dim leftRem = pointsAtLeft Mod 2
		Dim rightRem = pointsAtRight Mod 2
		If leftRem = 1 And rightRem = 1 Then
			Return True
		Else
			Return False
		End If
	End Function
	''' <summary>
	''' Walks the segments, including the closing one when closed, and ends the current piece at
	''' each crossing. The next piece starts at the same crossing point. The final segment's end is
	''' appended and the last piece is stored.
	''' </summary>
	Friend Function splitByLineNew(ByRef xLine As slineType) As List(Of sPolylineType)
		Dim polyList As New List(Of sPolylineType)
		' With fewer than two vertices, the list holds this same instance rather than a copy.
		If maxVertex() < 1 Then
			polyList.Add(Me)
			Return polyList
		End If
		Dim splitCount As Integer = 0
		Dim currentPoly As New sPolylineType()
		currentPoly.replicateCommonFrom(Me)
		currentPoly.addVertex(vertex.Item(0).clone())
		Dim lastSegIdx As Integer
		If closed Then
			lastSegIdx = maxVertex()
		Else
			lastSegIdx = maxVertex() - 1
		End If
		For segIdx = 0 To lastSegIdx
			Dim seg As slineType
			If segIdx < maxVertex() Then
				seg = New slineType(vertex.Item(segIdx), vertex.Item(segIdx + 1), "0", "ByLayer")
			Else
				seg = New slineType(vertex.Item(segIdx), vertex.Item(0), "0", "ByLayer")
			End If
			Dim intPnt = seg.calcIntersectionWithLineContained(xLine, False, slineType.INCLUDE_START_ONLY)
			If intPnt Is Nothing Then
				currentPoly.addVertex(seg.vertex(1).clone())
			Else
				currentPoly.addVertex(intPnt.clone())
				polyList.Add(currentPoly)
				currentPoly = New sPolylineType()
				currentPoly.replicateCommonFrom(Me)
				currentPoly.addVertex(intPnt.clone())
				currentPoly.addVertex(seg.vertex(1).clone())
				splitCount += 1
			End If
			If segIdx = lastSegIdx Then
				currentPoly.addVertex(seg.vertex(1).clone())
				polyList.Add(currentPoly)
				splitCount += 1
			End If
		Next
		' No crossing yields one piece, so the list is reset to hold this same instance.
		If polyList.Count < 2 Then
			polyList.Clear()
			polyList.Add(Me)
			Return polyList
		End If
		If Not closed Then
			For Each poly In polyList
				poly.closed = False
			Next
			Return polyList
		End If
		Dim closedList As New List(Of sPolylineType)
		Dim firstPoly = polyList.Item(0)
		Dim refVertex = polyList.Item(1).vertex.Item(0)
		Dim firstSeg = New slineType(polyList.Item(0).vertex.Item(0), polyList.Item(0).vertex.Item(1), "0", "ByLayer")
		Dim sortList As New List(Of sortVertex)
		For polyIdx = 1 To polyList.Count - 1
			Dim sv As New sortVertex
			sv.index = polyIdx
			sv.distance = polyList.Item(polyIdx).vertex.Item(0).distanceToVertex(refVertex)
			sv.used = False
			sv.distance = sv.distance * firstSeg.pointOnWhichSide(polyList.Item(polyIdx).vertex.Item(0), 0)
			sortList.Add(sv)
		Next
		sortList.Sort(Function(p1, p2) p1.distance.CompareTo(p2.distance))
		' A line crossing a closed outline alternates sides, so pieces 0, 2, 4 and so on lie on
		' one side and are merged into the first piece. Example: one cut across a square gives
		' three pieces; pieces 0 and 2 join and piece 1 stands alone.
		For polyIdx = 2 To polyList.Count - 1 Step 2
			firstPoly.addVertexArray(polyList.Item(polyIdx).vertex)
		Next
		firstPoly.closed = True
		closedList.Add(firstPoly)
		For polyIdx = 1 To polyList.Count - 2 Step 2
			polyList.Item(polyIdx).closed = True
			closedList.Add(polyList.Item(polyIdx))
		Next
		Return closedList
	End Function
	''' <summary>
	''' Records each crossing point and the index of its segment, ignoring the closing segment when
	''' the outline is open. It builds the first piece from the parts outside the crossed spans,
	''' then one piece for each pair of crossings. With no crossing, the list holds this same
	''' instance.
	''' </summary>
	Friend Function splitByLine(ByRef xLine As slineType) As List(Of sPolylineType)
		Dim inside As Boolean
		Dim intSegIdx As List(Of Integer)
		Dim lastVerIdx As Integer
		Dim polyList As New List(Of sPolylineType)
		Dim intPoints As New List(Of sPolylineVertexType)
		intSegIdx = New List(Of Integer)
		lastVerIdx = maxVertex()
		For segIdx = 0 To lastVerIdx
			Dim seg As slineType
			If segIdx < lastVerIdx Then
				seg = New slineType(vertex.Item(segIdx), vertex.Item(segIdx + 1), "0", "ByLayer")
			Else
				seg = New slineType(vertex.Item(segIdx), vertex.Item(0), "0", "ByLayer")
			End If
			Dim intPnt = seg.calcIntersectionWithLineContained(xLine, False, slineType.INCLUDE_START_ONLY)
			If Not intPnt Is Nothing Then
				If segIdx = lastVerIdx And Not closed Then
				Else
					intPoints.Add(New sPolylineVertexType(intPnt, 0))
					intSegIdx.Add(segIdx)
				End If
			End If
		Next
		inside = False
		' Sentinel beyond any vertex index. It keeps the intSegIdx(intIdx) checks from matching
		' after the last crossing and keeps the intSegIdx(pntIdx + 1) lookup in range for an odd
		' crossing count.
		intSegIdx.Add(lastVerIdx + 100)
		If intPoints.Count > 0 Then
			Dim firstPoly As New sPolylineType(layer, color)
			firstPoly.closed = closed
			Dim intIdx As Integer = 0
			' Vertex 0 is added again by the loop that follows, and removeDuplicateVertices drops
			' that copy.
			firstPoly.addVertex(vertex.Item(0).clone())
			For verIdx = 0 To intSegIdx.Item(0)
				firstPoly.addVertex(vertex.Item(verIdx).clone())
			Next
			For verIdx = intSegIdx.Item(0) To lastVerIdx
				If intSegIdx.Item(intIdx) = verIdx Then
					firstPoly.addVertex(intPoints.Item(intIdx).clone())
					intIdx += 1
					' Each crossing toggles inside, and vertices are appended only while the walk
					' is outside the span between paired crossings.
					inside = Not inside
				End If
				If verIdx > 0 And verIdx < lastVerIdx Then
					If Not inside Then firstPoly.addVertex(vertex.Item(verIdx + 1).clone())
				End If
			Next
			firstPoly.removeDuplicateVertices()
			polyList.Add(firstPoly)
			For pntIdx = 0 To intPoints.Count - 1 Step 2
				Dim nextPoly As New sPolylineType(layer, color)
				nextPoly.closed = closed
				nextPoly.addVertex(intPoints.Item(pntIdx).clone())
				For verIdx = intSegIdx.Item(pntIdx) + 1 To intSegIdx.Item(pntIdx + 1)
					' The filter stops the sentinel from reading past the last vertex.
					If verIdx <= lastVerIdx Then nextPoly.addVertex(vertex.Item(verIdx).clone())
				Next
				' With an odd crossing count, the final piece has no closing crossing point.
				If pntIdx < intPoints.Count - 1 Then nextPoly.addVertex(intPoints.Item(pntIdx + 1).clone())
				polyList.Add(nextPoly)
			Next
		Else
			polyList.Add(Me)
		End If
		Return polyList
	End Function
	Private Class sPolySegmentType
		Private v0 As sPolylineVertexType
		Private v1 As sPolylineVertexType
		Sub New(ByRef startVertex As sPolylineVertexType, ByRef endVertex As sPolylineVertexType)
			v0 = startVertex
			v1 = endVertex
		End Sub
		''' <summary>
		''' A zero bulge adds a straight line. Otherwise it adds an arc whose sweep is
		''' 4·atan(|bulge|), so a bulge of 1 gives 180°. Both paths end with the result False.
		''' </summary>
		Friend Function addSegmentToPath(ByRef grPath As GraphicsPath) As Boolean
			If v0.bulge = 0 Then
				grPath.AddLine(v0.convert2screenPointF(), v1.convert2screenPointF())
				Return False
			End If

			Dim arc_endAngle_rad As Double
			Dim CWCC As Boolean = v0.bulge > 0
			Dim psMidPnt = New sVertexType((v1.x + v0.x) / 2, (v1.y + v0.y) / 2, 0)
			Dim psPolar = v0.ThemBproper(v1)
			Dim cord As Double = psPolar.distance
			Dim theta As Double = Math.Abs(4 * Math.Atan(v0.bulge))
			Dim avgTheta_deg As Double = 180 * theta / Math.PI
			' sagitta is |bulge| × chord / 2; a chord of 10 with bulge 1 gives 5.
			Dim sagitta As Double = Math.Abs(v0.bulge * cord / 2)
			' arcRadius is chord / (2·sin(2·atan(bulge))); a chord of 10 with bulge 1
			' gives 5.
			Dim arcRadius As Double = Math.Abs(cord / (2 * Math.Sin(2 * Math.Atan(v0.bulge)) / 2)) / 2
			If CWCC Then
				arc_endAngle_rad = psPolar.getAngleRad() - Math.PI / 2.0
			Else
				arc_endAngle_rad = psPolar.getAngleRad() + Math.PI / 2.0
			End If
			' The center lies perpendicular to the chord at its midpoint, at a distance of radius
			' minus sagitta. For a chord of 10 and a bulge of 1 that distance is 0, so the center
			' is the midpoint. The sign of the bulge picks the side.
			Dim arcCp As sVertexType = psMidPnt.themA_rad(arc_endAngle_rad, arcRadius - sagitta)
			Dim p1 As sPolar = arcCp.ThemBproper(v0)
			Dim arc_StartAngle_deg As Double = p1.getAngleDeg
			Dim arc_Sweep_deg As Single = avgTheta_deg

			Dim DrawAxis As Single = arc_StartAngle_deg - 90
			' Wraps a negative start angle once into the 0–360 range.
			If DrawAxis < 0.0! Then DrawAxis += 360.0!
			Dim rct As New RectangleF(arcCp.x - arcRadius, arcCp.y - arcRadius, arcRadius * 2, arcRadius * 2)
			Try
				If CWCC Then
					' The rectangle's Y is mirrored to −Y−Height to map into screen coordinates. A
					' positive bulge sweeps with a negative angle and a negative bulge with a
					' positive one. Exceptions from AddArc are swallowed.
					grPath.AddArc(rct.X, -rct.Y - rct.Height, rct.Width, rct.Height, DrawAxis, -arc_Sweep_deg)
				Else
					grPath.AddArc(rct.X, -rct.Y - rct.Height, rct.Width, rct.Height, DrawAxis, arc_Sweep_deg)
				End If
			Catch ex As Exception
			End Try
		End Function
	End Class
	''' <summary>
	''' Rebuilds the path from scratch. Each segment takes its bulge from its start vertex, and the
	''' closing segment uses the last vertex's bulge only when closed is set.
	''' </summary>
	Public Sub render()
		polylinePath = New GraphicsPath()
		Dim seg As sPolySegmentType
		For idx = 0 To vertex.Count - 2
			seg = New sPolySegmentType(vertex.Item(idx), vertex.Item(idx + 1))
			seg.addSegmentToPath(polylinePath)

		Next
		If closed Then
			seg = New sPolySegmentType(vertex.Item(vertex.Count - 1), vertex.Item(0))
			seg.addSegmentToPath(polylinePath)
		End If
		cacheDirty = False
	End Sub
	''' <summary>
	''' In Visual Basic, comparing a string with Nothing is also true for an empty string, so both
	''' fall back to the polyline's layer.
	''' </summary>
	Public Function renderLineHatch(ByVal txtHt As Double, ByVal angleDeg As Double, ByVal layerName As String) As sSimpleBlock
		If layerName = Nothing Then layerName = layer
		Dim bb = getBoundBox()
		Dim hatchStartPoint As New sVertexType(bb.X, bb.Y + bb.Height, 0.0)
		Dim hatchLine = New slineType(hatchStartPoint, hatchStartPoint.themA_deg(angleDeg, 1), "0", "ByLayer")
		Dim vblock As New sSimpleBlock(layerName, "ByLayer")
		' Enough parallel lines to span the box diagonal. Example: a 30×40 box with txtHt 5 gives
		' 50/5=10, so the loop runs for i=0..10 and offsets the line by 0, 5, … 50.
		Dim noOfLines As Double = Math.Sqrt((bb.Height ^ 2) + (bb.Width ^ 2)) / txtHt
		For i As Double = 0 To noOfLines
			Dim offsetHatchLine = hatchLine.calcOffset(i * (txtHt))
			For q = 0 To 0
				Dim points = calcIntersectPointsWithLine(offsetHatchLine)
				If points.Count > 1 Then
					' Sorted along the hatch line and paired as enter and exit points; an odd last
					' point gets no line.
					points.Sort(Function(p1, p2) Math.Sign((p1.x - p2.x) * Math.Sin(angleDeg * Math.PI / 180) + (p1.y - p2.y) * Math.Cos(angleDeg * Math.PI / 180)))
					For idx = 0 To points.Count - 1 Step 2
						If idx + 1 < points.Count Then
							Dim tmpLine = New slineType(points.Item(idx), points.Item(idx + 1), "0", "ByLayer")
							vblock.addEntity(tmpLine, False)
						End If

					Next
				End If
			Next ' for q
		Next
		Return vblock
	End Function
	''' <summary>
	''' An empty vertex list draws nothing. If any step throws, the path is rebuilt without being
	''' painted. The function never sets its result.
	''' </summary>
	Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
		Try
			If vertex.Count > 0 Then
				Dim vPen = caller.getPenFromAttributes(Me, scale)
				If cacheDirty Then
					render()
				End If
				surf.DrawPath(vPen, polylinePath)
			End If
		Catch ex As Exception
			render()
		End Try

	End Function
	''' <summary>
	''' Shifts every vertex in place by dx, dy and dz, and marks the cache dirty so both the path
	''' and the bounding box are rebuilt.
	''' </summary>
	Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
		For Each vert As sVertexType In vertex
			vert.x += dx
			vert.y += dy
			vert.z += dz
		Next
		cacheDirty = True
	End Sub

	''' <summary>
	''' Rotates each vertex by calling its own rotateDeg, then marks the cache dirty.
	''' </summary>
	Friend Overrides Sub rotateDeg(ByVal angleDeg As Double)
		For Each vert As sVertexType In vertex
			vert.rotateDeg(angleDeg)
		Next
		cacheDirty = True
	End Sub

End Class
