Imports RMA.OpenNURBS

Public Class DelaunayTests
    Private Shared Function MeshVertices(ByVal mesh As OnMesh) As List(Of String)
        Return Enumerable.Range(0, mesh.m_V.Count).Select(Function(i) New On3dPoint(mesh.m_V(i).x, mesh.m_V(i).y, mesh.m_V(i).z).ToString()).OrderBy(Function(s) s).ToList()
    End Function

    <Fact>
    Public Sub NoiseIsRemovedAfterTheSolve()
        ' The answer −1 is rejected with a message before 0.5 is accepted. The baked UVW cloud is
        ' object 2.
        Dim output As String = Session.Run("PointCloud 0,0,0 4,0,0 4,3,0 0,3,0 2,1,0 1,2,0", "Delaunay", "1", "-1", "Noise", "0.5", "BAKEUVW", "Complete")
        Assert.Contains("Noise values have to be equal to or larger than zero", output)
        Dim uvw As OnPointCloud = Session.Geometry(Of OnPointCloud)(2)
        ' The points are compared after sorting, so only their values matter, not their order.
        ' They match the input exactly, so no noise is left in them.
        Assert.Equal({"0,0,0", "0,3,0", "1,2,0", "2,1,0", "4,0,0", "4,3,0"}, uvw.m_P.Select(Function(p) p.ToString()).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub NoiseWiderThanThePointsKeepsEveryPoint()
        ' A noise of 200 dwarfs the roughly 10-unit spread, yet all eight points must still become
        ' mesh vertices.
        Session.Run("PointCloud 0.5,0.3,1 7.2,1.1,0 3.3,5.4,2 9.1,6.2,0 1.4,8.3,0 5.6,3.1,0.5 8.2,9.4,0 4.4,9.9,0", "Delaunay", "1", "Noise", "200", "Complete")
        Assert.Equal(8, Session.Geometry(Of OnMesh)(2).m_V.Count)
    End Sub

    <Fact>
    Public Sub ThinTrianglesOnTheHullAreKept()
        Session.Run("PointCloud 19,5,0 17,14,0 5,16,0 14,16,0 15,20,0 18,6,0", "Delaunay", "1", "")
        ' Four of the six points lie on the hull, which gives 2·6 − 4 − 2 = 6 triangles. The count
        ' fails if any thin triangle along the hull is dropped.
        Assert.Equal(2 * 6 - 4 - 2, Session.Geometry(Of OnMesh)(2).m_F.Count)
    End Sub

    <Fact>
    Public Sub DeviationThresholdIsAPercentageOfTheLargestDeviation()
        Session.Run("PointCloud 0,0,0 10,0,0 10,10,0 0,10,0 5,5,10 2,8,1", "Delaunay", "1", "Shader", "Deviation", "20", "Complete")
        Dim mesh As OnMesh = Session.Geometry(Of OnMesh)(2)
        ' Finds the first vertex with exactly that z and returns its colour. Several corners share
        ' z=0, so the colour of the first one found is used.
        Dim colourAt = Function(z As Double) mesh.m_C(Enumerable.Range(0, mesh.m_V.Count).First(Function(i) mesh.m_V(i).z = z)).ToString()
        Assert.Equal("100,255,0", colourAt(0))
        Assert.Equal("220,0,35", colourAt(10))
        Assert.Equal("75,192,0", colourAt(1))
    End Sub

    Private Const Cloud As String = "PointCloud 0,0,0 7,1,0 3,5,0 9,6,0 1,8,0 5,3,0 8,9,0 2,2,0 6,7,0 4,9,0 9,0,0 0,5,0"

    <Fact>
    Public Sub MeshFacesAreTheDelaunayTrianglesInANewGroup()
        ' The empty answer accepts the options as they stand, and List then prints the objects.
        Dim output As String = Session.Run(Cloud, "Delaunay", "1", "", "List")
        Assert.Contains("Delaunay: success", output)
        Assert.Contains("[display] conduits=1", output)
        Assert.Matches("2 mesh vertices=12 faces=\d+ colours=yes box=\S+ group=""Delaunay \[.+\]""", output)
        Dim mesh As OnMesh = Session.Geometry(Of OnMesh)(2)
        ' The seven hull points give 2·12 − 7 − 2 = 15 triangles.
        Assert.Equal(2 * 12 - 7 - 2, mesh.m_F.Count)
        For Each f As OnMeshFace In mesh.m_F
            Dim a = mesh.m_V(f.vi(0)), b = mesh.m_V(f.vi(1)), c = mesh.m_V(f.vi(2))
            Dim circle As New OnCircle(New On3dPoint(a.x, a.y, 0), New On3dPoint(b.x, b.y, 0), New On3dPoint(c.x, c.y, 0))
            For i As Integer = 0 To mesh.m_V.Count - 1
                ' The empty-circle rule is checked in the xy plane. A face's own corners lie on
                ' its circle, and the 1e-6 margin lets them pass.
                Assert.True(circle.Center.DistanceTo(New On3dPoint(mesh.m_V(i).x, mesh.m_V(i).y, 0)) > circle.radius - 0.000001)
            Next
        Next
    End Sub

    <Fact>
    Public Sub EscapeAtTheOptionsAddsNothingAndTooFewPointsFail()
        ' Two Esc answers leave the shader choice and then the options, so nothing is added. The
        ' two typed points become objects 2 and 3, and Delaunay on only those two must fail.
        Dim output As String = Session.Run(Cloud, "Delaunay", "1", "Shader", "Esc", "Esc", "Point 0,0,0", "Point 1,1,0", "Delaunay", "2 3", "")
        Assert.Contains("Delaunay: cancel", output)
        Assert.Contains("No Delaunay solution could be found", output)
        Assert.Contains("Delaunay: failure", output)
        ' The document holds only the cloud and the two points, with no mesh.
        Assert.Equal(3, Session.Objects().Count)
    End Sub

    <Fact>
    Public Sub GuideTriangulatesInItsPlaneAndReturnsToWorldSpace()
        ' The points lie in the YZ plane. Their y,z pairs have five hull vertices, so there are
        ' 2·5 − 5 − 2 = 3 triangles.
        Dim output As String = Session.Run("PointCloud 0,0,0 0,1,5 0,2,0 0,3,5 0,4,1", "Delaunay", "1", "Guide", "WorldPlanar", "YZ", "Complete")
        Dim mesh As OnMesh = Session.Geometry(Of OnMesh)(2)
        Assert.Equal(3, mesh.m_F.Count)
        ' Every vertex must come back with x = 0, in the guide's own plane.
        Assert.True(Enumerable.Range(0, mesh.m_V.Count).All(Function(i) mesh.m_V(i).x = 0))
        ' The same plane through typed points.
        Session.Run("PointCloud 0,0,0 0,1,5 0,2,0 0,3,5 0,4,1", "Delaunay", "1", "Guide", "Planar", "0,0,0", "0,1,0", "0,0,1", "Complete")
        Assert.Equal(3, Session.Geometry(Of OnMesh)(2).m_F.Count)
    End Sub

    <Theory>
    <InlineData("UVW")>
    <InlineData("XYZ")>
    <InlineData("Slope")>
    <InlineData("Terrain")>
    <InlineData("Occupancy")>
    Public Sub ShaderColoursEveryVertex(ByVal shader As String)
        ' Raising one point to z=2 gives the shaders some height to vary by. The test expects more
        ' than one distinct colour.
        Session.Run(Cloud.Replace("3,5,0", "3,5,2"), "Delaunay", "1", "Shader", shader, "", "Complete")
        Dim mesh As OnMesh = Session.Geometry(Of OnMesh)(2)
        Assert.Equal(mesh.m_V.Count, mesh.m_C.Count)
        Assert.True(mesh.m_C.Select(Function(c) c.ToString()).Distinct().Count() > 1)
    End Sub
End Class
