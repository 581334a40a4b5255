' Colors each vertex by its place in the vertex server's UVW cloud. The cloud's normalized x, y
' and z become the red, green and blue channels. One colour is appended per cloud point, so
' colours line up with mesh vertices only when the cloud holds one point per vertex in the same
' order.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports RMA.OpenNURBS
Imports PointConstruct.Components
Imports RMA.Rhino

Namespace Components.Delaunay.Painters
    Public Class UVWPainter
        Inherits AbstractDelaunayPainter

#Region " Properties "

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Maps UVW coordinates to RGB space"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "UVW"
            End Get
        End Property

#End Region

#Region " Methods "


        Protected Overrides Sub Paint_Mesh(ByVal construct As FaceServer, ByVal mesh As RMA.OpenNURBS.OnMesh)
            IPainter.Util.CreateFalseColorArray(mesh)

            Dim bbox As RMA.OpenNURBS.OnBoundingBox
            Dim u, v, w As Double
            Dim cloud As RMA.OpenNURBS.On3dPointArray = construct.VertexServer.UVWCloud
            ' The box is taken from the UVW cloud, not from the mesh.
            bbox = cloud.BoundingBox()

            For i As Integer = 0 To cloud.Count() - 1
                Dim x As Double = cloud(i).x
                Dim y As Double = cloud(i).y
                Dim z As Double = cloud(i).z

                ' Each axis is scaled to 0..1 across the cloud's extent; for example, x = 15 in a
                ' box from 10 to 30 gives u = 0.25. A flat axis gives 0.
                u = IPainter.Util.Fraction(x, bbox.m_min.x, bbox.m_max.x)
                v = IPainter.Util.Fraction(y, bbox.m_min.y, bbox.m_max.y)
                w = IPainter.Util.Fraction(z, bbox.m_min.z, bbox.m_max.z)

                Dim col As New RMA.OpenNURBS.OnColor
                ' For example, a point at the cloud's minimum corner comes out black and one at
                ' its maximum corner white.
                col.SetFractionalRGB(u, v, w)

                mesh.m_C.Append(col)
            Next
        End Sub
#End Region

    End Class
End Namespace
