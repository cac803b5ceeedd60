''' <summary>
''' The triangulator's drawing project: the base project's entities, with the DTM drawn over them
''' while flag.drawDTM is set.
''' </summary>
Public Class classProject
    Inherits baseClassProject

    Friend dtm As New classDTM

    Public Sub New(ByVal _name As String)
        MyBase.New(_name)
    End Sub

    Public Overrides Sub draw(ByRef surf As Graphics)
        MyBase.draw(surf)
        If flag.drawDTM Then dtm.drawTriangles(surf, prState)
    End Sub

End Class
