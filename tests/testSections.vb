Imports System.IO

''' <summary>
''' Sections and canvases for the tests, built as a host builds them.
''' </summary>
Friend Module testSections

    Friend ReadOnly samplePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.trigen")

    Friend Function newPolyline(ParamArray xy() As Double) As sPolylineType
        Dim poly As New sPolylineType
        For i As Integer = 0 To xy.Length - 2 Step 2
            poly.addVertex(xy(i), xy(i + 1))
        Next
        Return poly
    End Function

    ''' <summary>
    ''' A section from x 0 to width and y 0 down to -depth, with a wall at a third and at two
    ''' thirds of the width, and the pit between them dug to a quarter of the depth.
    ''' </summary>
    Friend Function newSection(ByVal width As Double, ByVal depth As Double, Optional ByVal surfaceLeft As sPolylineType = Nothing) As deepSectionGenerator
        Dim x0 As Double = width / 3, x1 As Double = 2 * width / 3
        Dim generator As New deepSectionGenerator With {.piLeft = 0, .piRight = width, .piTop = 0, .piBottom = -depth, .useRightWall = True}
        generator.surfacesLeft.Add(If(surfaceLeft, newPolyline(0, 0, x0 - 0.5, 0)))
        generator.surfacesMid.Add(newPolyline(x0 + 0.6, -depth / 4, x1, -depth / 4))
        generator.surfacesRight.Add(newPolyline(x1 + 1.1, 0, width, 0))
        generator.Wall0 = New deepSectionGenerator.generatorWall With {.x = x0, .top = 0, .L = depth / 2, .W = 0.6}
        generator.Wall1 = New deepSectionGenerator.generatorWall With {.x = x1, .top = 0, .L = depth / 2, .W = 0.6}
        Return generator
    End Function

    Friend Function newCanvas() As classdrawingUI
        Return New classdrawingUI(New classProject("test"), "test")
    End Function

    Friend Function projectOf(ByVal drState As classdrawingUI) As classProject
        Return drState.parentProject
    End Function

End Module
