' Colors each mesh vertex by the absolute z component of its normal. The colour scale runs over a
' six-stop gradient stretched from the smallest to the largest such value in this mesh. For unit
' normals, flat areas are near 1 and steep areas are near 0, but the colours are relative to each
' mesh's own range. Normals are read by vertex index, so m_N must hold one normal per vertex.
Imports RMA.OpenNURBS
Imports PointConstruct.Components
Imports RMA.Rhino

Namespace Components.Delaunay.Painters
    Public Class SlopePainter
        Inherits AbstractDelaunayPainter

#Region " Properties "

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Maps slope normal vector to RGB space"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Slope"
            End Get
        End Property

#End Region

#Region " Methods "

        Protected Overrides Sub Paint_Mesh(ByVal construct As FaceServer, ByVal mesh As RMA.OpenNURBS.OnMesh)
            IPainter.Util.CreateFalseColorArray(mesh)
            ' Starting at the extremes lets the first value set both min and max.
            Dim min As Double = Double.MaxValue
            Dim max As Double = Double.MinValue
            Dim values(mesh.m_V.Count - 1) As System.Double

            For i As Integer = 0 To values.GetUpperBound(0)
                ' For a unit normal this is the cosine of the angle from vertical, and the sign is
                ' dropped so faces pointing up and down match.
                values(i) = Math.Abs(mesh.m_N(i).z)
                min = Math.Min(min, values(i))
                max = Math.Max(max, values(i))
            Next

            Dim gradient As New PointConstruct.RhLib.GUI.OnColorGradient
            ' Grips sit at 0, 20, 40, 60, 80 and 100 percent of the range; with min 0.5 and max 1
            ' they fall at 0.5, 0.6, 0.7, 0.8, 0.9 and 1.0. If all values are equal, every grip
            ' sits at the same value.
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(min + (0.0 * (max - min)), 110, 220, 0))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(min + (0.2 * (max - min)), 0, 220, 100))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(min + (0.4 * (max - min)), 0, 80, 255))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(min + (0.6 * (max - min)), 150, 0, 200))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(min + (0.8 * (max - min)), 230, 0, 50))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(min + (1.0 * (max - min)), 255, 190, 0))

            ' One colour per vertex, in index order, from the values computed above.
            For i As Integer = 0 To mesh.VertexCount - 1
                mesh.m_C.Append(gradient.SolveColor(values(i)))
            Next
        End Sub
#End Region

    End Class
End Namespace
