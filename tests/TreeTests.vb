Imports RMA.OpenNURBS

Public Class TreeTests
    ''' <summary>
    ''' Fifteen points. The last three crowd near the origin, which forces deeper splits there.
    ''' </summary>
    Private Const Cloud As String = "PointCloud 0.3,0.2,0 7.1,1.3,0 3.2,5.1,0 9.4,6.2,0 1.1,8.3,0 5.2,3.4,0 8.3,9.1,0 2.2,2.6,0 6.1,7.4,0 4.3,9.2,0 9.1,0.4,0 0.2,5.3,0 0.5,0.4,0 0.6,0.5,0 0.7,0.3,0"
    ''' <summary>
    ''' Two clusters of six points near opposite corners of a 10-unit square.
    ''' </summary>
    Private Const Corners As String = "PointCloud 0,0,0 1,2,0 2,1,0 3,3,0 4,1,0 1,4,0 10,10,0 9,8,0 8,9,0 7,7,0 6,9,0 9,6,0"

    <Fact>
    Public Sub QuadTreeLeavesHoldAtMostTheSampleThreshold()
        Session.Run(Cloud, "QuadTree", "1", "SampleThreshold", "2", "Complete")
        Dim mesh As OnMesh = Session.Geometry(Of OnMesh)(2)
        ' Parses the same points from the constant, skipping the leading command word.
        Dim sites = Cloud.Split(" "c).Skip(1).Select(Function(s) RMA.Rhino.MRhinoGetPoint.ParsePoint(s)).ToList()
        Dim held As Integer = 0
        For Each f As OnMeshFace In mesh.m_F
            ' Takes each face as a box with vertices 0 and 2 on opposite corners.
            Dim lo = mesh.m_V(f.vi(0)), hi = mesh.m_V(f.vi(2))
            ' The strict comparisons count a point only if it lies inside a leaf, not on its
            ' border.
            Dim inside As Integer = sites.Where(Function(p) p.x > Math.Min(lo.x, hi.x) AndAlso p.x < Math.Max(lo.x, hi.x) AndAlso p.y > Math.Min(lo.y, hi.y) AndAlso p.y < Math.Max(lo.y, hi.y)).Count()
            Assert.InRange(inside, 0, 2)
            held += inside
        Next
        ' The total must equal the point count, so every point lies strictly inside a leaf.
        Assert.Equal(sites.Count, held)
    End Sub

    <Fact>
    Public Sub OctreePreventVolumeUnderrunStopsTheSubdivision()
        Dim output As String = Session.Run(Corners, "Octree", "1", "SampleThreshold", "2", "Complete", "Octree", "1", "SampleThreshold", "2", "VolumeThreshold", "300", "PreventVolumeUnderrun", "Complete")
        ' Each box mesh has six faces, so more than 12 faces means the first run split past two
        ' boxes.
        Assert.True(Session.Geometry(Of OnMesh)(2).m_F.Count > 12)
        ' One split of the 10-unit cube leaves 125-unit boxes, not above the threshold: the two
        ' occupied boxes keep six points each.
        Assert.Equal(12, Session.Geometry(Of OnMesh)(3).m_F.Count)
    End Sub

    <Fact>
    Public Sub AcceptingTheEdgeLengthDefaultKeepsTheThreshold()
        Dim output As String = Session.Run(Cloud, "QuadTree", "1", "AreaThreshold", "4", "AreaThreshold", "ByEdgeLength", "", "Esc", "Esc",
                                           "Octree", "1", "VolumeThreshold", "8", "VolumeThreshold", "ByEdgeLength", "", "Esc", "Esc")
        ' The edge of a 4 square and of an 8 cube is 2; Enter takes it back to the same threshold.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(output, "Box edge length threshold <2>").Count)
        ' Typing 4 as an area or 8 as a volume must not be read as an edge of 4 or 8, which would
        ' give 4² = 16 or 8³ = 512.
        Assert.DoesNotContain("AreaThreshold=16", output)
        Assert.DoesNotContain("VolumeThreshold=512", output)
    End Sub

    <Fact>
    Public Sub FindLoopsOutlinesTheKeptLeaves()
        Session.Run(Corners, "TestFindLoops", "1", "10", "1", "")
        Dim loops = Session.Objects().Skip(1).Select(Function(o) DirectCast(o.Geometry(), OnPolylineCurve)).ToList()
        Assert.Equal(2, loops.Count)
        For Each outline As OnPolylineCurve In loops
            ' Each outline is closed: four corners plus the first point repeated, five in all.
            Assert.True(outline.IsClosed)
            Assert.Equal(5, outline.m_pline.Count)
            ' The perimeter matches a square of side 5.001, checked to six decimals.
            Assert.Equal(4 * 5.001, outline.m_pline.Length(), 6)
        Next
    End Sub
End Class
