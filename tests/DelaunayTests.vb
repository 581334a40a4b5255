Imports RMA.OpenNURBS

Public Class DelaunayTests
    Private Shared Function MeshVertices(ByVal mesh As OnMesh) As List(Of String)
        Return Enumerable.Range(0, mesh.m_V.Count).Select(Function(i) New On3dPoint(mesh.m_V(i).x, mesh.m_V(i).y, mesh.m_V(i).z).ToString()).OrderBy(Function(s) s).ToList()
    End Function

    <Fact>
    Public Sub NoiseIsRemovedAfterTheSolve()
        Session.Run("PointCloud 0,0,0 4,0,0 4,3,0 0,3,0 2,1,0 1,2,0", "Delaunay", "1", "Noise", "0.5", "BAKEUVW", "Complete")
        Dim uvw As OnPointCloud = Session.Geometry(Of OnPointCloud)(2)
        Assert.Equal({"0,0,0", "0,3,0", "1,2,0", "2,1,0", "4,0,0", "4,3,0"}, uvw.m_P.Select(Function(p) p.ToString()).OrderBy(Function(s) s).ToArray())
    End Sub
End Class
