' Leaves the mesh colours untouched and draws the plain shaded mesh.
Namespace Components.Delaunay.Painters
Public Class NullPainter
    Inherits AbstractDelaunayPainter
    Public Overrides ReadOnly Property Description As String
        Get
            Return "Does not change mesh colors"
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "None"
        End Get
    End Property

    Public Overrides Sub Render(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes, ByVal construct As IPointConstructAlgorithm)
        Dim server = CType(construct, FaceServer)
        If server.MeshManifestation Is Nothing Then Return
        ' This draws MeshManifestation directly, not the false-colour mesh object the base class
        ' draws.
        dp.DrawShadedMesh(server.MeshManifestation)
    End Sub

    ''' <summary>
    ''' The mesh is left as built, with no colours added.
    ''' </summary>
    Protected Overrides Sub Paint_Mesh(ByVal construct As Delaunay.FaceServer, ByVal mesh As RMA.OpenNURBS.OnMesh)

    End Sub
End Class
End Namespace
