Imports RMA.OpenNURBS
Imports PointConstruct.Components

Public Class PointInputTests
    <Fact>
    Public Sub StartRegistersEveryCommandClass()
        Dim output As String = Session.Run()
        ' Counts the concrete subclasses of MRhinoCommand in the plug-in assembly, which must
        ' match both the printed count and the host's registry.
        Dim commandTypes As Integer = GetType(PointConstruct.Plugin.PointConstructPlugIn).Assembly.GetTypes().Count(Function(t) Not t.IsAbstract AndAlso t.IsSubclassOf(GetType(RMA.Rhino.MRhinoCommand)))
        Assert.Contains("Loaded plug-in PointSetTools 1.0.0.2", output)
        Assert.Contains(commandTypes & " commands: 3DVoronoi ConvexHull", output)
        Assert.Equal(commandTypes, RMA.Rhino.RhinoHost.Commands.Count)
    End Sub

    <Fact>
    Public Sub PointCloudAndCurveSamplesBecomeHullVertices()
        ' Answers "1 2" select both the cloud and the polyline, and 2.5 is the curve sampling
        ' interval. The hull vertices are the polyline's corners, since the cloud points lie
        ' inside.
        Session.Run("PointCloud 5,1,0 8,2,0", "Polyline 0,0,0 10,0,0 10,5,0", "ConvexHull", "1 2", "2.5")
        Dim hull As OnPolylineCurve = Session.Geometry(Of OnPolylineCurve)(3)
        Assert.Equal({"10,0,0", "10,5,0", "0,0,0", "10,0,0"}, Session.Points(hull))
    End Sub

    <Fact>
    Public Sub EscapeAtTheSelectionAddsNothing()
        ' Esc at the object selection cancels, and only the typed point stays in the document.
        Dim output As String = Session.Run("Point 0,0,0", "ConvexHull", "Esc")
        Assert.Contains("ConvexHull: cancel", output)
        Assert.Single(Session.Objects())
    End Sub

    <Fact>
    Public Sub CancellingTheSampleIntervalAddsNothing()
        ' Esc at the sample interval prompt cancels after a selection was made.
        Dim output As String = Session.Run("Polyline 0,0,0 10,0,0 10,5,0", "ConvexHull", "1", "Esc")
        Assert.Contains("ConvexHull: cancel", output)
        Assert.Single(Session.Objects())
    End Sub

    <Fact>
    Public Sub CurveSamplesCloseToAKinkAreMerged()
        Dim samples As New VertexServer()
        samples.Add(0.0, 0.0) : samples.Add(9.9995, 0.0) : samples.Add(10.0, 0.0) : samples.Add(10.0, 5.0)
        ' The points 9.9995 and 10.0 are 0.0005 apart, which is under 0.002, so they merge. Four
        ' samples become three.
        samples.RemoveVerticesByProximity(0.002)
        Assert.Equal(3, samples.Count)
    End Sub
End Class
