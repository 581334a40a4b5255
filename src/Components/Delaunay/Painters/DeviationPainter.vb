' Colors each mesh vertex by the absolute W value that the face server gives for it, measured
' against the largest such value in the mesh. A threshold fraction splits the gradient into two
' parts. Values up to the threshold get green shades, and values above it run from orange to red.
' PromptForSettings can change the threshold from its default of 0.2.
Imports RMA.OpenNURBS
Imports PointConstruct.Components
Imports RMA.Rhino

Namespace Components.Delaunay.Painters
    Public Class DeviationPainter
        Inherits AbstractDelaunayPainter

#Region " Members "

        ''' <summary>
        ''' Fraction of the largest deviation at which the colours change from green to orange; 0.2
        ''' means 20 percent.
        ''' </summary>
        Protected m_Threshold As Double = 0.2

#End Region

#Region " Properties "

        Public Overrides Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean
            ' The prompt takes a percentage; m_Threshold keeps it as a fraction of the largest deviation.
            Dim percentage As Double = 100 * m_Threshold
            ' The prompt allows 0.1 to 99.9 percent, which keeps m_Threshold between 0.001 and
            ' 0.999; on cancel the threshold is unchanged and False is returned.
            If RhUtil.RhinoGetNumber("Threshold value in deviation percentage", True, False, percentage, 0.1, 99.9) = IRhinoCommand.result.success Then
                m_Threshold = percentage / 100
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Maps UVW deviation to RGB space"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Deviation"
            End Get
        End Property

#End Region

#Region " Methods "

        Protected Overrides Sub Paint_Mesh(ByVal construct As FaceServer, ByVal mesh As RMA.OpenNURBS.OnMesh)
            IPainter.Util.CreateFalseColorArray(mesh)

            ' Index i of VertexServer is read for mesh vertex i, so the two are taken to be in the
            ' same order.
            Dim f_Values(mesh.m_V.Count - 1) As Double
            ' f_Max starts at 0, so if every deviation is zero, every grip except the +0.0001 one
            ' sits at 0.
            Dim f_Max As Double

            For i As Integer = 0 To mesh.m_V.Count - 1
                f_Values(i) = Math.Abs(construct.VertexServer(i).W)
                f_Max = Math.Max(f_Max, f_Values(i))
            Next

            Dim gradient As New PointConstruct.RhLib.GUI.OnColorGradient
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(0.0, 100, 255, 0))
            ' This grip and the next one 0.0001 above it make a sharp step from dark green to
            ' orange; with f_Max = 10 and threshold 0.2, grips fall at 0, 2, 2.0001, 6 and 10.
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip((m_Threshold * f_Max), 50, 128, 0))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip((m_Threshold * f_Max) + 0.0001, 255, 190, 0))
            ' Midway between the threshold and the maximum, for example (2 + 10) / 2 = 6.
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(0.5 * (m_Threshold * f_Max + f_Max), 255, 50, 0))
            gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(f_Max, 220, 0, 35))

            gradient.PopulateColorArray(mesh.m_C, f_Values)
        End Sub
#End Region

    End Class
End Namespace
