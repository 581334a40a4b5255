' Base for painters that show a mesh with a generated bitmap texture instead of vertex colours.
' Subclasses draw the image in DrawTextureImage. Paint_Mesh saves that image as Name plus ".bmp"
' in the folder of the calling assembly, wraps it in a decal texture and builds a display material
' for both faces. Render draws the face server's mesh with that material, or plain shaded before
' Paint_Mesh has run. m_Resolution, set by PromptForSettings, is the image size that subclasses
' use.
Imports RMA.OpenNURBS
Imports PointConstruct.Components
Imports RMA.Rhino
Imports System.Reflection
Imports System.IO

Namespace Components.Delaunay.Painters
    ''' <summary>
    ''' Baseclass for paint methods using a texture
    ''' </summary>
    Public MustInherit Class TexturePainter
        Inherits AbstractDelaunayPainter

        ''' <summary>
        ''' Side length of the square texture in pixels; the prompt keeps it between 50 and 1000.
        ''' </summary>
        Protected m_Resolution As Integer = 500
        ''' <summary>
        ''' Nothing until Paint_Mesh has run; Render checks it to choose how to draw.
        ''' </summary>
        Protected m_Material As RMA.Rhino.MDisplayPipelineMaterial

        Public MustOverride Overrides ReadOnly Property Description() As String
        Public MustOverride Overrides ReadOnly Property Name() As String

        Public Overridable ReadOnly Property TexturePath() As String
            Get
                ' Only the folder of the assembly location is kept, and the texture file goes
                ' there.
                Dim texPath As String = System.Reflection.Assembly.GetCallingAssembly.Location
                texPath = Path.GetDirectoryName(texPath)
                texPath &= "\" & Name & ".bmp"

                ' Collapses a doubled separator, for example when the folder already ends in a
                ' backslash.
                texPath = texPath.Replace("\\", "\")

                Return texPath
            End Get
        End Property

        Protected Overridable Function GenerateTexture() As RMA.OpenNURBS.IOnTexture
            Dim bmp As System.Drawing.Bitmap = DrawTextureImage()

            ' The file is overwritten on each paint. The bitmap can be disposed once saved,
            ' because the texture refers to it only by path.
            bmp.Save(TexturePath)
            bmp.Dispose()
            Dim texture As New OnTexture
            texture.m_filename = TexturePath
            texture.m_mode = IOnTexture.MODE.decal_texture
            texture.m_type = IOnTexture.TYPE.bitmap_texture
            Return texture
        End Function

        Protected MustOverride Function DrawTextureImage() As System.Drawing.Bitmap

        Protected Overrides Sub Paint_Mesh(ByVal construct As FaceServer, ByVal mesh As RMA.OpenNURBS.OnMesh)
            Dim att As New MDisplayAttributeMaterial
            ' The same attribute object serves for both the front and the back material.
            att.AddTexture(GenerateTexture)
            m_Material = New MDisplayPipelineMaterial(att, att)
            ' Both faces are marked custom and the back material is enabled, so the texture shows
            ' on either side of the mesh.
            m_Material.m_bBackIsCustom = True
            m_Material.m_bFrontIsCustom = True
            m_Material.m_bUseBackMaterial = True
        End Sub

        Public Overrides Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean
            Dim pResolution As New MRhinoGetInteger
            pResolution.SetCommandPrompt(Name & " texture resolution")
            ' The entered value must lie between 50 and 1000; on cancel m_Resolution is unchanged
            ' and False is returned.
            pResolution.SetLowerLimit(50.0)
            pResolution.SetUpperLimit(1000.0)
            pResolution.SetDefaultInteger(m_Resolution)
            Dim nResolution As IRhinoGet.result = pResolution.GetInteger()
            If (nResolution = IRhinoGet.result.number) Then
                m_Resolution = pResolution.Number()
                Return True
            End If
            Return False
        End Function

        Public Overrides Sub Render(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes, ByVal construct As IPointConstructAlgorithm)
            Dim nconstruct As FaceServer = construct
            Dim mesh As OnMesh = nconstruct.MeshManifestation

            If mesh Is Nothing Then Return
            ' Before the first paint there is no material, so the mesh is drawn plainly shaded.
            If m_Material Is Nothing Then
                dp.DrawShadedMesh(mesh)
                Return
            End If

            ' These attributes are changed so that shading uses the object material, which lets
            ' m_Material show.
            att.m_bUseObjectMaterial = True
            att.m_bShadeSurface = True
            ConstructPainterUtil.SetupMeshEdgePipelineAttributes(att)

            dp.DrawShadedMesh(mesh, m_Material)
        End Sub

    End Class
End Namespace
