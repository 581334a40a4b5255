' Sets up Rhino display-pipeline attributes and draws simple geometry for painters. One routine
' sets attributes for vertex-coloured shading and another for thick black outlines on naked mesh
' edges. RenderFalseColorMesh applies both of those and then draws a mesh object. RenderBoxCorners
' marks each corner of a box with three short axis-aligned ticks pointing toward the box centre.
' The attribute routines write straight into the attributes object they are given, so the caller's
' attributes remain changed after drawing.
Imports RMA.OpenNURBS
Imports RMA.Rhino
Namespace Components
    Public NotInheritable Class ConstructPainterUtil
        ''' <summary>
        ''' The class holds only shared members, and this constructor keeps it from being created
        ''' from outside.
        ''' </summary>
        Protected Sub New()
        End Sub
        ''' <summary>
        ''' The wireframe is hidden and only the open boundary edges are drawn, forced to black at
        ''' thickness 2.
        ''' </summary>
        Public Shared Sub SetupMeshEdgePipelineAttributes(ByVal iAttributes As RMA.Rhino.MDisplayPipelineAttributes)
            iAttributes.m_bShowMeshWires = False
            iAttributes.m_bShowMeshNakedEdges = True
            iAttributes.m_bMeshNakedEdgeOverride = True
            iAttributes.m_MeshNakedEdgeColor = New RMA.OpenNURBS.OnColor(0, 0, 0)
            iAttributes.m_nMeshNakedEdgeThickness = 2
        End Sub
        ''' <summary>
        ''' Object, default and back-face materials and shading are switched off, and culling is
        ''' disabled. Back faces are drawn with a back material that takes its colours from the mesh
        ''' vertices, so the false colours show from either side.
        ''' </summary>
        Public Shared Sub SetupFalseColorMeshPipelineAttributes(ByVal iAttributes As RMA.Rhino.MDisplayPipelineAttributes)
            iAttributes.m_bShadeSurface = True
            iAttributes.m_bUseObjectBFMaterial = False
            iAttributes.m_bUseDefaultBackface = False
            iAttributes.m_bUseDefaultMesh = False
            iAttributes.m_bCullBackfaces = False
            iAttributes.m_bUseDefaultShading = False
            iAttributes.m_bUseObjectMaterial = False
            iAttributes.m_pMaterial.m_BackMaterial.m_bUseVertexColors = True
        End Sub
        Public Shared Sub RenderFalseColorMesh(ByVal iPipeline As RMA.Rhino.MRhinoDisplayPipeline, _
          ByVal iAttributes As RMA.Rhino.MDisplayPipelineAttributes, ByVal iMeshObject As RMA.Rhino.MRhinoMeshObject)
            If iMeshObject Is Nothing Then Return
            SetupFalseColorMeshPipelineAttributes(iAttributes)
            SetupMeshEdgePipelineAttributes(iAttributes)
            iPipeline.DrawObject(iMeshObject)
        End Sub
        Public Shared Sub RenderBoxCorners(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal box As OnBox)
            If box Is Nothing Then Return
            Dim diag As RMA.OpenNURBS.On3dVector = box.Diagonal
            ' Tick length is a tenth of the thinnest box side that has a length, e.g. a 10 x 4 x 2
            ' box gives 0.2-unit ticks and a flat 10 x 4 x 0 box 0.4-unit ticks.
            Dim drawSize As Double = 0
            ' Zero-length sides are skipped. A box with no side longer than zero keeps drawSize at
            ' 0, so every tick has zero length.
            For Each side As Double In New Double() {box.Width, box.Depth, box.Height}
                If side > 0 AndAlso (drawSize = 0 OrElse 0.1 * side < drawSize) Then drawSize = 0.1 * side
            Next
            Dim pts As RMA.OpenNURBS.On3dPointArray = New On3dPointArray
            box.GetCorners(pts)
            For Each v As RMA.OpenNURBS.On3dPoint In pts
                ' Math.Sign of the corner-to-centre vector points each tick inward. For a box from
                ' (0,0,0) to (10,4,2), the corner (10,0,0) with centre (5,2,1) gives signs
                ' (-1,+1,+1). On a flat axis the sign is 0 and that tick has no length.
                diag = box.Center - v
                dp.DrawLine(v, v + New RMA.OpenNURBS.On3dVector(Math.Sign(diag.x) * drawSize, 0, 0))
                dp.DrawLine(v, v + New RMA.OpenNURBS.On3dVector(0, Math.Sign(diag.y) * drawSize, 0))
                dp.DrawLine(v, v + New RMA.OpenNURBS.On3dVector(0, 0, Math.Sign(diag.z) * drawSize))
            Next
        End Sub
    End Class
End Namespace
