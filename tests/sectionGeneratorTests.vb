''' <summary>
''' Runs built sections through ImportDeepToProject. It checks that the boundary does not depend on
''' the direction the left surface is listed in, and that a square section gets topo points on its
''' side edges.
''' </summary>
Public Class sectionGeneratorTests

    <Fact>
    Public Sub aSurfaceListedRightToLeftGivesTheSameBoundary()
        Dim forward As New classProject("forward"), reversed As New classProject("reversed")
        TriangulatorConnector.ImportDeepToProject(forward, newSection(30, 20, newPolyline(0, 0, 5, 0.5, 9.5, 0)))
        ' The same three surface points are listed right to left.
        TriangulatorConnector.ImportDeepToProject(reversed, newSection(30, 20, newPolyline(9.5, 0, 5, 0.5, 0, 0)))

        Assert.Equal(forward.dtm.boundary.vertex.Count, reversed.dtm.boundary.vertex.Count)
        For i As Integer = 0 To forward.dtm.boundary.maxVertex
            ' The vertices are compared one by one, so both their order and their count must
            ' match.
            Assert.True(forward.dtm.boundary.vertex(i).checkCoincidence(reversed.dtm.boundary.vertex(i), False))
        Next
    End Sub

    <Fact>
    Public Sub aSquareSectionGetsItsSideWallPoints()
        Dim pr As New classProject("square")
        TriangulatorConnector.ImportDeepToProject(pr, newSection(40, 40))

        For Each wallX As Double In {0, 40}
            ' x 0 and 40 are the section's side edges, and y -20 is half of the depth 40.
            Assert.Contains(pr.entities.topoPoints, Function(p) p.position.checkCoincidence(New sVertexType(wallX, -20), False))
        Next
    End Sub

End Class
