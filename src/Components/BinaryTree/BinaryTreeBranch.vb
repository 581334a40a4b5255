Option Strict On

Imports RMA.OpenNURBS
Imports PointConstruct.RhLib.Collections

#Region " Class BinaryTreeBranch(Of T) "
Namespace Components.BinaryTree
    ''' <summary>
    ''' Base class for a branch in a binary tree structure.  This base class defines the core of the recursive function as
    ''' well as a file-system style interface for accessing branches.
    ''' </summary>
    Public MustInherit Class BinaryTreeBranch(Of T As IRecursiveElement)
        Inherits SmartArray(Of BinaryTreeBranch(Of T))
        Implements IRecursiveElement

        ''' <summary>
        ''' Root constructor. With no parent, the recursion depth stays at 0 and the vertex server
        ''' must be supplied directly.
        ''' </summary>
        Protected Sub New(ByVal vServer As VertexServer)
            MyBase.New()

            m_VertexServer = vServer
        End Sub

        ''' <summary>
        ''' Root branches have no parent, so this overload handles recursion depth as well as vertex-server propogation
        ''' Because all other data is inherited, there is no need to override this Sub in any child classes.
        ''' </summary>
        Protected Sub New(ByVal nParent As BinaryTreeBranch(Of T))
            MyBase.New()

            m_VertexServer = nParent.VertexServer
            m_Parent = nParent
            ' This reads Parent, which returns m_Parent, so it must come after the assignment
            ' above. Each child sits one level deeper than its parent, so a grandchild of the root
            ' gets depth 2.
            m_RecursionDepth = Parent.RecursionDepth + 1
        End Sub

        Protected m_VertexServer As VertexServer
        Protected m_IndexList As New SmartInt32Array
        Protected m_Colour As OnColor = New OnColor(255, 255, 255)

        Protected m_Parent As BinaryTreeBranch(Of T)

#Region " Shape Utilities "
        Public MustOverride Sub NormalizeBranch() Implements IRecursiveElement.NormalizeBranch
        Public MustOverride ReadOnly Property Center() As On3dPoint Implements IRecursiveElement.Center
        Public MustOverride Function ContainsPoint(ByVal iPt As IOn3dPoint) As Boolean Implements IRecursiveElement.ContainsPoint

        ''' <summary>
        ''' Calls the IOn3dPoint version of this function
        ''' </summary>
        Public Overridable Function ContainsPoint(ByVal iPt As IOn3fPoint) As Boolean Implements IRecursiveElement.ContainsPoint
            ' Widens the single-precision point to double precision so that subclasses only
            ' implement the double overload.
            Return ContainsPoint(New On3dPoint(iPt.x, iPt.y, iPt.z))
        End Function

        ''' <summary>
        ''' Average UVW coordinate of all the vertices indexed by this branch.  If the branch holds no vertices, a NULL result is returned.
        ''' </summary>
        Public Overridable ReadOnly Property AveragePoint() As On3dPoint Implements IRecursiveElement.AveragePoint
            Get
                ' An empty branch yields Nothing rather than a point, so callers must test the
                ' result before use.
                If IndexServer.Count = 0 Then Return Nothing
                If IndexServer.Count = 1 Then Return Me.VertexServer(IndexServer(0)).UVWPoint

                ' This is a plain arithmetic mean per coordinate. For U values of 0, 3 and 6 the
                ' result is U = 3.
                Dim dU As Double = 0.0
                Dim dV As Double = 0.0
                Dim dW As Double = 0.0

                For Each index As Integer In IndexServer
                    dU += Me.VertexServer(index).U
                    dV += Me.VertexServer(index).V
                    dW += Me.VertexServer(index).W
                Next

                dU /= IndexServer.Count
                dV /= IndexServer.Count
                dW /= IndexServer.Count

                Return New On3dPoint(dU, dV, dW)
            End Get
        End Property

        Public MustOverride Function GetBRepForm() As OnBrep Implements IRecursiveElement.GetBRepForm
        Public MustOverride Function GetMeshForm() As OnMesh Implements IRecursiveElement.GetMeshForm

        ''' <summary>
        ''' Defines some measurable quantity associated with this branch, for sorting purposes
        ''' ***REQUIRES*** a call to NormalizeBranch before this quantity is accurate.
        ''' </summary>
        Public MustOverride ReadOnly Property Size() As Double Implements IRecursiveElement.Size

        ''' <summary>
        ''' Yields a thickend curve defining this branch.  If the branch is incompatible with this
        ''' construct, a NULL result is returned.
        ''' </summary>
        Public Overridable Function GetNurbForm() As OnCurve() Implements IRecursiveElement.GetNurbForm
            Return Nothing
        End Function

        ''' <summary>
        ''' Appends this branch to the input OnMesh object.
        ''' </summary>
        ''' <param name="Mesh">OnMesh object to append this branch to.</param>
        Public Overridable Sub AppendToMesh(ByVal Mesh As OnMesh) Implements IRecursiveElement.AppendToMesh
            ' Only leaves contribute geometry. A twig's own mesh form is never appended, even when
            ' the twig holds indices.
            If IsTwig Then
                'this means we are dealing with a node; need to add all child nodes
                For Each branch As BinaryTreeBranch(Of T) In Me
                    branch.AppendToMesh(Mesh)
                Next
            Else
                'this means we are dealing with a leaf; just add this mesh to the package
                Mesh.Append(GetMeshForm())
            End If
        End Sub

        ''' <summary>
        ''' Returns a scaled-for-plotting verion of the Size quantity.
        ''' </summary>
        Public Overridable ReadOnly Property SizeLinear() As Double Implements IRecursiveElement.SizeLinear
            Get
                ' Natural log, so Size 7.39 plots as about 2. A Size of 0 gives negative infinity
                ' and a negative Size gives NaN.
                Return Math.Log(Me.Size)
            End Get
        End Property

        ''' <summary>
        ''' Can be overridden in child classes, but otherwise simply used the commonly defined "Size" value.
        ''' </summary>
        Public Overridable Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            ' Throws InvalidCastException for any object that is not a BinaryTreeBranch(Of T). A
            ' Nothing argument fails when its Size is read.
            Dim other_branch As BinaryTreeBranch(Of T) = DirectCast(obj, BinaryTreeBranch(Of T))
            Return Me.Size.CompareTo(other_branch.Size)
        End Function
