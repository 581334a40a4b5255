' An octree node whose region is an axis-aligned OnBox. Subdividing splits the box at its center
' into eight octants, builds a child for each, and keeps only the children that received points
' from the parent's index list. The child constructor takes its box from the parent's GetSubOcBox
' and then inherits the parent's index list, and Internal_Subdivide reads that list's count right
' afterwards. GetOcBoxCorner supplies the points that GetBRepForm and GetMeshForm turn into Rhino
' geometry. Size, CompareTo and the nested options all work in volume units.
Imports RMA.Rhino
Imports RMA.OpenNURBS
Imports PointConstruct.Components.BinaryTree

Namespace Components.BinaryTree



    Public Class OcTreeBranch : Inherits BinaryTreeBranch(Of OcTreeBranch)

#Region "BOX"
        ''' <summary>
        ''' Region of this node. ContainsPoint, the corner and sub-box getters and Size all read it,
        ''' and a child's box is always one octant of its parent's box.
        ''' </summary>
        Protected m_Box As OnBox

        ''' <summary>
        ''' Each octant shares its value with the outer box corner it touches. Values 1 to 4 are the
        ''' lower-z half and 5 to 8 the upper-z half, each half going +x+y, -x+y, -x-y, +x-y.
        ''' FullBox (0) means the whole box in GetSubOcBox and its center in GetOcBoxCorner.
        ''' </summary>
        Public Enum OcBoxCorner
            FullBox = 0
            OctantA = 1
            Corner_MaxMaxMin = 1
            OctantB = 2
            Corner_MinMaxMin = 2
            OctantC = 3
            Corner_MinMinMin = 3
            OctantD = 4
            Corner_MaxMinMin = 4
            OctantE = 5
            Corner_MaxMaxMax = 5
            OctantF = 6
            Corner_MinMaxMax = 6
            OctantG = 7
            Corner_MinMinMax = 7
            OctantH = 8
            Corner_MaxMinMax = 8
        End Enum

        Public Property Box() As OnBox
            Set(ByVal value As OnBox)
                m_Box = value
            End Set
            Get
                Return m_Box
            End Get
        End Property

        Public Overrides ReadOnly Property Center() As On3dPoint
            Get
                Return m_Box.Center
            End Get
        End Property

        Public Sub New(ByVal vServer As VertexServer)
            MyBase.New(vServer)

            m_Box = New OnBox()
        End Sub
        ''' <summary>
        ''' The box is assigned from the parent before the index list is inherited, so the child has
        ''' both its bounds and its points when the constructor returns; Internal_Subdivide checks
        ''' the point count at once.
        ''' </summary>
        Public Sub New(ByVal iParent As OcTreeBranch, ByVal iSection As OcBoxCorner)
            MyBase.New(iParent)

            m_Box = New OnBox()

            Me.Box() = iParent.GetSubOcBox(iSection)

            ' ok, wir brauchen einen index server, welcher alle punkte aus dem parent haben will die irgendwie
            ' im Spaztiotemporalen index ... meinen rechteck!

            ' und wir wollen ihn jetzt gleich bekommen :)
            Me.InheritIndexListFromParent()
        End Sub


        ''' <summary>
        ''' Half-open test, with min bounds inclusive and max bounds exclusive. A point on a face
        ''' shared by two sibling octants belongs only to the octant whose minimum lies on that
        ''' face: with a 0..10 box split at 5, x = 5 falls in the upper-x octant. A point on the
        ''' box's own max face is outside.
        ''' </summary>
        Public Overrides Function ContainsPoint(ByVal iPt As IOn3dPoint) As Boolean
            If iPt.x >= Me.m_Box.m_min.x _
                    AndAlso iPt.x < Me.m_Box.m_max.x _
                    AndAlso iPt.y >= Me.m_Box.m_min.y _
                    AndAlso iPt.y < Me.m_Box.m_max.y _
                    AndAlso iPt.z >= Me.m_Box.m_min.z _
                    AndAlso iPt.z < Me.m_Box.m_max.z Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Turns the box into a cube whose edge is the largest coordinate of its diagonal, so a 4
        ''' by 2 by 1 box becomes 4 by 4 by 4 and every octant split from it is also a cube.
        ''' </summary>
        Public Overrides Sub NormalizeBranch()
            Dim x As Double = Me.m_Box.Diagonal.MaximumCoordinate()

            Me.m_Box.Width = x
            Me.m_Box.Depth = x
            Me.m_Box.Height = x
        End Sub

#End Region

