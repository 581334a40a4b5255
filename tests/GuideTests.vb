Imports RMA.OpenNURBS
Imports PointConstruct.Components.Guides

Public Class GuideTests
    ''' <summary>
    ''' Queues the answers, joined by line feeds, on a fresh command line. It then asserts that
    ''' PromptForSettings accepts them and returns the same guide, so calls can be written inline.
    ''' </summary>
    Private Shared Function Chosen(ByVal guide As AbstractGuide, ByVal ParamArray answers() As String) As AbstractGuide
        RMA.Rhino.RhinoCommandLine.Start(New IO.StringReader(String.Join(vbLf, answers)), New IO.StringWriter(), False)
        Assert.True(guide.PromptForSettings(Nothing))
        Return guide
    End Function

    ''' <summary>
    ''' Points off the guide come back where they were: w is measured as the guide projects it.
    ''' </summary>
    <Fact>
    Public Sub UnprojectUndoesProjectOffTheGuide()
        ' Spherical and hyperbolic guides each take one point, one number and two more points as
        ' answers.
        Dim guides() As AbstractGuide = {Chosen(New WorldPlanarGuide(), "XZ"), Chosen(New WorldPlanarGuide(), "YZ"), Chosen(New SphericalGuide(), "0,0,0", "3", "3,0,0", "0,0,9"), Chosen(New HyperbolicGuide(), "0,0,0", "3", "3,0,0", "0,0,9")}
        For Each guide As AbstractGuide In guides
            ' Both points lie off every guide, and one has negative coordinates, so the test
            ' covers the round trip away from the surface.
            For Each p As On3dPoint In {New On3dPoint(1, 2, 3), New On3dPoint(-0.5, 0.25, -2)}
                Dim back As On3dPoint = guide.Unproject(guide.Project(p))
                ' The message names the guide and the point so a failure can be traced.
                Assert.True(back.DistanceTo(p) < 0.000001, guide.Name & ": " & p.ToString() & " came back as " & back.ToString())
            Next
        Next
    End Sub
End Class
