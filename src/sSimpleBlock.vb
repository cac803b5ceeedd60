Option Explicit On

''' <summary>
''' A class for a drawing of blocks (collection of short polylines).
''' </summary>
Public Class sSimpleBlock
    Inherits sEntityGeneric
    Friend Const SB_type_LEVEL_INTICATOR As Integer = 5
    Friend blockName As String '-----------not used yet -------------
    Friend position As sVertexType = New sVertexType(0, 0, 0) 'insertion position (not scale/rotate centre)
    Friend scale As sVertexType = New sVertexType(1, 1, 1)
    Friend rotation As Double = 0
    Friend entities As New List(Of sEntityGeneric)
    Friend insertionPt As New sVertexType
    Public Sub New(Optional ByVal lay As String = "0", Optional ByVal col As String = "ByLayer") ''--- (string, color as string (may be ByLayer, ByBlock)
        ' The base always starts on layer "0" with colour "ByLayer"; the given layer and colour
        ' replace them on the next lines.
        MyBase.New("0", "ByLayer")
        Me.layer = lay
        Me.color = col
    End Sub
    ''' <summary>
    ''' Add one entity(line,singleVertex,polyline,arc) to block  
    ''' </summary>
    ''' <param name="ent">-------entity to add</param>
    ''' <param name="keepLayer">-----(optional False): if entity layer should be kept as is (True) or not</param>
    Friend Function addEntity(ByRef ent As sEntityGeneric, Optional ByVal keepLayer As Boolean = False) As sEntityGeneric
        ' The passed entity object itself is put on the block layer, so the caller sees the change
        ' too.
        If Not keepLayer Then ent.layer = Me.layer
        Me.entities.Add(ent)
        Return ent
    End Function
    ''' <summary>
    ''' Add one block  (just import entities to block but NOT header properties).
    ''' </summary>
    ''' <param name="blck">-------block to add</param>
    ''' <param name="keepLayer">-----(optional False): if entity layer should be kept as is (True) - or not - just moved to block layer (False)</param>
    Friend Function importFromSimpleBlock(ByRef blck As dxSectionTriangulator.CalnotoCadExtras.sSimpleBlock, Optional ByVal keepLayer As Boolean = False) As dxSectionTriangulator.CalnotoCadExtras.sSimpleBlock
        ' The same entity objects are added, not copies, so both blocks share them and a move
        ' through either shifts both.
        For Each e As sEntityGeneric In blck.entities
            If Not keepLayer Then e.layer = Me.layer
            Me.entities.Add(e)
        Next
        Return Me
    End Function
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef entScale As Double) As Boolean
        Try 'NO BLOCK AVAILABLE YET. IT IS MADE AT DXFDOCUMENT CONSTRUCTION, in loadHeader SUB
            ' An exception in one entity stops the rest from being drawn and is not reported.
            For Each e As sEntityGeneric In Me.entities
                e.draw(surf, caller, entScale)
            Next
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' AUX: Add closed polyline to block
    ''' </summary>
    ''' <param name="layerName">target layer name of polyline (Default 0)</param>
    Public Function addRectangle(ByVal x As Double, y As Double, width As Double, height As Double, Optional ByVal layerName As String = "0") As sPolylineType
        'Add closed polyline
        Dim p_temp As New sPolylineType(layerName)
        ' Corners run (x,y), (x+w,y), (x+w,y+h), (x,y+h); e.g. 0,0,2,1 gives
        ' (0,0),(2,0),(2,1),(0,1).
        p_temp.addVertex(New sVertexType(x, y))
        p_temp.addVertex(New sVertexType(x + width, y))
        p_temp.addVertex(New sVertexType(x + width, y + height))
        p_temp.addVertex(New sVertexType(x, y + height))
        p_temp.closed = True 'close
        ' keepLayer is set, so the polyline stays on layerName rather than the block layer.
        Me.addEntity(p_temp, True)
        Return p_temp
    End Function
    Private Sub recalcBound(ByRef minX As Double, ByRef maxX As Double, ByRef minY As Double, ByRef maxY As Double, tempbound As RectangleF)
        minX = Math.Min(minX, tempbound.X)
        maxX = Math.Max(maxX, tempbound.X + tempbound.Width)
        minY = Math.Min(minY, tempbound.Y)
        maxY = Math.Max(maxY, tempbound.Y + tempbound.Height)

    End Sub
    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        ' Only the insertion position shifts; member entity coordinates stay as they are (moveAll
        ' shifts those).
        Me.position.move(dx, dy, dz)
    End Sub


    ''' <summary>
    ''' AUX SUB called internally by dataGrid - moveAll in order to save UNdo information on dataGrid UNdo objects.
    ''' </summary>
    Friend Sub moveAll(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        ' The insertion position is not changed here.
        For Each e As sEntityGeneric In Me.entities
            e.move(dx, dy, dz)
        Next
    End Sub
    ''' <summary>
    ''' AUX SUB called internally by dataGrid - rotateAll in order to save UNdo information on dataGrid UNdo objects.
    ''' </summary>
    Friend Sub rotateAll(ByVal angleDeg As Double)
        For Each e As sEntityGeneric In Me.entities
            ' The rotation field is left unchanged; each entity turns by its own rotateDeg.
            e.rotateDeg(angleDeg)
        Next
    End Sub

End Class