#Region "Rhino Related OnSubOcBox PRoperty"

        ''' <summary>
        ''' Returns a new box for one eighth of this box; on each axis the span runs from a bound to
        ''' the center or from the center to a bound. For 0..10 on every axis, OctantA is x 5..10, y
        ''' 5..10, z 0..5. FullBox returns a copy, and a null box or a value outside the enum gives
        ''' Nothing.
        ''' </summary>
        Public Overridable Function GetSubOcBox(ByVal corner As OcTreeBranch.OcBoxCorner) As OnBox

            If Me.m_Box Is Nothing Then
                Return Nothing
            End If


            Select Case corner
                Case OcBoxCorner.FullBox
                    Return New OnBox(Me.m_Box)
                Case OcBoxCorner.OctantA
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.Center.y, Me.m_Box.m_min.z)), _
                            (New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.m_max.y, Me.m_Box.Center.z)))
                Case OcBoxCorner.OctantB
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.Center.y, Me.m_Box.m_min.z)), _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.m_max.y, Me.m_Box.Center.z)))
                Case OcBoxCorner.OctantC
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.m_min.y, Me.m_Box.m_min.z)), _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.Center.y, Me.m_Box.Center.z)))
                Case OcBoxCorner.OctantD
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.m_min.y, Me.m_Box.m_min.z)), _
                            (New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.Center.y, Me.m_Box.Center.z)))
                Case OcBoxCorner.OctantE
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.Center.y, Me.m_Box.Center.z)), _
                            (New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.m_max.y, Me.m_Box.m_max.z)))
                Case OcBoxCorner.OctantF
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.Center.y, Me.m_Box.Center.z)), _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.m_max.y, Me.m_Box.m_max.z)))
                Case OcBoxCorner.OctantG
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.m_min.y, Me.m_Box.Center.z)), _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.Center.y, Me.m_Box.m_max.z)))
                Case OcBoxCorner.OctantH
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.m_min.y, Me.m_Box.Center.z)), _
                            (New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.Center.y, Me.m_Box.m_max.z)))
                Case Else
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' Returns the outer corner touched by the given octant (the Corner_ alias of the same
        ''' value), so OctantA gives (max.x, max.y, min.z). FullBox gives the center instead.
        ''' </summary>
        Public Overridable Function GetOcBoxCorner(ByVal Corner As OcTreeBranch.OcBoxCorner) As On3dPoint

            If Me.m_Box Is Nothing Then
                Return Nothing
            End If


            Select Case Corner
                Case OcBoxCorner.FullBox
                    Return New On3dPoint(Me.m_Box.Center)

                Case OcBoxCorner.OctantA
                    Return New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.m_max.y, Me.m_Box.m_min.z)
                Case OcBoxCorner.OctantB
                    Return New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.m_max.y, Me.m_Box.m_min.z)
                Case OcBoxCorner.OctantC
                    Return New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.m_min.y, Me.m_Box.m_min.z)
                Case OcBoxCorner.OctantD
                    Return New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.m_min.y, Me.m_Box.m_min.z)
                Case OcBoxCorner.OctantE
                    Return New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.m_max.y, Me.m_Box.m_max.z)
                Case OcBoxCorner.OctantF
                    Return New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.m_max.y, Me.m_Box.m_max.z)
                Case OcBoxCorner.OctantG
                    Return New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.m_min.y, Me.m_Box.m_max.z)
                Case OcBoxCorner.OctantH
                    Return New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.m_min.y, Me.m_Box.m_max.z)

                Case Else
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' Corners go in as the bottom face counterclockwise seen from +z (C, D, A, B), then the
        ''' top face in the same order (G, H, E, F), which is the order ON_BrepBox takes for its
        ''' eight points.
        ''' </summary>
        Public Overrides Function GetBRepForm() As OnBrep
            Dim cornerPts(7) As On3dPoint

            cornerPts(0) = GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantC)
            cornerPts(1) = GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantD)
            cornerPts(2) = GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantA)
            cornerPts(3) = GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantB)
            cornerPts(4) = GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantG)
            cornerPts(5) = GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantH)
            cornerPts(6) = GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantE)
            cornerPts(7) = GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantF)

            Return OnUtil.ON_BrepBox(cornerPts)
        End Function

        Public Overrides Function GetMeshForm() As OnMesh
            ' Six quad faces over eight vertices, with vertex normals and without texture
            ' coordinates. Vertex index k holds the corner whose enum value is k + 1.
            Dim returnMesh As New OnMesh(6, 8, True, False)

            'colour
            returnMesh.m_C = New ArrayOnColor(8)
            ' One colour per vertex, each set to the branch's Colour, so the box shows in the
            ' single colour a painter assigned.
            For i As Integer = 1 To 8
                returnMesh.m_C.Append(Me.Colour)
            Next

            returnMesh.SetVertex(0, Me.GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantA))
            returnMesh.SetVertex(1, Me.GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantB))
            returnMesh.SetVertex(2, Me.GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantC))
            returnMesh.SetVertex(3, Me.GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantD))
            returnMesh.SetVertex(4, Me.GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantE))
            returnMesh.SetVertex(5, Me.GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantF))
            returnMesh.SetVertex(6, Me.GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantG))
            returnMesh.SetVertex(7, Me.GetOcBoxCorner(OcTreeBranch.OcBoxCorner.OctantH))

            ' Each quad lists its corners counterclockwise as seen from outside, so the computed
            ' normals point outward. Face 0 is the min-z face (A, D, C, B), face 1 the max-z face,
            ' and faces 2 to 5 the max-x, max-y, min-x and min-y sides.
            returnMesh.SetQuad(0, 0, 3, 2, 1)
            returnMesh.SetQuad(1, 4, 5, 6, 7)
            returnMesh.SetQuad(2, 0, 4, 7, 3)
            returnMesh.SetQuad(3, 1, 5, 4, 0)
            returnMesh.SetQuad(4, 2, 6, 5, 1)
            returnMesh.SetQuad(5, 3, 7, 6, 2)

            returnMesh.ComputeFaceNormals()
            returnMesh.ComputeVertexNormals()
            Return returnMesh
        End Function

#End Region


#Region "IRecursiveElement"

        ''' <summary>
        ''' Size is the box volume, so the subdivision limits and CompareTo use cubic units; a 2 by
        ''' 2 by 2 box gives 8.
        ''' </summary>
        Public Overrides ReadOnly Property Size() As Double
            Get
                Return Me.m_Box.Volume
            End Get
        End Property

        Public Overridable ReadOnly Property Volume() As Double
            Get
                Return Me.Size
            End Get
        End Property

        ''' <summary>
        ''' Eight matches the number of octants Internal_Subdivide can create.
        ''' </summary>
        Public Overrides ReadOnly Property MaxOccupancy() As Integer
            Get
                Return 8
            End Get
        End Property

        Protected Overrides ReadOnly Property NonGenericInstance() As OcTreeBranch
            Get
                Return Me
            End Get
        End Property

