Imports System.IO

''' <summary>
''' Tests the connector between section files, the section generator and the exported triangulation.
''' It covers a batch run from file to XML, a staged run that raises events, an unattended run on a
''' generator, and the file-name helpers.
''' </summary>
Public Class triangulatorConnectorTests

    <Fact>
    Public Sub batchWritesTheTriangulatedSample()
        Dim outFile As String = Path.Combine(Path.GetTempPath(), "batchWritesTheTriangulatedSample.xml")
        ' The old output is deleted first, so the file read back must come from this run.
        File.Delete(outFile)
        ' tri reads samplePath, triangulates it and writes outFile.
        Call New TriangulatorConnector(samplePath, outFile).tri()

        Dim result As New sDtmLite
        Assert.True(result.importFromXML(outFile))
        Assert.NotEmpty(result.triangleList)
    End Sub

    <Fact>
    Public Sub triangulateRaisesEachStageAndReturnsTheDtm()
        Dim connector As New TriangulatorConnector
        Dim stages As New List(Of String)
        Dim completed As sDtmLite = Nothing
        AddHandler connector.StepCompleted, Sub(stage As String) stages.Add(stage)
        AddHandler connector.TriangulationCompleted, Sub(dtm As sDtmLite) completed = dtm

        Dim result As sDtmLite = connector.Triangulate(newCanvas(), newSection(30, 20))

        ' StepCompleted must be raised three times, once per stage.
        Assert.Equal(3, stages.Count)
        ' The completion event must pass the same object that Triangulate returns.
        Assert.Same(result, completed)
        Assert.NotEmpty(result.triangleList)
        Assert.True(result.initialized)
    End Sub

    <Fact>
    Public Sub unattendedTrianglesLieInsideTheOuterBoundary()
        Dim generator As deepSectionGenerator = newSection(30, 20)
        Dim result As sDtmLite = New TriangulatorConnector().TriangulateUnattended(generator)

        Assert.NotEmpty(result.triangleList)
        For Each triangle As sDtmTriangleL In result.triangleList
            ' The centroid of each triangle must fall inside the generator's outer bound.
            Assert.True(generator.outerBound.containsVertex(triangle.getCentroid(result.vertexList), True))
        Next
    End Sub

    <Fact>
    Public Sub filenameHelpersPresetOnlyAnExistingFile()
        ' Index 1 is the first argument after the program path, and the helper must return it as
        ' it stands.
        Assert.Equal(Environment.GetCommandLineArgs()(1), TriangulatorConnector.GetImportFilenameFromCommandLine())

        Dim known As SaveFileDialog = TriangulatorConnector.GetSaveFilenameFromDialog(samplePath, "*.trigen|*.trigen")
        ' For an existing file the dialog is preset with its name and folder.
        Assert.Equal("sample.trigen", known.FileName)
        Assert.Equal(Path.GetDirectoryName(samplePath), known.InitialDirectory)
        Dim unknown As SaveFileDialog = TriangulatorConnector.GetSaveFilenameFromDialog(samplePath + ".missing", "*.trigen|*.trigen")
        ' For a missing file the name is left empty.
        Assert.Equal("", unknown.FileName)
    End Sub

End Class
