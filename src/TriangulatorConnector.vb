' Runs a triangulation pipeline through a drawing state's command interpreter: it imports a
' section source, runs the commands "tria" and then "flip", and either exports the result to a
' file or turns it into a lightweight DTM. tri works from the paths given to the constructor and
' reports progress on the console. Triangulate works on the caller's drawing state, raises
' StepCompleted before each stage and raises TriangulationCompleted with the result.
' TriangulateUnattended builds its own drawing state and raises no events. Each entry point gives
' the project a new DTM before importing, and the shared helpers wrap file dialogs and
' command-line lookup for the import step.
Imports System.Windows
Imports System.Windows.Forms
Imports System.Math
Imports System.IO

Public Class TriangulatorConnector
    ''' <summary>
    ''' Paths read only by tri. The parameterless constructor leaves them Nothing, so tri needs the
    ''' two-argument constructor.
    ''' </summary>
    Dim inFile As String, outFile As String

    ''' <summary>
    ''' Raised only by Triangulate, once before each stage, with a message that ends in a newline.
    ''' </summary>
    Public Event StepCompleted As Action(Of String)
    ''' <summary>
    ''' Raised by Triangulate after generation, with the same object it returns.
    ''' </summary>
    Public Event TriangulationCompleted As Action(Of sDtmLite)

    Public Sub New()
    End Sub

    Public Sub New(ByVal _inFile As String, ByVal _outFile As String)
        inFile = _inFile
        outFile = _outFile
    End Sub

    Public Sub tri()

        ' A new project and drawing state are created for each run, so nothing carries over
        ' between calls.
        Dim drState As New classdrawingUI(New classProject("dxfView"), "preview")
        Dim pr As classProject = drState.parentProject
        pr.dtm = New classDTM()

        drState.CLI.dispatcher("impdeep """ + inFile + """ --nodialog")
        Console.Write("Importing from: " + inFile + vbNewLine)

        ' Redraws, then processes pending window messages, so the preview can repaint between
        ' stages while this method holds the thread.
        drState.updateView()
        Application.DoEvents()

        Console.Write("Calculating Triangles..." + vbNewLine)
        ' All three entry points use the same tria-then-flip order.
        drState.CLI.dispatcher("tria")

        drState.updateView()
        Application.DoEvents()
        Console.Write("Flipping edges" + vbNewLine)
        drState.CLI.dispatcher("flip")

        drState.updateView()
        Application.DoEvents()
        Console.Write("Exporting to: " + outFile + vbNewLine)
        drState.CLI.dispatcher("exptri """ + outFile + """ --nodialog")
        Console.Write("Done!" + vbNewLine)


    End Sub

    ''' <summary>
    ''' Runs on the caller's drawing state, so that state's project ends up holding the new DTM and
    ''' imported points.
    ''' </summary>
    Public Function Triangulate(ByRef drState As classdrawingUI, ByRef generator As deepSectionGenerator) As sDtmLite


        Dim pr As classProject = drState.parentProject
        pr.dtm = New classDTM()
        ' Imports directly from the generator object, with no file path or dialog involved.
        ImportDeepToProject(pr, generator)

        RaiseEvent StepCompleted("Calculating Triangles..." + vbNewLine)
        drState.CLI.dispatcher("tria")

        RaiseEvent StepCompleted("Flipping edges" + vbNewLine)
        drState.CLI.dispatcher("flip")

        RaiseEvent StepCompleted("Generating DTM" + vbNewLine)
        ' Generated after flip, so the result reflects the flipped triangulation.
        Dim dtmResults As sDtmLite = pr.dtm.generateDTMlite
        RaiseEvent TriangulationCompleted(dtmResults)

        Return dtmResults

    End Function


    ''' <summary>
    ''' Runs the same stages as Triangulate, but on a throwaway drawing state and without events,
    ''' for callers that need only the returned DTM.
    ''' </summary>
    Public Function TriangulateUnattended(ByRef generator As deepSectionGenerator) As sDtmLite
        Dim drState As New classdrawingUI(New classProject("dxfView"), "preview")
        Dim pr As classProject = drState.parentProject
        pr.dtm = New classDTM()

        ImportDeepToProject(pr, generator)

        drState.CLI.dispatcher("tria")
        drState.CLI.dispatcher("flip")
        Return pr.dtm.generateDTMlite()
    End Function

    'Outsourced dxView functions

    Public Shared Function GetSaveFilenameFromDialog(ByVal initialFilename As String, ByVal filter As String) As SaveFileDialog

        ' Returns the configured dialog without showing it. The caller shows it and reads
        ' FileName.
        Dim saveFileDlg As New SaveFileDialog

        saveFileDlg.Filter = filter

        ' The folder and name are preset only when the file already exists. Otherwise the dialog
        ' opens at its default location.
        If File.Exists(initialFilename) Then
            saveFileDlg.InitialDirectory = Path.GetDirectoryName(initialFilename)
            saveFileDlg.FileName = Path.GetFileName(initialFilename)
        End If

        Return saveFileDlg
    End Function
    ''' <summary>
    ''' Shows the dialog and returns its result. selectedFilename is assigned even after a cancel,
    ''' to whatever FileName then holds.
    ''' </summary>
    Public Shared Function GetOpenFilenameFromDialog(ByVal initialFilename As String, ByVal filter As String, ByRef selectedFilename As String) As DialogResult

        Dim openFileDlg As New OpenFileDialog

        openFileDlg.Filter = filter

        If File.Exists(initialFilename) Then
            openFileDlg.InitialDirectory = Path.GetDirectoryName(initialFilename)
            openFileDlg.FileName = Path.GetFileName(initialFilename)
        End If

        Dim result As DialogResult = openFileDlg.ShowDialog()
        selectedFilename = openFileDlg.FileName
        Return result
    End Function
    ''' <summary>
    ''' Returns the first argument after the program path as a String, or Nothing when there are no
    ''' arguments.
    ''' </summary>
    Public Shared Function GetImportFilenameFromCommandLine() As Object
        ' The first argument is the program itself.
        Dim args() As String = Environment.GetCommandLineArgs()
        If args.Length > 1 Then Return args(1)
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles the tokens of an import command. tokens(1) is the path, and --nodialog anywhere
    ''' among the tokens skips the dialog. A cancelled dialog or a Nothing result from importFromXML
    ''' exits before pr.dtm is touched. trigen is ByRef, so after a dialog is confirmed or skipped
    ''' the caller receives the loaded generator, or Nothing.
    ''' </summary>
    Public Shared Function ImportDeep(ByRef parentProject As classProject, ByRef trigen As deepSectionGenerator, ByVal tokens() As String) As Object
        Dim pr As classProject = parentProject
        Dim selectedFileName As String
        Dim openFileDlg As OpenFileDialog = New OpenFileDialog()
        openFileDlg.Filter = "TRIGEN Files (*.trigen)|*.trigen|XML Files (*.xml)|*.xml|All Files (*.*)|*.*"

        Dim initFile As String
        ' When the command has no second token, the dialog opens at its default folder.
        If tokens.Count > 1 Then
            initFile = tokens(1)
            If File.Exists(initFile) Then
                openFileDlg.InitialDirectory = Path.GetDirectoryName(initFile)
                openFileDlg.FileName = Path.GetFileName(initFile)
            End If
        End If

        If tokens.Contains("--nodialog") Then
            ' tokens(1) is taken as the file name as it stands. File.Exists above only affects the
            ' dialog preset.
            selectedFileName = tokens(1)
        Else
            If openFileDlg.ShowDialog() = DialogResult.OK Then
                selectedFileName = openFileDlg.FileName
            Else
                Exit Function
            End If
        End If

        ' A file that is no section imports nothing and keeps the old DTM, as a cancelled dialog
        ' does.
        trigen = deepSectionGenerator.importFromXML(selectedFileName)
        If trigen Is Nothing Then Exit Function
        ' ImportDeepToProject adds breaklines to pr.dtm, so a new DTM keeps them from stacking on
        ' an earlier import's.
        pr.dtm = New classDTM()
        ImportDeepToProject(pr, trigen)
    End Function
    ''' <summary>
    ''' Builds points and breaklines from the generator through classTrigonizer. Topo points replace
    ''' the project's points, while breaklines and the boundary are added to the existing pr.dtm.
    ''' When generateSimpleDTM is set, the generate, duplicate-check and densify stage and all
    ''' breakline work are skipped. Does nothing when trigen is Nothing.
    ''' </summary>
    Public Shared Sub ImportDeepToProject(ByRef pr As classProject, ByRef trigen As deepSectionGenerator)
        If Not trigen Is Nothing Then
            Dim tri As classTrigonizer = New classTrigonizer
            tri.importFromDeepX(trigen)

            If Not trigen.generateSimpleDTM Then
                tri.generate(trigen)
                tri.checkDuplicatePoints()
                tri.Densify(trigen, True, True)
            End If

            ' renum runs in both modes, after the optional stage and before pointArray is copied
            ' out.
            tri.renum()

            ' Clear followed by AddRange replaces the point list instead of appending to an
            ' earlier import's points.
            pr.entities.topoPoints.Clear()
            pr.entities.topoPoints.AddRange(tri.pointArray)

            If Not trigen.generateSimpleDTM Then
                For Each feature As sPolylineType In tri.breaklineEntitiesSource
                    pr.dtm.addBreaklineSource(feature)
                Next
                pr.dtm.boundary = tri.outerBound
                ' The outer bound is stored as the DTM boundary and also added as a breakline
                ' source.
                pr.dtm.addBreaklineSource(tri.outerBound)
            End If
        End If
    End Sub

End Class