#End Region

#Region "IComparable"

        ''' <summary>
        ''' Orders branches by volume, smaller first. An argument that is not an OcTreeBranch makes
        ''' CType throw.
        ''' </summary>
        Public Overrides Function CompareTo(ByVal obj As Object) As Integer
            Dim other As OcTreeBranch = CType(obj, OcTreeBranch)

            Return Me.Volume.CompareTo(other.Volume)
        End Function

#End Region

#Region "OcTreeBranch"

        ''' <summary>
        ''' Builds a child for each octant A to H in enum order and adds only those whose inherited
        ''' index list is non-empty. Empty space therefore gets no node, and a branch may end with
        ''' fewer than eight children. Returns True if at least one child was added and False if
        ''' every octant was empty.
        ''' </summary>
        Protected Overrides Function Internal_Subdivide() As Boolean
            Dim b As Boolean = False

            Dim branch As OcTreeBranch

            For i As OcTreeBranch.OcBoxCorner = OcTreeBranch.OcBoxCorner.OctantA To OcTreeBranch.OcBoxCorner.OctantH
                branch = New OcTreeBranch(Me, i)
                If branch.IndexServer.Count > 0 Then
                    MyBase.Add(branch)

                    b = True ' subdivide did something
                End If
            Next

            Return b
        End Function

#End Region

#Region "nested classes"

        Public Class OcTreeSubdivisionOptions : Inherits BinaryTreeBranch(Of OcTreeBranch).BinaryTreeSubdivisionOptions

            Public Sub New()
                MyBase.New(IRecursiveElement.SubDEvent.SampleCount, 10, 100, False, False)
            End Sub

            ''' <summary>
            ''' Cube of the document's absolute tolerance, matching Size in volume units; a
            ''' tolerance of 0.01 gives 0.000001.
            ''' </summary>
            Public Overrides ReadOnly Property MinimumAllowedSize() As Double
                Get
                    Return System.Math.Pow(RhUtil.RhinoApp.ActiveDoc.AbsoluteTolerance, 3.0)
                End Get
            End Property

        End Class

#End Region

    End Class


End Namespace
