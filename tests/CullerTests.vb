Imports System.Windows.Forms
Imports RMA.OpenNURBS
Imports PointConstruct.Components.Delaunay.Cullers

Public Class CullerTests
    ''' <summary>
    ''' Twelve points with seven on the convex hull, so the Delaunay mesh has 2·12 − 7 − 2 = 15
    ''' triangles, the count the face checks below work from.
    ''' </summary>
    Private Const Cloud As String = "PointCloud 0.3,0.2,0 7.1,1.3,0 3.2,5.1,0 9.4,6.2,0 1.1,8.3,0 5.2,3.4,0 8.3,9.1,0 2.2,2.6,0 6.1,7.4,0 4.3,9.2,0 9.1,0.4,0 0.2,5.3,0"

    ''' <summary>
    ''' Computes each face's area from the cross product of two edges in the xy plane, ignoring z.
    ''' For a=(0,0), b=(2,0) and c=(0,3) it gives |2·3 − 0·0| / 2 = 3. Only the first three vertex
    ''' indices are read, so each face is taken as a triangle.
    ''' </summary>
    Private Shared Function FaceAreas(ByVal mesh As OnMesh) As List(Of Double)
        Return mesh.m_F.Select(Function(f)
                                   Dim a = mesh.m_V(f.vi(0)), b = mesh.m_V(f.vi(1)), c = mesh.m_V(f.vi(2))
                                   ' CDbl widens the first product to Double before the
                                   ' subtraction, so the difference is not taken in single
                                   ' precision.
                                   Return Math.Abs(CDbl(b.x - a.x) * (c.y - a.y) - CDbl(c.x - a.x) * (b.y - a.y)) / 2
                               End Function).ToList()
    End Function

    <Fact>
    Public Sub AreaCullerLeavesTheLargeFacesOutOfTheMesh()
        ' Object 1 is the point cloud and object 2 the mesh the command adds. The empty answer
        ' ends the culler's own prompts before Complete is given.
        Dim output As String = Session.Run(Cloud, "Delaunay", "1", "Cullers", "Area", "5", "", "Complete")
        Assert.Contains("Area culler options (3.4 to 7.1)", output)
        Dim areas As List(Of Double) = FaceAreas(Session.Geometry(Of OnMesh)(2))
        ' The range means at least one of the 15 faces is culled and at least one is kept.
        Assert.InRange(areas.Count, 1, 14)
        ' The small margin over the threshold of 5 allows for vertex coordinates that are not held
        ' as doubles.
        Assert.True(areas.All(Function(a) a <= 5.0001))
    End Sub

    ''' <summary>
    ''' Eleven points with six on the hull, which gives 2·11 − 6 − 2 = 14 triangles.
    ''' </summary>
    Private Const Fan As String = "PointCloud 0,0,0 6,0,0 10,3,0 8,8,0 2,9,0 -1,5,0 4,4,0 7,3,0 3,1.5,0 4,0.3,0 2,0.35,0"

    <Fact>
    Public Sub CullersTagTheFacesOfARecompute()
        Session.Run(Fan, "Delaunay", "1", "Cullers", "Area", "7", "", "0", "Complete")
        ' Nine of the 14 triangles remain, so five faces were culled.
        Assert.Equal(9, Session.Geometry(Of OnMesh)(2).m_F.Count)
    End Sub

    <Fact>
    Public Sub ShaderChosenAfterCullingColoursEachKeptVertexOnce()
        ' The extra point at 20,20 only meets faces far larger than 20, so culling leaves it
        ' unused. The test expects the other 11 points to stay as vertices and the shader to
        ' colour exactly those.
        Session.Run(Fan.Replace("2,0.35,0", "2,0.35,0 20,20,0"), "Delaunay", "1", "Cullers", "Area", "20", "", "Shader", "UVW", "Complete")
        Dim mesh As OnMesh = Session.Geometry(Of OnMesh)(2)
        Assert.Equal(11, mesh.m_V.Count)
        Assert.Equal(mesh.m_V.Count, mesh.m_C.Count)
    End Sub

    <Fact>
    Public Sub CulledFacesAreDrawnInTheCullersColour()
        Dim output As String = Session.Run(Fan, "Delaunay", "1", "Cullers", "Area", "7", "", "Complete")
        ' Uses the same fan and threshold as the recompute test, where 14 − 9 = 5 faces are
        ' culled; those five are the triangles drawn.
        Assert.Contains("DrawTriangle=5", output)
    End Sub

    <Fact>
    Public Sub TopologyCullerPeelsTheNakedFacesAndCancelAddsNoCuller()
        ' The first Cullers prompt is left with Esc. The face count below holds only if that step
        ' adds no culler of its own.
        Session.Run(Cloud, "Delaunay", "1", "Cullers", "Esc", "Cullers", "Topology", "Filter", "", "Complete")
        ' Each of the 7 hull edges lies on its own face.
        Assert.Equal(15 - 7, Session.Geometry(Of OnMesh)(2).m_F.Count)
    End Sub

    <Fact>
    Public Sub IterativeExposedCullerPeelsAStripFromItsEnds()
        ' Each pass culls the end triangles, whose old boundary side and newly opened side make two.
        Session.Run("PointCloud 0,0,0 1,1,0 2,0,0 3,1,0 4,0,0 5,1,0 6,0,0 7,1,0 8,0,0", "Delaunay", "1", "Cullers", "Topology", "Filter", "Filter", "Filter", "Iterative", "", "Complete")
        ' Nine zigzag points give seven triangles in a row. Taking the two end triangles per pass
        ' empties the strip only if the passes repeat until nothing is left.
        Assert.Equal(0, Session.Geometry(Of OnMesh)(2).m_F.Count)
    End Sub

    ''' <summary>
    ''' Adds Area and Topology in the browser, removes Topology, lowers the Area threshold in its
    ''' front end and presses OK, which sends CloseCullServer to the command line.
    ''' </summary>
    <Fact>
    Public Sub BrowserAppliesItsCullersOnOK()
        ' Polls every 200 ms for the browser form, which appears only after the command reaches
        ' CULLSERVER. The handler stops the timer before acting, so the steps below run once.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim browser = Application.OpenForms.OfType(Of PointConstruct.GUI.CullerBrowser)().FirstOrDefault()
                                   If browser Is Nothing Then Return
                                   timer.Stop()
                                   browser.AppendCuller("Area")
                                   browser.AppendCuller("Topology")
                                   Dim list As Control = browser.Controls.Find("pnlCullerList", True)(0)
                                   Dim topology = list.Controls.OfType(Of PointConstruct.GUI.CullerBar)().Single(Function(b) b.Culler.Name = "Topology")
                                   topology.IsSelected = True
                                   DirectCast(browser.Controls.Find("btnRemove", True)(0), Button).PerformClick()
                                   ' After Remove, only the Area bar may be left in the list
                                   ' panel.
                                   Assert.Single(list.Controls)
                                   DirectCast(browser.Controls.Find("numThreshold", True)(0), NumericUpDown).Value = 5D
                                   DirectCast(browser.Controls.Find("btnOK", True)(0), Button).PerformClick()
                               End Sub
        timer.Start()
        ' The two-second pause gives the timer time to drive the browser before Complete is read.
        Dim output As String = Session.Run(Cloud, "Delaunay", "1", "CULLSERVER", "<wait>", "Complete")
        timer.Dispose()
        Assert.Contains("CloseCullServer", output)
        ' Pressing OK must also close the browser form.
        Assert.Empty(Application.OpenForms.OfType(Of PointConstruct.GUI.CullerBrowser)())
        Dim areas As List(Of Double) = FaceAreas(Session.Geometry(Of OnMesh)(2))
        Assert.InRange(areas.Count, 1, 14)
        Assert.True(areas.All(Function(a) a <= 5.0001))
    End Sub

    <Fact>
    Public Sub CullersCompareByName()
        ' EdgeCuller reports its name as Topology, as the expected array shows.
        Dim cullers As New List(Of PointConstruct.Components.Delaunay.ICuller) From {New RatioCuller(), New AreaCuller(), New EdgeCuller()}
        ' Sort with no comparer uses the elements' own IComparable ordering, so the expected order
        ' holds only if the cullers compare by Name.
        cullers.Sort()
        Assert.Equal({"Area", "Ratio", "Topology"}, cullers.Select(Function(c) c.Name).ToArray())
    End Sub
End Class
