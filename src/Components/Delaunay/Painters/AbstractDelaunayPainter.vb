' Base class for the Delaunay mesh painters. FaceServer.ComputeMeshManifestation calls Paint with
' itself and the fresh mesh, and Paint casts both and hands them to the subclass's Paint_Mesh.
' Render draws the server's mesh object in false colour.
Namespace Components.Delaunay.Painters
Public MustInherit Class AbstractDelaunayPainter
    Implements IConstructPainter
    Public MustOverride ReadOnly Property Description As String Implements IConstructPainter.Description
    Public MustOverride ReadOnly Property Name As String Implements IConstructPainter.Name
    Protected MustOverride Sub Paint_Mesh(ByVal construct As FaceServer, ByVal mesh As RMA.OpenNURBS.OnMesh)

    Public Sub Paint(ByVal construct As IPointConstructAlgorithm, Optional ByVal goo As Object = Nothing) Implements IConstructPainter.Paint
        ' A missing construct or mesh makes this return without painting; a construct that is not
        ' a FaceServer makes CType throw.
        If construct Is Nothing Then Return
        If goo Is Nothing Then Return
        Paint_Mesh(CType(construct, FaceServer), CType(goo, RMA.OpenNURBS.OnMesh))
    End Sub

    ''' <summary>
    ''' The default asks for nothing and accepts, so PromptForPainter goes on to install the
    ''' painter.
    ''' </summary>
    Public Overridable Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean Implements IConstructPainter.PromptForSettings
        Return True
    End Function

    Public Overridable Sub Render(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes, ByVal construct As IPointConstructAlgorithm) Implements IConstructPainter.Render
        Dim server = CType(construct, FaceServer)
        If server Is Nothing Then Return
        Dim visual_manifestation = server.MeshManifestationObject
        If visual_manifestation Is Nothing Then Return
        ConstructPainterUtil.RenderFalseColorMesh(dp, att, visual_manifestation)
    End Sub

    Protected Sub ShadeMesh(ByVal iMesh As RMA.OpenNURBS.OnMesh)
        ' Colour i is paired with normal i, so the mesh needs at least as many normals as colours.
        For i = 0 To iMesh.m_C.Count() - 1
            RhLib.Math.Util.FalloffShadeColor(iMesh.m_C(i), iMesh.m_N(i), 0.8)
        Next
    End Sub
End Class
End Namespace
