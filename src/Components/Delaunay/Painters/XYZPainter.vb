' Colours each mesh vertex by where its X, Y and Z fall within the mesh's bounding box, mapping
' them to red, green and blue, and marks the box corners when rendering.
Namespace Components.Delaunay.Painters
Public Class XYZPainter
    Inherits AbstractDelaunayPainter

    Protected Overrides Sub Paint_Mesh(ByVal construct As FaceServer, ByVal mesh As RMA.OpenNURBS.OnMesh)
        IPainter.Util.CreateFalseColorArray(mesh)
        ' Painting happens before unused vertices are culled, so this box spans every server
        ' vertex.
        Dim box = mesh.BoundingBox()
        For i As Integer = 0 To mesh.m_V.Count() - 1
            Dim x As Double = mesh.m_V(i).x
            Dim y As Double = mesh.m_V(i).y
            Dim z As Double = mesh.m_V(i).z

            ' Each coordinate becomes its fraction of the mesh bounding box. With x from 0 to 10,
            ' x = 2.5 gives red 0.25. A flat axis gives 0.
            Dim r = IPainter.Util.Fraction(x, box.m_min.x, box.m_max.x)
            Dim g = IPainter.Util.Fraction(y, box.m_min.y, box.m_max.y)
            Dim b = IPainter.Util.Fraction(z, box.m_min.z, box.m_max.z)

            Dim xColor As New RMA.OpenNURBS.OnColor()
            xColor.SetFractionalRGB(r, g, b)
            ' One colour is appended per vertex, in vertex order.
            mesh.m_C.Append(xColor)
        Next
    End Sub

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Maps XYZ coordinates to RGB space"
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "XYZ"
        End Get
    End Property

    Public Overrides Sub Render(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes, ByVal construct As IPointConstructAlgorithm)
        MyBase.Render(dp, att, construct)
        Dim server = CType(construct, FaceServer)
        ' The corners of the mesh's bounding box are drawn over the false-colour mesh.
        ConstructPainterUtil.RenderBoxCorners(dp, New OnBox(server.MeshManifestation.BoundingBox()))
    End Sub
End Class
End Namespace
