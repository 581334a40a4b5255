Imports RMA.OpenNURBS

Public Class GridAndNetworkTests
    Private Const Corner As String = "PointCloud 0,0,0 1,0.5,0 4,0.2,0 0.2,4,0 3.9,1,0"

    Private Shared Function LinesOf() As List(Of OnLine)
        Return Session.Objects().Select(Function(o) TryCast(o.Geometry(), OnLineCurve)).Where(Function(c) c IsNot Nothing).Select(Function(c) c.m_line).ToList()
    End Function

    <Fact>
    Public Sub PixelGridMeshesTheOccupiedCells()
        Dim output As String = Session.Run(Corner, "PixelGrid", "1", "XCount", "2", "YCount", "2", "Complete", "List")
        Assert.Contains("mesh vertices=12 faces=3 colours=yes box=(0,0,0)-(4,4,0)", output)
    End Sub

    ''' <summary>
    ''' The host runs as the start command runs it, where an exception left on the worker thread
    ''' ends the process. The first Esc of each pair is taken by the progress prompt or, once the
    ''' grid is done, by the options; the second ends the command or is an unknown command.
    ''' </summary>
    <Fact>
    Public Sub EscapeWhileTheGridRecomputesKeepsTheHostRunning()
        Dim start As New Diagnostics.ProcessStartInfo("mono", String.Format("""{0}"" ""{1}""", GetType(RMA.Rhino.RhinoHost).Assembly.Location, Session.PlugInPath)) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using host As Diagnostics.Process = Diagnostics.Process.Start(start)
            host.StandardInput.WriteLine("PointCloud 0,1.5,0 0,1.6,0 1.5,0,0 1.5,1.5,0 1.2,1.2,0 1.8,1.8,0 2.5,1.5,0 1.5,2.5,0 3.5,4,0 4,0.5,0")
            For i As Integer = 3 To 12 : host.StandardInput.WriteLine("PixelGrid" & vbLf & "All" & vbLf & i & vbLf & "Esc" & vbLf & "Esc") : Next
            host.StandardInput.WriteLine("List")
            host.StandardInput.Close()
            Assert.Matches("Command: List\r?\n1 pointcloud points=10", host.StandardOutput.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub ExposureColoursCellsByTheirSidesOnEmptiness()
        Session.Run(Corner, "PixelGrid", "1", "XCount", "2", "YCount", "2", "Shader", "Exposure", "Complete")
        Dim mesh As OnMesh = Session.Geometry(Of OnMesh)(2)
        Dim colourOfCellAt = Function(x As Single, y As Single) mesh.m_C(Enumerable.Range(0, mesh.m_V.Count).First(Function(i) mesh.m_V(i).x = x AndAlso mesh.m_V(i).y = y)).ToString()
        ' The two border sides and nothing else: lower left.
        Assert.Equal("255,200,0", colourOfCellAt(0, 0))
        ' Two border sides and the empty upper right cell: lower right and upper left.
        Assert.Equal("228,100,0", colourOfCellAt(4, 0))
    End Sub

    <Fact>
    Public Sub NetworkLinksNeighboursWithinLengthAndOccupancy()
        Dim output As String = Session.Run("PointCloud 0,0,0 1,0.1,0 2,0,0 3,0.1,0 4,0,0 5,0.1,0 9,9,0", "Network", "1", "Length", "1.5", "Occupancy", "2", "Complete")
        Assert.Contains("Network: success", output)
        Dim lines As List(Of OnLine) = LinesOf()
        Assert.Equal(5, lines.Count)
        Assert.True(lines.All(Function(l) l.Length < 1.5))
    End Sub

    <Fact>
    Public Sub StrainColoursTheShortestGreenAndTheLongestRed()
        Session.Run("PointCloud 0,0,0 1,0.1,0 2.5,0,0", "Network", "1", "Length", "2", "Complete")
        Dim colours = Session.Objects().Skip(1).OrderBy(Function(o) DirectCast(o.Geometry(), OnLineCurve).m_line.Length).Select(Function(o) o.m_Attributes.m_color.ToString()).ToList()
        Assert.Equal({"0,150,0", "200,0,0"}, colours)
    End Sub

    <Fact>
    Public Sub GuidedNetworkAndGridComeBackToTheirPoints()
        Dim cloud As String = "PointCloud 0.3,1,0.2 7.1,2,1.3 3.2,3,5.1 9.4,4,6.2 1.1,5,8.3 5.2,6,3.4 8.3,7,9.1 2.2,8,2.6"
        Dim output As String = Session.Run(cloud, "Network", "1", "Guide", "WorldPlanar", "XZ", "Length", "4", "Complete", "PixelGrid", "1", "Guide", "WorldPlanar", "XZ", "XCount", "2", "YCount", "2", "Complete", "List")
        Assert.Contains("line from (5.2,6,3.4) to (2.2,8,2.6)", output)
        Assert.Contains("mesh vertices=16 faces=4 colours=yes box=(0.3,0,0.2)-(9.4,0,9.1)", output)
    End Sub
End Class
