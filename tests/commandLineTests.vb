Imports System.IO

''' <summary>
''' Drives a canvas's command-line dispatcher with text commands and reads the results back through
''' the canvas's project. impdeep imports a section file, tria triangulates, flip swaps edges until
''' the breaklines lie on triangle edges, and exptri writes an XML file. The commands act on one
''' shared project in the order they are issued, so a later command sees the dtm that an earlier one
''' left. Every file command here carries --nodialog.
''' </summary>
Public Class commandLineTests

    <Fact>
    Public Sub impdeepReadsAQuotedPathWithSpaces()
        ' The folder and file names contain spaces, so the import succeeds only if the dispatcher
        ' keeps a quoted path in one piece.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "section with spaces")
        Directory.CreateDirectory(folder)
        Dim fileName As String = Path.Combine(folder, "my sample.trigen")
        File.Copy(samplePath, fileName, True)
        Dim drState As classdrawingUI = newCanvas()

        ' The dispatcher returns True when it ran the command.
        Assert.True(drState.CLI.dispatcher("impdeep """ + fileName + """ --nodialog"))

        Dim pr As classProject = projectOf(drState)
        Assert.NotNull(CType(drState.CLI, classCLI).generator)
        Assert.NotEmpty(pr.entities.topoPoints)
        Assert.NotEmpty(pr.dtm.breaklineEntitiesSource)
        ' Assert.Same requires the boundary to be the very object the generator holds as its outer
        ' bound, not an equal copy.
        Assert.Same(pr.dtm.boundary, CType(drState.CLI, classCLI).generator.outerBound)
    End Sub

    <Fact>
    Public Sub aSecondImportReplacesTheFirstSection()
        Dim drState As classdrawingUI = newCanvas()
        drState.CLI.dispatcher("impdeep """ + samplePath + """ --nodialog")
        Dim breaklines As Integer = projectOf(drState).dtm.breaklineEntitiesSource.Count
        drState.CLI.dispatcher("tria")

        ' A second import must replace the first one. The breakline count stays the same rather
        ' than doubling, and the triangles made by tria are dropped.
        drState.CLI.dispatcher("impdeep """ + samplePath + """ --nodialog")

        Assert.Equal(breaklines, projectOf(drState).dtm.breaklineEntitiesSource.Count)
        Assert.Empty(projectOf(drState).dtm.triangleDictionary)
    End Sub

    <Fact>
    Public Sub aFileThatIsNoSectionLeavesTheSectionAsItWas()
        Dim drState As classdrawingUI = newCanvas()
        Dim pr As classProject = projectOf(drState)
        drState.CLI.dispatcher("impdeep """ + samplePath + """ --nodialog")
        drState.CLI.dispatcher("tria")
        ' The points are copied first so the comparison below is made against their state before
        ' the failed import.
        Dim points As New List(Of sTopoPointType)(pr.entities.topoPoints)
        Dim dtm As classDTM = pr.dtm

        ' Appending ".missing" names a file that does not exist. This import must leave the
        ' points, the dtm object and its triangles untouched.
        drState.CLI.dispatcher("impdeep """ + samplePath + ".missing"" --nodialog")

        Assert.Equal(points, pr.entities.topoPoints)
        Assert.Same(dtm, pr.dtm)
        Assert.NotEmpty(pr.dtm.triangleDictionary)
    End Sub

    <Fact>
    Public Sub flipPutsTheBreaklineOnAnEdge()
        ' A rhombus whose Delaunay diagonal is the short one, with the long one a breakline.
        Dim drState As classdrawingUI = newCanvas()
        Dim pr As classProject = projectOf(drState)
        ' The points get indices 0 to 3, so (4, 1) is point 1 and (-4, 1) is point 3. The diagonal
        ' between them is 8 long, against 2 for the diagonal from (0, 0) to (0, 2).
        For Each v As sVertexType In {New sVertexType(0, 0), New sVertexType(4, 1), New sVertexType(0, 2), New sVertexType(-4, 1)}
            pr.entities.topoPoints.Add(New sTopoPointType(v))
        Next
        pr.dtm.addBreaklineSource(newPolyline(-4, 1, 4, 1))

        drState.CLI.dispatcher("tria")
        ' Before flip, the triangulation uses the short diagonal, so edge 1-3 is absent.
        Assert.False(pr.dtm.edgeDictionary.ContainsKey(New classDTM.edgeKey(1, 3)))
        drState.CLI.dispatcher("flip")
        Assert.True(pr.dtm.edgeDictionary.ContainsKey(New classDTM.edgeKey(1, 3)))
    End Sub

    <Fact>
    Public Sub flipRepeatsUntilEveryBreaklineIsAnEdge()
        Dim drState As classdrawingUI = newCanvas()
        Dim pr As classProject = projectOf(drState)
        drState.CLI.dispatcher("impdeep """ + samplePath + """ --nodialog")
        drState.CLI.dispatcher("tria")
        drState.CLI.dispatcher("flip")

        ' After flip, no edge is reported as affected, and the key of every breakline is an edge
        ' of the triangulation.
        Assert.Empty(pr.dtm.getAffectedEdges())
        For Each breakline As classDTM.dtmEdge In pr.dtm.breakLines.Values
            Assert.True(pr.dtm.edgeDictionary.ContainsKey(breakline.getKey))
        Next
    End Sub

    <Fact>
    Public Sub exptriWritesWhatSDtmLiteReadsBack()
        Dim drState As classdrawingUI = newCanvas()
        Dim pr As classProject = projectOf(drState)
        Dim outFile As String = Path.Combine(Path.GetTempPath(), "exptri test.xml")
        File.Delete(outFile)
        drState.CLI.dispatcher("impdeep """ + samplePath + """ --nodialog")
        drState.CLI.dispatcher("tria")
        drState.CLI.dispatcher("exptri """ + outFile + """ --nodialog")

        ' The expected counts come from converting the same dtm in memory; the file read back must
        ' match them.
        Dim expected As sDtmLite = pr.dtm.generateDTMlite()
        Dim result As New sDtmLite
        Assert.True(result.importFromXML(outFile))
        Assert.Equal(expected.triangleList.Count, result.triangleList.Count)
        Assert.Equal(expected.vertexList.Count, result.vertexList.Count)
        ' The fifth topo point must come back under the name "5" with the same coordinates.
        Dim fifth As sTopoPointType = pr.entities.topoPoints(4)
        Assert.Equal(fifth.position.x, result.getVertexByName("5").x)
        Assert.Equal(fifth.position.y, result.getVertexByName("5").y)
        Assert.Null(result.getVertexByName("no such point"))
        ' Index Count is one past the last vertex, and it must return Nothing rather than throw.
        Assert.Null(result.getVertexByIndex(result.vertexList.Count))
    End Sub

    <Fact>
    Public Sub anEmptyLineRunsNothing()
        ' An empty command line runs nothing, and the dispatcher reports False.
        Assert.False(newCanvas().CLI.dispatcher(""))
    End Sub

End Class
