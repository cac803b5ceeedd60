''' <summary>
''' Supplies position-searchable points by integer index, plus a list of point indices.
''' </summary>
Public Interface vertexProvider
    Function getPointByIndex(ByVal index As Integer) As searchableByPosition
    Function getPointIndicesList() As List(Of Integer)
End Interface
