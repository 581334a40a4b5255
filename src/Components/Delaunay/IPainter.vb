' A painter colours a mesh from face data held by a FaceServer, can ask the user for its settings,
' and draws the mesh in a display pipeline. The nested Util class holds helpers for filling
' per-vertex colours.
Imports RMA.OpenNURBS
Imports RMA.Rhino
Namespace Components.Delaunay
    Public Interface IPainter
        Inherits INamed
        Sub ApplyColors(ByVal iMesh As RMA.OpenNURBS.OnMesh, ByVal fServer As FaceServer)
        Function PromptForSettings(ByVal vServer As FaceServer) As Boolean
        Sub RenderMesh(ByVal iPipeline As RMA.Rhino.MRhinoDisplayPipeline, ByVal iPipelineAttributes As RMA.Rhino.MDisplayPipelineAttributes, ByVal iFServer As FaceServer)
        NotInheritable Class Util
            Private Sub New()
            End Sub
            Public Shared Sub CreateFalseColorArray(ByVal iMesh As OnMesh)
                ' The new colour array replaces any earlier colours and is sized from the vertex
                ' count, ready for one colour per vertex.
                iMesh.m_C = New ArrayOnColor(iMesh.m_V.Count)
            End Sub
            ''' <summary>
            ''' Where value lies between min and max, from 0 to 1; a flat range (max = min) gives 0.
            ''' </summary>
            Public Shared Function Fraction(ByVal value As Double, ByVal min As Double, ByVal max As Double) As Double
                ' For example, value 15 with min 10 and max 30 gives 0.25. Values outside the
                ' range are not clamped, so 35 gives 1.25.
                Return If(max > min, (value - min) / (max - min), 0)
            End Function
        End Class
    End Interface
End Namespace
