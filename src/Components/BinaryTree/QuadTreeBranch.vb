' A quadtree node whose region is an OnBox used as a rectangle in x and y. Subdividing splits it
' at its center into four quadrants, each keeping the parent's full z extent, and keeps only the
' children that got points from the parent's index list. The child constructor takes its box from
' GetSubQuadBox and then inherits the parent's index list, which Internal_Subdivide checks right
' afterwards. GetQuadBoxCorner feeds the Brep, mesh and polyline forms. Size, CompareTo and the
' nested options work in area units.
Imports RMA.Rhino
Imports RMA.OpenNURBS
Imports PointConstruct.Components.BinaryTree

Namespace Components.BinaryTree



    Public Class QuadTreeBranch : Inherits BinaryTreeBranch(Of QuadTreeBranch)

#Region "BOX"
        Protected m_Box As OnBox

        ''' <summary>
        ''' Each quadrant shares its value with the corner it touches, going +x+y, -x+y, -x-y, +x-y
        ''' counterclockwise as seen from +z. FullBox (0) means the whole box or its center.
        ''' </summary>
        Public Enum QuadBoxCorner
            FullBox = 0
            QuadrantA = 1
            Corner_MaxMax = 1
            QuadrantB = 2
            Corner_MinMax = 2
            QuadrantC = 3
            Corner_MinMin = 3
            QuadrantD = 4
            Corner_MaxMin = 4
        End Enum

        Public Enum QuadBoxEdge
            MinX = 1
            MaxX = 2
            MinY = 3
            MaxY = 4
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
        ''' The box is assigned before the index list is inherited, so the child has its bounds and
        ''' its points when the constructor returns; Internal_Subdivide reads the count immediately.
        ''' </summary>
        Public Sub New(ByVal iParent As QuadTreeBranch, ByVal iSection As QuadBoxCorner)
            MyBase.New(iParent)

            m_Box = New OnBox()

            Me.Box() = iParent.GetSubQuadBox(iSection)

            ' ok, wir brauchen einen index server, welcher alle punkte aus dem parent haben will die irgendwie
            ' im Spaztiotemporalen index ... meinen rechteck!

            ' und wir wollen ihn jetzt gleich bekommen :)
            Me.InheritIndexListFromParent()
        End Sub

        ''' <summary>
        ''' Half-open in x and y and ignoring z. A point on the line shared by two quadrants belongs
        ''' only to the quadrant whose minimum lies on it: with a split at 5, x = 5 goes to the
        ''' upper-x quadrant.
        ''' </summary>
        Public Overrides Function ContainsPoint(ByVal iPt As IOn3dPoint) As Boolean
            If iPt.x >= Me.m_Box.m_min.x _
                    AndAlso iPt.x < Me.m_Box.m_max.x _
                    AndAlso iPt.y >= Me.m_Box.m_min.y _
                    AndAlso iPt.y < Me.m_Box.m_max.y Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Makes the footprint a square whose edge is the largest diagonal coordinate, and flattens
        ''' the box to z = 0 with zero height; a 4 by 2 by 1 box becomes 4 by 4 by 0. If the z
        ''' extent is the largest, it sets the edge.
        ''' </summary>
        Public Overrides Sub NormalizeBranch()
            Dim x As Double = Me.m_Box.Diagonal.MaximumCoordinate()

            Me.m_Box.Width = x
            Me.m_Box.Depth = x
            Me.m_Box.m_min.z = 0.0
            Me.m_Box.Height = 0.0
        End Sub

#End Region

#Region "Rhino Related OnSubQuadBox PRoperty"

        ''' <summary>
        ''' Returns a new quarter of the box, split at the center in x and y and keeping min.z to
        ''' max.z. For x and y from 0 to 10, QuadrantA is 5..10 by 5..10. FullBox returns a copy,
        ''' and a null box or an unknown value gives Nothing.
        ''' </summary>
        Public Overridable Function GetSubQuadBox(ByVal corner As QuadTreeBranch.QuadBoxCorner) As OnBox

            If Me.m_Box Is Nothing Then
                Return Nothing
            End If


            Select Case corner
                Case QuadBoxCorner.FullBox
                    Return New OnBox(Me.m_Box)
                Case QuadBoxCorner.QuadrantA
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.Center.y, Me.m_Box.m_min.z)), _
                            (New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.m_max.y, Me.m_Box.m_max.z)))
                Case QuadBoxCorner.QuadrantB
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.Center.y, Me.m_Box.m_min.z)), _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.m_max.y, Me.m_Box.m_max.z)))
                Case QuadBoxCorner.QuadrantC
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.m_min.y, Me.m_Box.m_min.z)), _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.Center.y, Me.m_Box.m_max.z)))
                Case QuadBoxCorner.QuadrantD
                    Return New OnBox( _
                            (New On3dPoint(Me.m_Box.Center.x, Me.m_Box.m_min.y, Me.m_Box.m_min.z)), _
                            (New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.Center.y, Me.m_Box.m_max.z)))
                Case Else
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' Corners lie at the box's center z, so for a box with height they sit on its mid plane
        ''' rather than on a face. FullBox gives the center.
        ''' </summary>
        Public Overridable Function GetQuadBoxCorner(ByVal Corner As QuadTreeBranch.QuadBoxCorner) As On3dPoint

            If Me.m_Box Is Nothing Then
                Return Nothing
            End If


            Select Case Corner
                Case QuadBoxCorner.FullBox
                    Return New On3dPoint(Me.m_Box.Center)

                Case QuadBoxCorner.QuadrantA
                    Return New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.m_max.y, Me.m_Box.Center.z)
                Case QuadBoxCorner.QuadrantB
                    Return New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.m_max.y, Me.m_Box.Center.z)
                Case QuadBoxCorner.QuadrantC
                    Return New On3dPoint(Me.m_Box.m_min.x, Me.m_Box.m_min.y, Me.m_Box.Center.z)
                Case QuadBoxCorner.QuadrantD
                    Return New On3dPoint(Me.m_Box.m_max.x, Me.m_Box.m_min.y, Me.m_Box.Center.z)

                Case Else
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' The four corners, in counterclockwise order, make one planar face.
        ''' </summary>
        Public Overrides Function GetBRepForm() As OnBrep
            Dim basePts(3) As On3dPoint

            basePts(0) = GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantA)
            basePts(1) = GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantB)
            basePts(2) = GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantC)
            basePts(3) = GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantD)

            Return RhUtil.RhinoCreate1FaceBrepFromPoints(basePts)
        End Function

        Public Overrides Function GetMeshForm() As OnMesh
            ' One quad over four vertices, each coloured with the branch's Colour. Quad 0, 1, 2, 3
            ' runs A, B, C, D counterclockwise as seen from +z.
            Dim returnMesh As New OnMesh(1, 4, True, False)

            'colour
            returnMesh.m_C = New ArrayOnColor(4)
            For i As Integer = 1 To 4
                returnMesh.m_C.Append(Me.Colour)
            Next

            returnMesh.SetVertex(0, Me.GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantA))
            returnMesh.SetVertex(1, Me.GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantB))
            returnMesh.SetVertex(2, Me.GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantC))
            returnMesh.SetVertex(3, Me.GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantD))

            returnMesh.SetQuad(0, 0, 1, 2, 3)

            Return returnMesh
        End Function

        ''' <summary>
        ''' Closed outline: A is appended again at the end, so the polyline has five points and four
        ''' segments. It is returned as a one-element curve array.
        ''' </summary>
        Public Overrides Function GetNurbForm() As OnCurve()
            Dim PlineForm As New OnPolyline

            PlineForm.Append(Me.GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantA))
            PlineForm.Append(Me.GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantB))
            PlineForm.Append(Me.GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantC))
            PlineForm.Append(Me.GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantD))
            PlineForm.Append(Me.GetQuadBoxCorner(QuadTreeBranch.QuadBoxCorner.QuadrantA))

            Dim RH_out(0) As OnCurve

            RH_out(0) = New OnPolylineCurve(PlineForm)

            GetNurbForm = RH_out
        End Function

#End Region

#Region "IRecursiveElement"

        ''' <summary>
        ''' OnBox.Area is the surface area of all six faces, which for a box of zero height is the
        ''' top plus the bottom. Halving it gives the footprint: a 4 by 4 box gives 32 and then 16.
        ''' </summary>
        Public Overrides ReadOnly Property Size() As Double
            Get
                Return 0.5 * Me.m_Box.Area
            End Get
        End Property

        Public Overridable ReadOnly Property Area() As Double
            Get
                Return Me.Size
            End Get
        End Property

        ''' <summary>
        ''' Perimeter of the footprint; a 4 by 2 box gives 12.
        ''' </summary>
        Public Overridable ReadOnly Property Circumference() As Double
            Get
                Return 2 * (Me.Box.Width + Me.Box.Depth)
            End Get
        End Property

        ''' <summary>
        ''' Four matches the number of quadrants Internal_Subdivide can create.
        ''' </summary>
        Public Overrides ReadOnly Property MaxOccupancy() As Integer
            Get
                Return 4
            End Get
        End Property

        Protected Overrides ReadOnly Property NonGenericInstance() As QuadTreeBranch
            Get
                Return Me
            End Get
        End Property

#End Region

#Region "IComparable"

        ''' <summary>
        ''' Orders branches by Area, smaller first. An argument that is not a QuadTreeBranch makes
        ''' CType throw.
        ''' </summary>
        Public Overrides Function CompareTo(ByVal obj As Object) As Integer
            Dim other As QuadTreeBranch = CType(obj, QuadTreeBranch)

            Return Me.Area.CompareTo(other.Area)
        End Function

#End Region

#Region "QuadTreeBranch"

        ''' <summary>
        ''' Creates quadrants A to D in enum order and keeps only those that have points, so a
        ''' branch can end with fewer than four children. Returns True if any child was kept.
        ''' </summary>
        Protected Overrides Function Internal_Subdivide() As Boolean
            Dim b As Boolean = False

            Dim branch As QuadTreeBranch

            For i As QuadTreeBranch.QuadBoxCorner = QuadTreeBranch.QuadBoxCorner.QuadrantA To QuadTreeBranch.QuadBoxCorner.QuadrantD
                branch = New QuadTreeBranch(Me, i)
                If branch.IndexServer.Count > 0 Then
                    MyBase.Add(branch)

                    b = True ' subdivide did something
                End If
            Next

            Return b
        End Function

#End Region

#Region "nested classes"

        Public Class QuadTreeSubdivisionOptions : Inherits BinaryTreeBranch(Of QuadTreeBranch).BinaryTreeSubdivisionOptions

            Public Sub New()
                MyBase.New(IRecursiveElement.SubDEvent.SampleCount, 10, 100, False, False)
            End Sub

            ''' <summary>
            ''' Square of the document's absolute tolerance, matching Size in area units; a
            ''' tolerance of 0.01 gives 0.0001.
            ''' </summary>
            Public Overrides ReadOnly Property MinimumAllowedSize() As Double
                Get
                    Return System.Math.Pow(RhUtil.RhinoApp.ActiveDoc.AbsoluteTolerance, 2.0)
                End Get
            End Property

        End Class

#End Region

    End Class


End Namespace
