' Base for painters that colour the leaves of a QuadTree or OcTree. Paint runs a fixed sequence of
' hooks: Initialize, then PreProcess on every leaf, then FinalizePreProcess, then PostProcess on
' the same leaves. This lets a subclass gather a range in the first pass and assign colours in the
' second. Render draws the construct's mesh with wires and marks its box corners.
Imports System.Runtime.CompilerServices
Imports PointConstruct.Components.BinaryTree
Imports PointConstruct.RhLib.Collections
Imports RMA.Rhino

Namespace Components.BinaryTree.Painters

    Public MustInherit Class AbstractBinaryTreePainter : Implements IConstructPainter

        Public MustOverride ReadOnly Property Description() As String Implements INamed.Description

        Public MustOverride ReadOnly Property Name() As String Implements INamed.Name


        ''' <summary>
        ''' The leaf list is composed once and reused for both passes, so both passes see the same
        ''' branches. For a construct that is neither a QuadTree nor an OcTree, only Initialize
        ''' runs.
        ''' </summary>
        Public Sub Paint(ByVal construct As IPointConstructAlgorithm, Optional ByVal goo As Object = Nothing) Implements IConstructPainter.Paint
            Me.Initialize(construct)

            If TypeOf construct Is QuadTree Then
                Dim quadTreeTarget As QuadTree = CType(construct, QuadTree)

                Dim leaves As SmartArray(Of QuadTreeBranch) = quadTreeTarget.Root.ComposeLeafList()

                For Each branch As QuadTreeBranch In leaves
                    Me.PreProcess(branch)
                Next

                Me.FinalizePreProcess()

                For Each branch As QuadTreeBranch In leaves
                    Me.PostProcess(branch)
                Next
            ElseIf TypeOf construct Is OcTree Then
                Dim ocTreeTarget As OcTree = CType(construct, OcTree)

                Dim leaves As SmartArray(Of OcTreeBranch) = ocTreeTarget.Root.ComposeLeafList()

                For Each branch As OcTreeBranch In leaves
                    Me.PreProcess(branch)
                Next

                Me.FinalizePreProcess()

                For Each branch As OcTreeBranch In leaves
                    Me.PostProcess(branch)
                Next
            End If

        End Sub

        Protected Overridable Sub Initialize(ByVal construct As IPointConstructAlgorithm)

        End Sub

        Protected Overridable Sub PreProcess(ByVal Branch As IRecursiveElement)

        End Sub

        Protected Overridable Sub FinalizePreProcess()

        End Sub

        Protected MustOverride Sub PostProcess(ByVal Branch As IRecursiveElement)


        ''' <summary>
        ''' The default asks for nothing and returns True; painters that have options override it.
        ''' </summary>
        Public Overridable Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean Implements IConstructPainter.PromptForSettings
            Return True
        End Function


        ''' <summary>
        ''' Draws only when the construct has a mesh. Wires are one pixel wide with colour 0, except
        ''' for a QuadTree, where the thickness is 0. The corners of the mesh's bounding box are
        ''' then drawn.
        ''' </summary>
        Public Overridable Sub Render(ByVal dp As MRhinoDisplayPipeline, ByVal att As MDisplayPipelineAttributes, ByVal construct As IPointConstructAlgorithm) Implements IConstructPainter.Render
            If Not construct.MeshManifestation Is Nothing Then
                ConstructPainterUtil.SetupFalseColorMeshPipelineAttributes(att)
                ConstructPainterUtil.SetupMeshEdgePipelineAttributes(att)

                att.m_bShowMeshWires = True
                att.m_nMeshWireThickness = 1

                If TypeOf construct Is QuadTree Then
                    att.m_nMeshWireThickness = 0
                End If

                att.m_MeshWireColor = 0
                dp.DrawObject(construct.MeshManifestationObject)

                ConstructPainterUtil.RenderBoxCorners(dp, New OnBox(construct.MeshManifestation.BoundingBox))

            End If
        End Sub

    End Class


End Namespace
