''' <summary>
''' Implementers report their location as an sVertexType, which enables position-based searching.
''' </summary>
Public Interface searchableByPosition
    Function getPosition() As sVertexType
End Interface
