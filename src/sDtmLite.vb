' Holds a light terrain model as a vertex list plus triangles whose v0, v1 and v2 point at
' vertices. initialize turns vertex ids into list positions, rewrites triangle corners to match,
' then rebuilds the name-to-index dictionary that getVertexByName reads. exportToXML writes the
' whole object to XML; importFromXML replaces both lists from a file and rebuilds the dictionary
' without renumbering.
Imports System.Xml.Serialization
Imports System.IO

Public Class sDtmLite
    Property vertexList As New List(Of sDtmVertexL)
    Property triangleList As New List(Of sDtmTriangleL)
    Friend Property vertexDictionary As New Dictionary(Of String, Integer)

    Property initialized As Boolean = False

    Friend Function initialize() As Boolean
        Dim conversionTable As New Dictionary(Of Integer, Integer)
        Dim errorFlag As Boolean = False

        For I = 0 To vertexList.Count - 1
            Dim vertex = vertexList.Item(I)
            ' A duplicate vertex id makes Add throw outside any Try, ending initialize with only
            ' the earlier ids renumbered.
            conversionTable.Add(vertex.id, I)
            vertex.id = I
        Next

        For Each triangle In triangleList
            Dim indexA As Integer = triangle.v0
            Dim indexB As Integer = triangle.v1
            Dim indexC As Integer = triangle.v2

            ' Example: vertices with ids 10, 20, 30 become 0, 1, 2, so a triangle (20, 30, 10)
            ' becomes (1, 2, 0). An unknown id throws here; corners already set stay rewritten and
            ' errorFlag is raised.
            Try
                triangle.v0 = conversionTable(indexA)
                triangle.v1 = conversionTable(indexB)
                triangle.v2 = conversionTable(indexC)

            Catch ex As Exception
                errorFlag = True
            End Try

        Next

        generateVertexDictionary()

        If Not errorFlag Then
            initialized = True
        End If

        ' True means at least one triangle failed, the opposite of initialized.
        Return errorFlag

    End Function

    Friend Function generateVertexDictionary() As Boolean
        vertexDictionary.Clear()

        For I = 0 To vertexList.Count - 1
            Dim vertex = vertexList.Item(I)
            ' Unnamed vertices are skipped, and for a repeated name the first index is kept.
            If Not vertex.name = "" Then
                If Not vertexDictionary.ContainsKey(vertex.name) Then
                    vertexDictionary.Add(vertex.name, I)
                End If
            End If
        Next

    End Function

    Function getVertexByIndex(index As Integer) As sDtmVertexL

        ' An index outside the list gives Nothing instead of throwing.
        If index >= 0 And index < vertexList.Count Then
            Return vertexList(index)
        Else
            Return Nothing
        End If

    End Function

    Function getVertexByName(vertexName As String) As sDtmVertexL

        If vertexDictionary.ContainsKey(vertexName) Then
            Return getVertexByIndex(vertexDictionary(vertexName))
        Else
            Return Nothing
        End If
    End Function

    Function getTriangle(index As Integer)
        If index >= 0 And index < triangleList.Count Then
            Return triangleList(index)
        Else
            Return Nothing
        End If
    End Function

    Friend Sub exportToXML(filename As String)
        Dim mySerializer As XmlSerializer
        Dim myStream As StreamWriter
        Try
            ' Any failure, such as a bad path or serialization error, only beeps and writes
            ' nothing further.
            mySerializer = New XmlSerializer(Me.GetType())
            myStream = New StreamWriter(filename)
            Using myStream
                mySerializer.Serialize(myStream, Me)
            End Using
        Catch ex As Exception
            Beep()
        End Try
    End Sub

    Friend Function importFromXML(filename As String) As Boolean
        Dim mySerializer As XmlSerializer
        Dim myStream As StreamReader
        Dim importedSDtmLite As sDtmLite

        Try
            mySerializer = New XmlSerializer(Me.GetType())
            myStream = New StreamReader(filename)
            Using myStream
                importedSDtmLite = mySerializer.Deserialize(myStream)
            End Using

            ' Triangle corners are taken as stored, and initialized keeps its current value.
            Me.vertexList = importedSDtmLite.vertexList
            Me.triangleList = importedSDtmLite.triangleList

            generateVertexDictionary()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