#End Region

#Region " Color Utils "
        ''' <summary>
        ''' Assigned color, for display purposes
        ''' </summary>
        Public Overridable Property Colour() As OnColor Implements IRecursiveElement.Colour
            Get
                Return m_Colour
            End Get
            Set(ByVal value As OnColor)
                m_Colour = value
            End Set
        End Property
#End Region

#Region " Recursion Utils "
        Protected m_RecursionDepth As Integer = 0

        Public Overridable Property RecursionDepth() As Integer Implements IRecursiveElement.RecursionDepth
            Get
                Return m_RecursionDepth
            End Get
            Set(ByVal value As Integer)
                m_RecursionDepth = value
            End Set
        End Property

        ''' <summary>
        ''' Depth is stored rather than derived, so call this after re-parenting a branch. It counts
        ''' the ancestors, so the root gets 0 and a grandchild gets 2.
        ''' </summary>
        Public Overridable Sub RecomputeDepthFromRecursionHierarchy()
            'recompute recursion depth from hierarchy...
            m_RecursionDepth = 0

            Dim iParent As BinaryTreeBranch(Of T) = Me.Parent
            Do Until iParent Is Nothing
                m_RecursionDepth += 1
                iParent = iParent.Parent
            Loop
        End Sub

        ''' <summary>
        ''' Counts child branches, not indexed vertices.
        ''' </summary>
        Public Overridable ReadOnly Property Occupancy() As Integer Implements IRecursiveElement.Occupancy
            Get
                Return Me.Count
            End Get
        End Property

        Public Overridable ReadOnly Property Saturation() As Double Implements IRecursiveElement.Saturation
            Get
                ' A capacity of 0 reports infinite saturation. Integer.MaxValue is treated as
                ' unbounded and reports the smallest positive double rather than 0.
                If MaxOccupancy = 0 Then Return Double.PositiveInfinity
                If MaxOccupancy = Integer.MaxValue Then Return Double.Epsilon

                ' For example, 3 children with a capacity of 8 give 0.375.
                Return CDbl(Me.Occupancy) / CDbl(MaxOccupancy)
            End Get
        End Property

        Public Overridable ReadOnly Property IsSaturated() As Boolean Implements IRecursiveElement.IsSaturated
            Get
                ' Always true when MaxOccupancy is 0.
                Return Me.Count >= MaxOccupancy
            End Get
        End Property
        ''' <summary>
        ''' Indicates whether this element has branched any child elements.
        ''' Note that twig elements may contain data.
        ''' </summary>
        Public Overridable ReadOnly Property IsTwig() As Boolean Implements IRecursiveElement.IsTwig
            Get
                Return Me.Count > 0
            End Get
        End Property
        ''' <summary>
        ''' Indicates whether this element has a unique data construct assigned to it by the tree-generating algorithim
        ''' </summary>
        Public Overridable ReadOnly Property IsLeaf() As Boolean Implements IRecursiveElement.IsLeaf
            Get
                Return Not Me.IsTwig
            End Get
        End Property
        Public Overridable ReadOnly Property IsRoot() As Boolean Implements IRecursiveElement.IsRoot
            Get
                Return Me.Parent Is Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property DownstreamBranchCount() As Integer Implements IRecursiveElement.DownstreamBranchCount
            Get
                Dim i As Integer = 0
                AppendToBranchCount(i)
                Return i
            End Get
        End Property
        ''' <summary>
        ''' Counts this branch plus every descendant. A lone root gives 1, and a root with two leaf
        ''' children gives 3.
        ''' </summary>
        Protected Overridable Sub AppendToBranchCount(ByRef Count As Integer)
            Count += 1

            If IsTwig Then
                For Each branch As BinaryTreeBranch(Of T) In Me
                    branch.AppendToBranchCount(Count)
                Next
            End If
        End Sub

        Public Overridable Property VertexServer() As VertexServer Implements IRecursiveElement.VertexServer
            Get
                Return m_VertexServer
            End Get
            Set(ByVal value As VertexServer)
                m_VertexServer = value
            End Set
        End Property

        Public Overridable Property IndexServer() As SmartInt32Array Implements IRecursiveElement.IndexServer
            Get
                Return m_IndexList
            End Get
            Set(ByVal value As SmartInt32Array)
                m_IndexList = value
            End Set
        End Property

        ''' <summary>
        ''' Represents a generic 'upstream' link in the Binary Tree
        ''' </summary>
        Public Overridable Property Parent() As BinaryTreeBranch(Of T)
            Get
                Return m_Parent
            End Get
            Set(ByVal value As BinaryTreeBranch(Of T))
                m_Parent = value
            End Set
        End Property

        ''' <summary>
        ''' Pre-order walk. Continue descends into the children. AbortBranch skips only this
        ''' subtree, and the parent carries on with its siblings. AbortProcess is passed back up
        ''' through every level and ends the walk.
        ''' </summary>
        Public Function RecursiveOperation(Of TGoo)(ByVal recProcess As RecursiveProcess(Of TGoo), ByVal Goo As TGoo) As IRecursiveElement.RecursiveContinuation
            Select Case recProcess(Me.NonGenericInstance, Goo)
                Case IRecursiveElement.RecursiveContinuation.Continue
                    'go for it
                    If Me.Count > 0 Then
                        For Each branch As BinaryTreeBranch(Of T) In Me
                            If branch.RecursiveOperation(Of TGoo)(recProcess, Goo) = IRecursiveElement.RecursiveContinuation.AbortProcess Then
                                Return IRecursiveElement.RecursiveContinuation.AbortProcess
                            End If
                        Next
                    End If

                    ' A child that returned AbortBranch still leaves this level reporting
                    ' Continue.
                    Return IRecursiveElement.RecursiveContinuation.Continue
                Case IRecursiveElement.RecursiveContinuation.AbortBranch
                    Return IRecursiveElement.RecursiveContinuation.AbortBranch
                Case IRecursiveElement.RecursiveContinuation.AbortProcess
                    Return IRecursiveElement.RecursiveContinuation.AbortProcess
            End Select
        End Function
        ''' <summary>
        ''' Runs the pre-step, then the main step, then the children, then the post-step. An abort
        ''' from the pre-step or the main step skips both the children and the post-step.
        ''' </summary>
        Public Function RecursiveOperation(Of TGoo)(ByVal recPreProcess As RecursiveProcess(Of TGoo), ByVal recProcess As RecursiveProcess(Of TGoo), ByVal recPostProcess As RecursiveProcess(Of TGoo), ByVal Goo As TGoo) As IRecursiveElement.RecursiveContinuation
            Select Case recPreProcess(Me.NonGenericInstance, Goo)
                Case IRecursiveElement.RecursiveContinuation.AbortBranch
                    Return IRecursiveElement.RecursiveContinuation.AbortBranch
                Case IRecursiveElement.RecursiveContinuation.AbortProcess
                    Return IRecursiveElement.RecursiveContinuation.AbortProcess
            End Select

            Select Case recProcess(Me.NonGenericInstance, Goo)
                Case IRecursiveElement.RecursiveContinuation.AbortBranch
                    Return IRecursiveElement.RecursiveContinuation.AbortBranch
                Case IRecursiveElement.RecursiveContinuation.AbortProcess
                    Return IRecursiveElement.RecursiveContinuation.AbortProcess
            End Select

            If Me.Count > 0 Then
                For Each branch As BinaryTreeBranch(Of T) In Me
                    If branch.RecursiveOperation(Of TGoo)(recPreProcess, recProcess, recPostProcess, Goo) = _
                                                        IRecursiveElement.RecursiveContinuation.AbortProcess Then
                        Return IRecursiveElement.RecursiveContinuation.AbortProcess
                    End If
                Next
            End If

            ' The post-step's result becomes this branch's result, so it decides what the parent
            ' sees.
            Return recPostProcess(Me.NonGenericInstance, Goo)
        End Function


        Public Function ComposeCompleteBranchList() As SmartArray(Of T)
            Dim iList As New SmartArray(Of T)
            AppendAllBranches(iList)
            Return iList
        End Function
        Public Function ComposeTwigList() As SmartArray(Of T)
            Dim iList As New SmartArray(Of T)
            AppendTwigBranches(iList)
            Return iList
        End Function
        Public Function ComposeLeafList() As SmartArray(Of T)
            Dim iList As New SmartArray(Of T)
            AppendLeafBranches(iList)
            Return iList
        End Function

        ''' <summary>
        ''' Pre-order, with the branch itself first. Leaves are included as well as twigs.
        ''' </summary>
        Public Sub AppendAllBranches(ByVal iList As SmartArray(Of T))
            iList.Add(Me.NonGenericInstance)

            For Each branch As BinaryTreeBranch(Of T) In Me
                branch.AppendAllBranches(iList)
            Next
        End Sub
        ''' <summary>
        ''' Only branches with children are collected, so a root with no children yields an empty
        ''' list.
        ''' </summary>
        Public Sub AppendTwigBranches(ByVal iList As SmartArray(Of T))
            If Me.IsTwig Then
                'this means we are dealing with a node; need to add all child nodes
                iList.Add(Me.NonGenericInstance)

                For Each branch As BinaryTreeBranch(Of T) In Me
                    branch.AppendTwigBranches(iList)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Leaves only. A root with no children yields a list holding just itself.
        ''' </summary>
        Public Sub AppendLeafBranches(ByVal iList As SmartArray(Of T))
            If Me.IsTwig Then
                'this means we are dealing with a node; need to add all child nodes
                For Each branch As BinaryTreeBranch(Of T) In Me
                    branch.AppendLeafBranches(iList)
                Next
            Else
                'this is a leaf, so add it to the list
                iList.Add(Me.NonGenericInstance)
            End If
        End Sub

        Public Delegate Function BranchFilter(ByVal Branch As T) As Boolean
        ''' <summary>
        ''' Only direct children are tested against the filter. They are set to Nothing inside the
        ''' loop and compacted afterwards, so iC stays aligned with the positions being tested.
        ''' </summary>
        Public Sub DestroyBranches(ByVal Filter As BranchFilter)
            'replace each child branch that responds positively to the given branch filter with a NULL value...
            For iC As Integer = 0 To Me.Count - 1
                If Filter.Invoke(Me.At(iC).NonGenericInstance) Then Me.At(iC) = Nothing
            Next
            'remove all null branches...
            Me.RemoveNulls()
        End Sub
        ''' <summary>
        ''' Bottom-up: children collapse first, so this branch judges them by their collapsed state.
        ''' </summary>
        Public Sub CollapseSaturatedBranches() Implements IRecursiveElement.CollapseSaturatedBranches
            For Each branch As BinaryTreeBranch(Of T) In Me
                branch.CollapseSaturatedBranches()
            Next

            ' Only a saturated branch collapses, and only when every child is a leaf. One
            ' grandchild anywhere keeps the whole level.
            If Not Me.IsSaturated Then Return

            'check to see whether any of my subsequent branches have subbranches.
            For Each branch As BinaryTreeBranch(Of T) In Me
                If branch.IsTwig Then Return
            Next

            'we are safe...
            'clear my branches (which, at this point, must be leaves)
            Me.Clear()
        End Sub
