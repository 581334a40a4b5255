' Base class for painters that work on a pixel grid. Paint casts the construct to PixelGrid and
' passes it to the subclass's Paint_Grid. Render draws the grid's mesh in false colour and then
' the corners of its bounding box. Subclasses supply the name, the description and the grid
' painting, and PromptForSettings accepts by default.
Imports PointConstruct.Components
Imports PointConstruct.Components.PixelGrid

Namespace Components.PixelGrid.Painters

    Public MustInherit Class AbstractPixelGridPainter
        Implements Components.IConstructPainter

        Public MustOverride ReadOnly Property Description() As String Implements Components.IConstructPainter.Description
        Public MustOverride ReadOnly Property Name() As String Implements Components.IConstructPainter.Name

        Public Sub Paint(ByVal construct As Components.IPointConstructAlgorithm, Optional ByVal goo As Object = Nothing) Implements Components.IConstructPainter.Paint
            If construct Is Nothing Then Exit Sub

            ' DirectCast throws if the construct is not a PixelGrid; the optional goo argument is
            ' ignored.
            Me.Paint_Grid(DirectCast(construct, Components.PixelGrid.PixelGrid))
        End Sub

        Protected MustOverride Sub Paint_Grid(ByVal grid As PixelGrid)

        Public Overridable Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean Implements IConstructPainter.PromptForSettings
            Return True
        End Function

        Public Overridable Sub Render(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes, ByVal construct As Components.IPointConstructAlgorithm) Implements Components.IConstructPainter.Render
            Dim mesh As RMA.Rhino.MRhinoMeshObject

            Dim grid As PixelGrid = DirectCast(construct, PixelGrid)
            mesh = grid.MeshManifestationObject
            ' With no mesh the method returns early, so the box corners are not drawn either.
            If mesh Is Nothing Then Exit Sub


            ConstructPainterUtil.RenderFalseColorMesh(dp, att, mesh)

            ConstructPainterUtil.RenderBoxCorners(dp, grid.BoundingBox)
        End Sub
    End Class

End Namespace
