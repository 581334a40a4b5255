' Colors a mesh like a relief map: each vertex's z height is placed on a gradient built around a
' water level. Sea shades lie below the water level, and beach, field, forest, rock and snow
' shades lie above it. The sea band is scaled to the depth of the bounding box below the water,
' and the land band to its height above. PromptForSettings sets the water level and a shading
' toggle. Paint_Mesh builds the colours and then calls ShadeMesh if shading is on. Render adds box
' corners around the face server's mesh to the base drawing.
Imports PointConstruct.Components
Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Components.Delaunay.Painters
    ''' <summary>
    ''' Simulates standard terrain Layers
    ''' </summary>
    Public Class TerrainPainter
        Inherits AbstractDelaunayPainter

#Region " Members "

        ''' <summary>
        ''' Water level as a world z value; sea and land bands are measured from here.
        ''' </summary>
        Protected m_WaterLevel As Double = 0.0
        ''' <summary>
        ''' When True, Paint_Mesh calls ShadeMesh after the colours are set.
        ''' </summary>
        Protected m_Shade As Boolean = True

#End Region

#Region " Constants "

        ''' <summary>
        ''' Each terrain colour is an opaque RGB value, built anew on each read.
        ''' </summary>
        Protected ReadOnly Property DeepSea() As System.Drawing.Color
            Get
                Return Color.FromArgb(20, 20, 120)
            End Get
        End Property

        Protected ReadOnly Property RegularSea() As Color
            Get
                Return Color.FromArgb(30, 90, 200)
            End Get
        End Property

        Protected ReadOnly Property ShallowSea() As Color
            Get
                Return Color.FromArgb(60, 220, 255)
            End Get
        End Property

        Protected ReadOnly Property Beach() As Color
            Get
                Return Color.FromArgb(200, 255, 0)
            End Get
        End Property

        Protected ReadOnly Property Fields() As Color
            Get
                Return Color.FromArgb(125, 230, 40)
            End Get
        End Property

        Protected ReadOnly Property Forest() As Color
            Get
                Return Color.FromArgb(20, 150, 10)
            End Get
        End Property

        Protected ReadOnly Property MossyRocks() As Color
            Get
                Return Color.FromArgb(100, 170, 120)
            End Get
        End Property

        Protected ReadOnly Property BareRocks() As Color
            Get
                Return Color.FromArgb(70, 70, 100)
            End Get
        End Property

        Protected ReadOnly Property SnowyRocks() As Color
            Get
                Return Color.FromArgb(190, 190, 200)
            End Get
        End Property

        Protected ReadOnly Property Snow() As Color
            Get
                Return Color.FromArgb(250, 250, 250)
            End Get
        End Property

#End Region

#Region " Properties "

        ''' <summary>
        ''' Loops until the user types a number, picks a point, presses Enter or cancels; toggling
        ''' the Shade option loops again.
        ''' </summary>
        Public Overrides Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean
            ' Get Rhino getter
            Dim gp As New MRhinoGetPoint

            ' Set the point parameters
            gp.AcceptNothing(True)
            ' A typed number sets the water level directly instead of a picked point.
            gp.AcceptNumber(True)
            gp.SetDefaultNumber(m_WaterLevel)
            gp.SetCommandPrompt("Terrain shader water level")

            While True
                ' Options are cleared and re-added on each pass so the toggle shows the current
                ' m_Shade value.
                gp.ClearCommandOptions()
                gp.AddCommandOptionToggle(New MRhinoCommandOptionName("Shade"), New MRhinoCommandOptionValue("No"), New MRhinoCommandOptionValue("Yes"), m_Shade)

                Dim res As IRhinoGet.result = gp.GetPoint()

                Select Case res
                    Case IRhinoGet.result.number
                        m_WaterLevel = gp.Number()
                        Return True
                    Case IRhinoGet.result.point
                        ' Only the height of the picked point is used as the water level.
                        m_WaterLevel = gp.Point().z
                        Return True
                    Case IRhinoGet.result.option
                        Select Case gp.Option().m_english_option_name
                            Case "Shade"
                                ' Flips the setting and falls through to another GetPoint round.
                                m_Shade = Not m_Shade
                        End Select
                    Case IRhinoGet.result.nothing
                        ' Enter keeps the current water level and still counts as success.
                        Return True
                    Case Else
                        ' Cancelling returns False, but any Shade toggle made earlier in the loop
                        ' stays changed.
                        Return False
                End Select
            End While
        End Function

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Simulate standard terrain layers"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Terrain"
            End Get
        End Property

#End Region

#Region " Methods "

        Protected Overrides Sub Paint_Mesh(ByVal construct As FaceServer, ByVal mesh As RMA.OpenNURBS.OnMesh)
            IPainter.Util.CreateFalseColorArray(mesh)

            Dim bbox As OnBoundingBox = mesh.BoundingBox
            Dim gradient As New PointConstruct.RhLib.GUI.OnColorGradient

            Dim unterwasser As Double
            Dim ueberwasser As Double
            ' Depth of the lowest point below water and height of the highest point above it;
            ' either can be negative when the whole mesh lies on one side of the water.
            unterwasser = m_WaterLevel - bbox.m_min.z
            ueberwasser = bbox.m_max.z - m_WaterLevel


            ' Sea grips are added only when part of the box reaches the water level. With z from
            ' -10 to 30 and water level 0, sea grips fall at -10, -5 and -1, and land grips at 0,
            ' 3, 9, 12, 18, 24, 27 and 29.4.
            If bbox.m_min.z <= m_WaterLevel Then
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel - (1.0 * unterwasser), DeepSea))
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel - (0.5 * unterwasser), RegularSea))
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel - (0.1 * unterwasser), ShallowSea))
            End If
            If bbox.m_max.z >= m_WaterLevel Then
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel - (0.0 * unterwasser), Beach))
                ' This grip and the next keep the field colour flat from 10 to 30 percent of the
                ' height above water.
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel + (0.1 * ueberwasser), Fields))
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel + (0.3 * ueberwasser), Fields))
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel + (0.4 * ueberwasser), Forest))
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel + (0.6 * ueberwasser), MossyRocks))
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel + (0.8 * ueberwasser), BareRocks))
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel + (0.9 * ueberwasser), SnowyRocks))
                gradient.Add(New PointConstruct.RhLib.GUI.OnColorGradientGrip(m_WaterLevel + (0.98 * ueberwasser), Snow))
            End If

            For i As Integer = 0 To mesh.VertexCount - 1
                ' Colour is chosen by vertex height alone, one colour per vertex in index order.
                mesh.m_C.Append(gradient.SolveColor(mesh.m_V(i).z))
            Next

            ' Shading runs after the colour array is filled.
            If m_Shade = True Then ShadeMesh(mesh)
        End Sub


        Public Overrides Sub Render(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes, ByVal construct As IPointConstructAlgorithm)
            MyBase.Render(dp, att, construct)

            ' Implicit conversion; a construct that is not a FaceServer throws here.
            Dim nconstruct As FaceServer = construct
            ' Corners are drawn from the bounding box of the face server's mesh.
            ConstructPainterUtil.RenderBoxCorners(dp, New OnBox(nconstruct.MeshManifestation.BoundingBox()))
        End Sub


#End Region

    End Class
End Namespace
