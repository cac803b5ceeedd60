    ''' <summary>
    ''' Base Class for any Global Entity that need to be drawn on screen in the Form1
    ''' and keep an eye on those values that can be useful to find them in files.
    ''' </summary>
    ''' <remarks>sEntityGeneric Class</remarks>
Public Class sEntityGeneric

#Region "generic data (common to any entity"
    Public Property layer As String = "0"
    Public Property color As String = "ByLayer"
    Public Property vbsColor As Color '' if we really need it with extended color do as I wrote there not in sections.
    Public Property lineType As String = "ByLayer"
    Public Property lineTypeScale As Double = 1

    Public Property lineWeight As Short = -1
    Public Property handle As Long   ' as hex string

    Public Property deleted As Boolean = False
    Public Property exportToDXF As Boolean = True

    Friend cacheDirty As Boolean = True
    Protected boundBox As RectangleF


#End Region 'generic data

#Region "Constructors and core logic"

    Public Sub New(Optional ByVal _layer As String = "0", Optional ByVal _color As String = "ByLayer")
        layer = _layer
        color = _color
    End Sub

    ''' <summary>
    ''' Draws the outline of getBoundBox with the entity's pen. Any exception is swallowed, so a
    ''' failed pen lookup or draw leaves nothing on screen and raises nothing.
    ''' </summary>
    Public Sub drawBoundBox(ByVal surf As Graphics _
                   , ByVal caller As classEntitiesCollection _
                   , ByVal scale As Double)
        '' draw the bounding box
        '' for quick selection check. 

        Try
            Dim myRect As RectangleF = getBoundBox() ' called only when/where required. 
            Dim currentPen As Pen = caller.getPenFromAttributes(Me, scale)
            ' World Y grows upward and screen Y grows downward, so the box's top edge, Y + Height,
            ' is negated while width and height keep their sign.
            surf.DrawRectangle(currentPen, myRect.X, -myRect.Y - myRect.Height, myRect.Width, myRect.Height)
        Catch ex As Exception

        End Try
    End Sub

    Public Overridable Function getBoundBox() As RectangleF

        Return boundBox
    End Function

    ''' <summary>
    ''' Nothing converts to False here, so the base reports success while drawing nothing. Overrides
    ''' are expected to return True only on failure.
    ''' </summary>
    Friend Overridable Function draw(ByRef surf As Graphics _
                          , ByRef caller As classEntitiesCollection _
                          , ByRef baseScale As Double) As Boolean
        '' return true in failure. nothing defined in base class                       
        Return Nothing

    End Function


    ''' <summary>
    ''' Copies drawing attributes only. handle, deleted, exportToDXF and the cache flag stay as they
    ''' are on this entity.
    ''' </summary>
    Friend Function replicateCommonFrom(ByRef oldEntity As sEntityGeneric)
        Me.layer = oldEntity.layer
        Me.color = oldEntity.color
        Me.vbsColor = oldEntity.vbsColor

        Me.lineType = oldEntity.lineType
        Me.lineTypeScale = oldEntity.lineTypeScale

        Me.lineWeight = oldEntity.lineWeight

        ''notcopied for boolean for historical reasons
    End Function


#End Region ''construction, & core logic

#Region "Transformations which derivative classes may use"

    ''preferred. This method acts as a virtual method.
    Friend Overridable Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)

    End Sub

    ''system internal. Not polymorphic. 
    Friend Sub move(ByRef deltaVertex As sVertexType)
        ' Goes through the overridable move, so a derived class's override takes effect.
        Me.move(deltaVertex.x, deltaVertex.y, deltaVertex.z)
    End Sub

    Friend Overridable Sub rotateDeg(ByVal angleDeg As Double)
        '' angle round the Z axis. IF you need a general rotation please do not use this one 
        ''pleasedonotimplementitinthebaseclass
    End Sub

#End Region 'visibility etc.


#Region "Extra utility class features"

    ''' <summary>
    ''' Uses RectangleF.Contains, so a point lying exactly at X + Width or Y + Height falls outside.
    ''' tx and ty must be in the same space as getBoundBox, with no Y inversion.
    ''' </summary>
    Public Function isInBounds(ByRef tx As Single, ty As Single)
        If Me.getBoundBox.Contains(tx, ty) Then Return True
        Return False

    End Function

#End Region 'Extra utility class

End Class 'sEntityGeneric
