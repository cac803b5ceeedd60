''' <summary>
''' Holds the display settings shared by the drawing code: the zoom limits, the text scale, flags
''' for drawing topo points and their heights, inclinometer sizing and pen width, and a flag for a
''' pan in progress. The constructor sets the zoom limits to 0.1 through 40.
''' </summary>
Public Class classDisplayState
    Friend maxZoomFactor As Double
    Friend minZoomFactor As Double
    Friend textscale As Double = 1
    Friend flagDrawTopoPoints As Boolean = True
    Friend flagDrawTopoPointsHT As Boolean = True 'flag to show point height or not in plan (DataGrid)
    Friend currentDate As New Date
    Friend inclinometerDeltaAngle As Double = 0
    Friend fixedInclinometerScale As Boolean = True
    Friend fixedInclinometerSizeFactor As Double = 5
    Friend baseInclinometerSize = 2
    Friend inclinometerGraphPenWidth = 2
    Friend flag_onPan As Boolean = False

    Public Sub New()
        Me.setZoomBounds(0.1, 40)
    End Sub


    Friend Sub setZoomBounds(ByVal _zmin As Double, ByVal _zmax As Double)
        Me.minZoomFactor = _zmin
        Me.maxZoomFactor = _zmax
    End Sub


End Class
