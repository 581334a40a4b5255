' Colors each mesh vertex by the number of topology edges that meet at it. A fixed gradient covers
' counts 2 to 10. Low counts are green, 5 to 7 are white, and 8 and above run from purple to red.
Imports RMA.OpenNURBS
Imports PointConstruct.Components
Imports RMA.Rhino

Namespace Components.Delaunay.Painters
    Public Class OccupancyPainter
        Inherits AbstractDelaunayPainter

#Region " Properties "

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Color vertices based on converging edges"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Occupancy"
            End Get
        End Property

#End Region

#Region " Methods "


        Protected Overrides Sub Paint_Mesh(ByVal construct As FaceServer, ByVal mesh As RMA.OpenNURBS.OnMesh)
            ' Create a vertex color array
            IPainter.Util.CreateFalseColorArray(mesh)
            ' depending on the occupancy number associated with each vertex, colors will vary
            Dim gradient As New PointConstruct.RhLib.GUI.OnColorGradient
            ' Grip positions are edge counts, not fractions of a range, so the same count gets the
            ' same colour on every mesh.
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(2.0, 100, 255, 0))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(3.0, 0, 200, 0))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(4.0, 0, 150, 50))

            ' Two identical white grips make counts 5, 6 and 7 all come out white.
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(5.0, 255, 255, 255))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(7.0, 255, 255, 255))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(8.0, 200, 0, 200))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(10.0, 200, 0, 0))

            ' Get the vertex count array
            Dim topology As IOnMeshTopology = mesh.Topology
            ' Appending one colour per vertex in index order keeps m_C aligned with m_V.
            For i As Integer = 0 To mesh.m_V.Count - 1
                ' Color = vertex occupancy
                Dim occ As Integer = mesh.VertexRef(i).MeshTopologyVertex.m_tope_count
                ' For example, a vertex where 6 edges meet gets white, and one where only 2 meet
                ' gets light green.
                mesh.m_C.Append(gradient.SolveColor(occ))
            Next
        End Sub
#End Region

    End Class
End Namespace
