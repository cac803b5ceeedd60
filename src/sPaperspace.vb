''' <summary>
''' Paper width and height, landscape unless set otherwise.
''' </summary>
Public Class sPaperspace

    Friend width As Double
    Friend height As Double
    Friend landscape As Boolean = True

End Class