#End Region

#Region " Index-Indirect Utils "
        ''' <summary>
        ''' Tests every vertex in the server. Indices are appended without clearing the list, so run
        ''' this once, on an empty list.
        ''' </summary>
        Public Sub ParseVertexServerForContainment()
            ' Reserves room for the worst case, where every vertex is contained.
            Me.IndexServer.Capacity = Me.VertexServer.Count

            For vT As Integer = 0 To Me.VertexServer.Count - 1
                If ContainsPoint(m_VertexServer(vT).UVWPoint) Then
                    Me.IndexServer.Add(vT)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Requires a parent whose index list is already filled. Only the parent's points are
        ''' tested, so a child never holds a point its parent lacks, and the cost scales with the
        ''' parent's count.
        ''' </summary>
        Public Sub InheritIndexListFromParent()
            Me.IndexServer.Capacity = Me.Parent.IndexServer.Count

            For vT As Integer = 0 To Me.Parent.IndexServer.Count - 1
                If ContainsPoint(m_VertexServer(Parent.IndexServer(vT)).UVWPoint) Then
                    Me.IndexServer.Add(Parent.IndexServer(vT))
                End If
            Next

            ' Drops the worst-case capacity reserved above.
            Me.IndexServer.Shrink()
        End Sub
#End Region

#Region " Subdivision Utils "
        ''' <summary>
        ''' Depth-first. The options object decides whether to split, and Internal_Subdivide must
        ''' then create the children. Either refusal ends recursion for this branch.
        ''' </summary>
        Public Overridable Sub Subdivide(ByVal iOptions As BinaryTreeSubdivisionOptions)
            If Not iOptions.Subdivide(Me) Then Return
            If Not Internal_Subdivide() Then Return

            'all branches established....
            For Each branch As BinaryTreeBranch(Of T) In Me
                branch.Subdivide(iOptions)
            Next
        End Sub

        Protected MustOverride Function Internal_Subdivide() As Boolean

        Public MustOverride ReadOnly Property MaxOccupancy() As Integer Implements IRecursiveElement.MaxOccupancy

        Public MustInherit Class BinaryTreeSubdivisionOptions
            ''' <summary>
            ''' Thresholds are stored as given. How they combine is decided in Subdivide below.
            ''' </summary>
            Protected Sub New(ByVal nEvent As IRecursiveElement.SubDEvent, ByVal intSampleThreshold As Integer, ByVal dblSizeThreshold As Double, ByVal blnPreventSampleUnderrun As Boolean, ByVal blnPreventSizeUnderrun As Boolean)
                MyBase.New()

                m_Event = nEvent
                m_SampleThreshold = intSampleThreshold
                m_SizeThreshold = dblSizeThreshold
                m_PreventSampleUnderrun = blnPreventSampleUnderrun
                m_PreventSizeUnderrun = blnPreventSizeUnderrun
            End Sub

            Protected m_Event As IRecursiveElement.SubDEvent
            Protected m_SampleThreshold As Integer
            Protected m_SizeThreshold As Double
            Protected m_PreventSampleUnderrun As Boolean
            Protected m_PreventSizeUnderrun As Boolean

            ''' <summary>
            ''' Defines the EVENT (or combination of events) that will lead to a branch subdivision
            ''' </summary>
            Public Property SubDivisionEvent() As IRecursiveElement.SubDEvent
                Get
                    Return m_Event
                End Get
                Set(ByVal value As IRecursiveElement.SubDEvent)
                    m_Event = value
                End Set
            End Property
            Default Public ReadOnly Property IsSubdivisionEvent(ByVal iEvent As IRecursiveElement.SubDEvent) As Boolean
                Get
                    ' True only when every bit of iEvent is set. For example, with m_Event set to
                    ' SampleCount Or BranchSize, asking for SampleCount alone is true, but a query
                    ' for a flag not set is false.
                    Return ((m_Event And iEvent) = iEvent)
                End Get
            End Property
            Public Property SampleThreshold() As Integer
                Get
                    Return m_SampleThreshold
                End Get
                Set(ByVal value As Integer)
                    m_SampleThreshold = value
                End Set
            End Property
            Public Property SizeThreshold() As Double
                Get
                    Return m_SizeThreshold
                End Get
                Set(ByVal value As Double)
                    m_SizeThreshold = value
                End Set
            End Property
            Public Property PreventSampleUnderrun() As Boolean
                Get
                    Return m_PreventSampleUnderrun
                End Get
                Set(ByVal value As Boolean)
                    m_PreventSampleUnderrun = value
                End Set
            End Property
            Public Property PreventSizeUnderrun() As Boolean
                Get
                    Return m_PreventSizeUnderrun
                End Get
                Set(ByVal value As Boolean)
                    m_PreventSizeUnderrun = value
                End Set
            End Property
            ''' <summary>
            ''' Size is only accurate after NormalizeBranch. Branches below MinimumAllowedSize never
            ''' split, whatever the other settings.
            ''' </summary>
            Public Overridable Function Subdivide(ByVal iBranch As BinaryTreeBranch(Of T)) As Boolean
                If iBranch.Size < MinimumAllowedSize Then Return False
                Dim Divide As Boolean = False
                ' The enabled events combine as OR: either exceeding its threshold is enough to
                ' request a split.
                If Me.IsSubdivisionEvent(IRecursiveElement.SubDEvent.SampleCount) Then
                    'subdivide based on indexes
                    If iBranch.IndexServer.Count > SampleThreshold Then
                        Divide = True
                    End If
                End If

                If Me.IsSubdivisionEvent(IRecursiveElement.SubDEvent.BranchSize) Then
                    'subdivide based on tree-size
                    If iBranch.Size > SizeThreshold Then
                        Divide = True
                    End If
                End If

                ' The underrun flags act as vetoes after the events, and they use <= while the
                ' triggers use >. A count exactly at SampleThreshold therefore never triggers a
                ' split, and it blocks one when PreventSampleUnderrun is set. For example, with a
                ' threshold of 100 and 80 samples, a size-triggered split is cancelled.
                If PreventSampleUnderrun Then
                    If iBranch.IndexServer.Count <= SampleThreshold Then Divide = False
                End If
                If PreventSizeUnderrun Then
                    If iBranch.Size <= SizeThreshold Then Divide = False
                End If

                Return Divide
            End Function
            Public MustOverride ReadOnly Property MinimumAllowedSize() As Double
        End Class
#End Region

#Region " ISTACK<T> (recursion base) "
        ''' <summary>
        ''' Callbacks receive the derived type T, not the base branch, so they can use subclass
        ''' members.
        ''' </summary>
        Public Delegate Function RecursiveProcess(Of TGoo)(ByVal Branch As T, ByVal Goo As TGoo) As IRecursiveElement.RecursiveContinuation

        ''' <summary>
        ''' Lets this generic base hand out the concrete subclass instance wherever T is expected.
        ''' </summary>
        Protected MustOverride ReadOnly Property NonGenericInstance() As T
#End Region

    End Class

#End Region

End Namespace
