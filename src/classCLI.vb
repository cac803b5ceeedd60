''' <summary>
''' The triangulator's command line: impdeep [file] [--nodialog], tria, flip and
''' exptri [file] [--nodialog]. A quoted piece, such as a file path with spaces, is one token.
''' </summary>
Public Class classCLI
    Inherits baseClassCLI

    ''' <summary>
    ''' The section that impdeep read last.
    ''' </summary>
    Friend generator As deepSectionGenerator

    Public Sub New(ByVal _pr As classProject, ByVal _drUI As classdrawingUI)
        MyBase.New(_pr, _drUI)
    End Sub

    ''' <summary>
    ''' Runs the command and updates the view. An empty line gives False, like the base.
    ''' </summary>
    Public Overrides Function dispatcher(ByVal command_line As String) As Boolean
        Dim tokens As New List(Of String)
        Dim pieces() As String = command_line.Split(""""c)
        ' Odd pieces lie between quotes and stay whole.
        For i As Integer = 0 To pieces.Length - 1
            If i Mod 2 = 1 Then tokens.Add(pieces(i)) Else tokens.AddRange(tokenize(pieces(i)))
        Next
        If tokens.Count = 0 Then Return False

        Dim pr As classProject = parentProject
        Select Case tokens(0)
            Case "impdeep"
                TriangulatorConnector.ImportDeep(pr, generator, tokens.ToArray)
                drState.zoomToDrawingExtends(10)
            Case "tria"
                pr.dtm.importTerrainFromPoints(pr.entities.topoPoints, False)
                pr.dtm.Triangulate()
            Case "flip"
                ' A flip makes new edges that may cross a breakline too, so passes go on while the
                ' number of crossing edges still falls.
                Dim affected As List(Of classDTM.edgeKey) = pr.dtm.getAffectedEdges()
                Dim crossings As Integer
                Do
                    crossings = affected.Count
                    pr.dtm.flipAffectedEdges(affected)
                    affected = pr.dtm.getAffectedEdges()
                Loop While affected.Count < crossings
            Case "exptri"
                Dim fileName As String = If(tokens.Count > 1, tokens(1), "")
                If Not tokens.Contains("--nodialog") Then
                    Dim saveFileDlg As SaveFileDialog = TriangulatorConnector.GetSaveFilenameFromDialog(fileName, "XML Files (*.xml)|*.xml|All Files (*.*)|*.*")
                    ' A cancelled dialog writes nothing.
                    If saveFileDlg.ShowDialog() <> DialogResult.OK Then Exit Select
                    fileName = saveFileDlg.FileName
                End If
                pr.dtm.generateDTMlite().exportToXML(fileName)
        End Select
        drState.updateView()
        Return True
    End Function

End Class
