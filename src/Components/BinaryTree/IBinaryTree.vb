' Builds quadtree and octree subdivisions of a vertex server's points and exposes them as Rhino
' command algorithms. Each tree creates a root branch over the server's UVW bounding box and loads
' the vertices into it. A nested BinaryProcess then subdivides that root using the tree's
' SubdivisionOptions and colours it with the current Painter. The display mesh is produced by
' appending the root's geometry and unprojecting it through the server's guide. Command-line
' options edit the painter, the sample and size thresholds and the underrun toggles; the size
' threshold is an area for the quadtree and a volume for the octree.
Imports PointConstruct.RhLib
Imports PointConstruct.RhLib.Collections
Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Components.BinaryTree

    Public Class QuadTree
        Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of Boolean)
        'I use a tangential cross in the XY plane, and Z axis as height.  
        'TOB - top-of-box
        '
        '       SOF - start-of-front [3]      NOF - north-of-front [2]  
        '                      ---------------------
        '                      |         |         |
        'EOH - east-of-height  |---------|---------|  WOH - west-of-height
        '                      |         |         |
        '                      |         |         |
        '                      ---------------------
        '       SOB - start-of-back [0]      NOB - north-of-back [1]
        '
        '       BOB - bottom-of-box

        Protected m_Root As QuadTreeBranch
        ''' <summary>
        ''' Holds the sample threshold, size threshold, SubDivisionEvent flags and underrun toggles
        ''' edited by the prompts below. Each BinaryProcess reads these options when it is created.
        ''' </summary>
        Protected m_SubdivisionOptions As New QuadTreeBranch.QuadTreeSubdivisionOptions

        '----------------------------------------------------------------------------------
        '   Public Members
        '----------------------------------------------------------------------------------
        Public Sub New(ByVal nVertexServer As VertexServer)
            MyBase.New(nVertexServer)

            ' The constructor builds a provisional root over the current UVW bounds, so Root and
            ' its Box are usable before any run. Prepare later replaces this root with a fresh,
            ' populated one. SizePainter stays the shader until PromptForPainter installs another.
            m_Root = New QuadTreeBranch(nVertexServer)
            m_Root.Box = InitialBBox()
            m_Root.NormalizeBranch()

            Painter = New PointConstruct.Components.BinaryTree.Painters.SizePainter
        End Sub

        Public Overridable ReadOnly Property Root() As QuadTreeBranch
            Get
                Return m_Root
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "QuadTree implementation of the binary tree paradigm"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "QuadTree"
            End Get
        End Property

        Public Property SubdivisionOptions() As QuadTreeBranch.QuadTreeSubdivisionOptions
            Get
                Return m_SubdivisionOptions
            End Get
            Set(ByVal value As QuadTreeBranch.QuadTreeSubdivisionOptions)
                m_SubdivisionOptions = value
            End Set
        End Property

        ''' <summary>
        ''' Cached results are dropped before the base reset, so later mesh or bounding-box requests
        ''' are not served from geometry built for an earlier root.
        ''' </summary>
        Public Overrides Sub Clear()
            DestroyCaches()
            MyBase.Clear()
        End Sub

        '----------------------------------------------------------------------------------
        '   Protected Members
        '----------------------------------------------------------------------------------
        Protected Overrides Function ComputeMeshManifestation() As OnMesh
            ' The root appends its geometry into one mesh, which is then mapped out of UVW space
            ' through the vertex server's guide. The tree itself stays in UVW coordinates.
            Dim mReturn As New OnMesh

            Root.AppendToMesh(mReturn)
            VertexServer.Guide.Unproject(mReturn)
            Return mReturn
        End Function

        Protected Overrides Function ComputeBoundingbox() As OnBox
            ' When a mesh is cached, the result is that mesh's bounding box, which reflects the
            ' unprojected geometry. Otherwise the root's UVW box is returned as is.
            If cache_MeshManifestation.IsCache Then
                Return New OnBox(DirectCast(cache_MeshManifestation.Cache, OnGeometry).BoundingBox)
            End If

            Return Root.Box
        End Function

        Protected Overridable Function InitialBBox() As OnBox
            ' Starts from the vertex server's UVW bounds and applies Offset(0.001). Height is then
            ' set to 0, so the quadtree root is a flat rectangle in the XY plane; the octree
            ' version keeps the height.
            Dim mReturn As New OnBox(VertexServer.UVWBoundingBox)
            mReturn.Offset(0.001)
            mReturn.Height = 0.0
            Return mReturn
        End Function

        Protected Overrides Sub Prepare()
            ' Resets caches and base state, clears the old root, then rebuilds it with the same
            ' box and normalization steps as the constructor. ParseVertexServerForContainment then
            ' loads the vertices. BinaryProcess subdivides exactly this root, so running Prepare
            ' again starts subdivision from scratch.
            Clear()

            'Build the tree from VertexServer
            Root.Clear()
            m_Root = New QuadTreeBranch(VertexServer)
            m_Root.Box = InitialBBox()
            m_Root.NormalizeBranch()
            m_Root.ParseVertexServerForContainment()
        End Sub

        Protected Overrides Function ProcessInstance() As Process
            ' Each run gets a new BinaryProcess bound to this tree. It subdivides Root with the
            ' current SubdivisionOptions and then repaints it.
            Return New BinaryProcess(Me)
        End Function

        Protected Overrides Sub Recover()
            ' Recovery only clears cached and base state; the root is rebuilt by Prepare, not
            ' here.
            Clear()
        End Sub

        Protected Function PromptForSampleThreshold() As Boolean
            Dim mValue As Integer
            Dim mReturn As IRhinoCommand.result

            ' The current threshold seeds mValue, which serves as the integer prompt's default and
            ' is read back after the prompt. The 1.0 argument is passed along with it.
            mValue = SubdivisionOptions.SampleThreshold

            mReturn = RMA.Rhino.RhUtil.RhinoGetInteger("Sample threshold", True, mValue, 1.0)

            ' Only a successful result stores the value. Cancel or any other result leaves the
            ' threshold unchanged and returns False.
            If mReturn = IRhinoCommand.result.success Then
                SubdivisionOptions.SampleThreshold = mValue
                Return True
            End If
            Return False
        End Function

        Public Overrides Function PromptForPainter() As Boolean
            Dim mObject As Object
            Dim mPainter As Painters.AbstractBinaryTreePainter

            ' Lets the user pick an instance of a type derived from AbstractBinaryTreePainter,
            ' with the current painter's name offered. A Nothing result ends the prompt with
            ' False.
            mObject = VertexServer.PromptForInstanceObject(GetType(Painters.AbstractBinaryTreePainter) _
               , "Select a binary tree shader" _
               , Painter.Name)

            If mObject Is Nothing Then
                Return False
            End If

            mPainter = DirectCast(mObject, Painters.AbstractBinaryTreePainter)

            ' The new painter is installed only after its own settings prompt succeeds, so a
            ' failed settings step keeps the old painter. Caches are then dropped because they
            ' were produced with the previous painter.
            If mPainter.PromptForSettings(Me) = False Then
                Return False
            End If

            Me.Painter = mPainter
            DestroyCaches()

            Return True
        End Function

        Public Overrides Sub Participate(ByVal iGetter As RMA.Rhino.MRhinoGet)
            ' Adds this algorithm's options to the caller's getter. A bare number is accepted, and
            ' RespondToNumber takes it as the sample threshold. Each threshold option shows its
            ' current value, or "Inactive" when its subdivision event is off.
            iGetter.AcceptNumber(True)
            iGetter.AddCommandOption(New MRhinoCommandOptionName("Shader"), New MRhinoCommandOptionValue(Me.Painter.Name))

            If SubdivisionOptions(IRecursiveElement.SubDEvent.SampleCount) Then
                iGetter.AddCommandOption(New MRhinoCommandOptionName("SampleThreshold"), CDbl(SubdivisionOptions.SampleThreshold))
            Else
                iGetter.AddCommandOption(New MRhinoCommandOptionName("SampleThreshold"), New MRhinoCommandOptionValue("Inactive"))
            End If

            If SubdivisionOptions(IRecursiveElement.SubDEvent.BranchSize) Then
                ' For the quadtree the size threshold is an area, so it is shown under the name
                ' AreaThreshold.
                iGetter.AddCommandOption(New MRhinoCommandOptionName("AreaThreshold"), SubdivisionOptions.SizeThreshold)
            Else
                iGetter.AddCommandOption(New MRhinoCommandOptionName("AreaThreshold"), New MRhinoCommandOptionValue("Inactive"))
            End If

            ' The underrun toggles are only offered while both the sample and the size events are on.
            If SubdivisionOptions(IRecursiveElement.SubDEvent.SampleCount Or IRecursiveElement.SubDEvent.BranchSize) Then
                ' One No/Yes value pair is reused for both toggles; each toggle's stored flag
                ' decides which side is current.
                Dim mOption0 As New MRhinoCommandOptionValue("No")
                Dim mOption1 As New MRhinoCommandOptionValue("Yes")
                iGetter.AddCommandOptionToggle(New MRhinoCommandOptionName("PreventSampleUnderrun") _
                    , mOption0 _
                    , mOption1 _
                    , SubdivisionOptions.PreventSampleUnderrun)
                iGetter.AddCommandOptionToggle(New MRhinoCommandOptionName("PreventAreaUnderrun") _
                    , mOption0 _
                    , mOption1 _
                    , SubdivisionOptions.PreventSizeUnderrun)
            End If
        End Sub

        Public Overrides Function RespondToNumber(ByVal iNumber As Double) As Boolean
            ' A typed number below 1 is refused. Otherwise Convert.ToInt32 rounds to the nearest
            ' integer with ties to even, so 2.5 becomes 2 and 3.5 becomes 4. Values beyond the
            ' Int32 range make it throw OverflowException.
            If iNumber < 1 Then
                Return False
            End If
            SubdivisionOptions.SampleThreshold = Convert.ToInt32(iNumber)
            Return True
        End Function

        Public Overrides Function RespondToOption(ByVal iGetter As RMA.Rhino.MRhinoGet) As Boolean
            Dim mName As String
            Dim mReturn As Boolean

            mReturn = True
            ' Dispatches on the English option name. The result is True when a toggle was flipped
            ' or a prompt succeeded, and False for a failed prompt or an unknown name.
            mName = iGetter.Option.m_english_option_name
            Select Case mName
                Case "Shader"
                    ' Shader always returns False, even when a new painter was picked. In that
                    ' case the existing root is repainted at once and caches are discarded,
                    ' without subdividing again.
                    If PromptForPainter() Then
                        Painter.Paint(Me, Root)
                        DestroyCaches()
                    End If
                    Return False
                Case "SampleThreshold"
                    mReturn = PromptForSampleThreshold()
                Case "AreaThreshold"
                    mReturn = PromptForAreaThreshold()
                Case "PreventSampleUnderrun"
                    ' Both toggles just flip the stored flag and report success without prompting.
                    SubdivisionOptions.PreventSampleUnderrun = Not SubdivisionOptions.PreventSampleUnderrun
                Case "PreventAreaUnderrun"
                    SubdivisionOptions.PreventSizeUnderrun = Not SubdivisionOptions.PreventSizeUnderrun
                Case Else
                    mReturn = False
            End Select

            Return mReturn
        End Function

        Protected Function PromptForAreaThreshold() As Boolean
            Dim mGetNumber As MRhinoGetNumber
            Dim mGetDist As MRhinoGetDistance
            Dim mOption As String
            Dim mIndicatesNumber As Boolean

            ' Loops between two prompts. The number prompt takes an area directly, while the
            ' distance prompt takes a box edge length and squares it. ByEdgeLength and ByArea
            ' switch mode and loop again, and Disable clears the BranchSize event. Any other
            ' result, such as a cancel, returns False with nothing changed.
            mIndicatesNumber = True
            While True
                If mIndicatesNumber = True Then
                    mGetNumber = New MRhinoGetNumber
                    mGetNumber.SetCommandPrompt("Area threshold")
                    mGetNumber.AddCommandOption(New MRhinoCommandOptionName("Disable"))
                    mGetNumber.AddCommandOption(New MRhinoCommandOptionName("ByEdgeLength"))
                    mGetNumber.SetDefaultNumber(SubdivisionOptions.SizeThreshold)
                    ' The MinimumAllowedSize lower limit applies only to this direct area entry;
                    ' the edge-length prompt below sets no limit.
                    mGetNumber.SetLowerLimit(SubdivisionOptions.MinimumAllowedSize)
                    Select Case mGetNumber.GetNumber
                        Case IRhinoGet.result.number
                            SubdivisionOptions.SizeThreshold = mGetNumber.Number
                            ' Entering a threshold always turns the BranchSize event on, even if
                            ' it was disabled before.
                            SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent Or IRecursiveElement.SubDEvent.BranchSize
                            Return True
                        Case IRhinoGet.result.option
                            mOption = mGetNumber.Option.m_english_option_name
                            If mOption = "Disable" Then
                                ' Not binds tighter than And, so only the BranchSize bit is
                                ' cleared and the other flags, SampleCount included, are kept.
                                SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent And Not IRecursiveElement.SubDEvent.BranchSize
                                Return True
                            ElseIf mOption = "ByEdgeLength" _
                            OrElse mOption = "ByArea" Then
                                ' Switching mode keeps the stored SizeThreshold; the next prompt
                                ' derives its default from it.
                                mIndicatesNumber = Not mIndicatesNumber
                            End If
                        Case Else
                            Return False
                    End Select
                Else
                    mGetDist = New MRhinoGetDistance
                    mGetDist.SetCommandPrompt("Box edge length threshold")
                    mGetDist.AddCommandOption(New MRhinoCommandOptionName("Disable"))
                    mGetDist.AddCommandOption(New MRhinoCommandOptionName("ByArea"))
                    ' The default is the edge of a square of the stored area.
                    mGetDist.SetDefaultNumber(System.Math.Sqrt(SubdivisionOptions.SizeThreshold))

                    ' Example: a stored area of 4 offers a default edge of 2. Typing 0.5, or
                    ' picking two points 0.5 apart, stores an area of 0.25.
                    Select Case mGetDist.GetDistance
                        Case IRhinoGet.result.number
                            'Number() returns the length in the units of the 
                            'active modeling space.  I need it squared because I'm 
                            'dealing with area.
                            SubdivisionOptions.SizeThreshold = System.Math.Pow(mGetDist.Number, 2)
                            SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent Or IRecursiveElement.SubDEvent.BranchSize
                            Return True
                        Case IRhinoGet.result.distance
                            'Distance() returns the separation between two 
                            'user-picked points.  I need it squared because I'm dealing 
                            'with areas.
                            SubdivisionOptions.SizeThreshold = System.Math.Pow(mGetDist.Distance, 2)
                            SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent Or IRecursiveElement.SubDEvent.BranchSize
                            Return True
                        Case IRhinoGet.result.option
                            mOption = mGetDist.Option.m_english_option_name
                            If mOption = "Disable" Then
                                SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent And Not IRecursiveElement.SubDEvent.BranchSize
                                Return True
                            ElseIf mOption = "ByEdgeLength" _
                            OrElse mOption = "ByArea" Then
                                mIndicatesNumber = Not mIndicatesNumber
                            End If
                        Case Else
                            Return False
                    End Select
                End If
            End While
        End Function

        ''' <summary>
        ''' Turns a set of branches into boundary outlines. Each branch supplies a Brep, and the
        ''' Breps are joined within the document's absolute tolerance. The naked edges of each
        ''' joined piece are then kept wherever they read as polylines.
        ''' </summary>
        Public Shared Function FindLoops( _
         ByVal iList As SmartArray(Of QuadTreeBranch) _
         , Optional ByVal SimplifyOutput As Boolean = False) As SimpleArray(Of OnPolyline)
            Dim mBReps() As OnBrep
            Dim mJoined() As OnBrep
            Dim i As Integer

            'Make table of branch's Breps
            mBReps = New OnBrep(iList.Count - 1) {}
            For i = 0 To iList.Count - 1
                mBReps(i) = iList(i).GetBRepForm
            Next

            'Combine Breps
            mJoined = Nothing
            RMA.Rhino.RhUtil.RhinoJoinBreps(mBReps, mJoined, RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.AbsoluteTolerance)

            Dim mReturn As New SimpleArray(Of OnPolyline)
            Dim mEdges() As OnCurve
            For Each element As OnBrep In mJoined
                mEdges = GetBRepNakedEdges(element)
                If mEdges Is Nothing = False Then
                    For Each Edge As OnCurve In mEdges
                        Dim mPolyline As New OnPolyline

                        ' IsPolyline fills mPolyline and returns its point count. A result of zero
                        ' means the edge is not a polyline, and it is left out of the output.
                        If Edge.IsPolyline(mPolyline) > 0 Then
                            mReturn.Add(mPolyline)
                        End If
                    Next
                End If
            Next

            Return mReturn
        End Function

        ''' <summary>
        ''' Collects a Brep's naked edges as duplicated curves oriented by their trim and face, then
        ''' tries to merge them into longer curves. Returns Nothing when no naked edge with a 3D
        ''' curve exists.
        ''' </summary>
        Public Shared Function GetBRepNakedEdges(ByVal BRep As IOnBrep) As OnCurve()
            ' Sized for the case where every edge is naked. i tracks the last filled slot and
            ' starts at -1, meaning none.
            Dim mReturn(BRep.m_E.Count - 1) As OnCurve
            Dim i As Integer = -1

            'Gather the free edges
            For k As Integer = 0 To BRep.m_E.Count - 1
                With BRep.m_E(k)

                    'If it is naked, duplicate it
                    If .m_ti.Count = 1 AndAlso .m_c3i >= 0 Then
                        i += 1
                        mReturn(i) = DirectCast(BRep.m_E(k), IOnCurve).DuplicateCurve


                        ' The two reversals follow the trim's 3D direction flag and the face's
                        ' orientation flag. When both are set the curve is reversed twice and
                        ' keeps the edge's own direction.
                        If BRep.m_T(.m_ti(0)).m_bRev3d Then
                            mReturn(i).Reverse()
                        End If

                        If BRep.m_T(.m_ti(0)).Face.m_bRev Then
                            mReturn(i).Reverse()
                        End If
                    End If
                End With
            Next

            ' With no naked edges, Nothing is returned rather than an empty array, so FindLoops
            ' checks for Nothing before iterating.
            If i = -1 Then
                Return Nothing
            End If

            'Give the mReturn array the right size
            ReDim Preserve mReturn(i)

            'Join them up.  This is an optional step.  
            Dim mJoinTolerance As Double = 2.1 * RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.AbsoluteTolerance
            Dim mJoined() As OnCurve = Nothing
            ' Merging uses 2.1 times the absolute tolerance, so 0.01 becomes 0.021. If the merge
            ' fails, the unmerged, oriented duplicates are returned instead.
            If (RMA.Rhino.RhUtil.RhinoMergeCurves(mReturn, mJoined, mJoinTolerance, True)) = False Then
                Return mReturn
            End If

            Return mJoined
        End Function


        ''' <summary>
        ''' Runs the quadtree's work as a Process. The tree and its options are captured at
        ''' construction, and Internal_Process subdivides the root and then paints it. Assigning a
        ''' different options object to the tree afterwards does not reach an existing process.
        ''' </summary>
        Public Class BinaryProcess
            Inherits Process


            '--------------------------------------------------------------
            '   Public Members
            '--------------------------------------------------------------
            Public Sub New(ByVal nTree As QuadTree)
                MyBase.New(nTree.VertexServer, "QuadTree")

                m_Tree = nTree
                m_SubDivOptions = nTree.SubdivisionOptions
            End Sub

            Public Overrides ReadOnly Property ProgressMessage() As String
                Get
                    Return "Computing QuadTree solution.   Press Escape to cancel..."
                End Get
            End Property


            '--------------------------------------------------------------
            '   Protected Members
            '--------------------------------------------------------------
            Protected m_Tree As QuadTree
            Protected m_SubDivOptions As QuadTreeBranch.QuadTreeSubdivisionOptions

            Protected Overrides Sub Internal_Process()
                ' Subdivision finishes before painting, so the painter sees the final branch
                ' structure under the root.
                m_Tree.Root.Subdivide(m_SubDivOptions)

                m_Tree.Painter.Paint(m_Tree, m_Tree.Root)
            End Sub

        End Class
    End Class

    ''' <summary>
    ''' Same workflow as QuadTree in three dimensions. The root box keeps its height, and the size
    ''' threshold is a volume entered directly or as a cubed edge length.
    ''' </summary>
    Public Class OcTree
        Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of Boolean)
        'I use a tangential cross in the XY plane, and Z axis as height.  
        'TOB - top-of-box
        '
        '       SOF - start-of-front [3]      NOF - north-of-front [2]  
        '                      ---------------------
        '                      |         |         |
        'EOH - east-of-height  |---------|---------|  WOH - west-of-height
        '                      |         |         |
        '                      |         |         |
        '                      ---------------------
        '       SOB - start-of-back [0]      NOB - north-of-back [1]
        '
        '       BOB - bottom-of-box

        Protected m_Root As OcTreeBranch
        ''' <summary>
        ''' Octree subdivision settings, edited by the prompts below and read by each BinaryProcess
        ''' when it is created; SizeThreshold holds a volume here.
        ''' </summary>
        Protected m_SubdivisionOptions As New OcTreeBranch.OcTreeSubdivisionOptions

        '----------------------------------------------------------------------------------
        '   Public Members
        '----------------------------------------------------------------------------------
        Public Sub New(ByVal nVertexServer As VertexServer)
            MyBase.New(nVertexServer)

            ' Provisional root over the full 3D UVW bounds, replaced by Prepare; painting defaults
            ' to SizePainter.
            m_Root = New OcTreeBranch(nVertexServer)
            m_Root.Box = InitialBBox()
            m_Root.NormalizeBranch()

            Painter = New PointConstruct.Components.BinaryTree.Painters.SizePainter
        End Sub

        Public Overridable ReadOnly Property Root() As OcTreeBranch
            Get
                Return m_Root
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "OcTree implementation of the binary tree paradigm"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "OcTree"
            End Get
        End Property

        Public Property SubdivisionOptions() As OcTreeBranch.OcTreeSubdivisionOptions
            Get
                Return m_SubdivisionOptions
            End Get
            Set(ByVal value As OcTreeBranch.OcTreeSubdivisionOptions)
                m_SubdivisionOptions = value
            End Set
        End Property

        ''' <summary>
        ''' As in QuadTree, caches are dropped before the base reset so no mesh built for an older
        ''' root survives.
        ''' </summary>
        Public Overrides Sub Clear()
            DestroyCaches()
            MyBase.Clear()
        End Sub

        '----------------------------------------------------------------------------------
        '   Protected Members
        '----------------------------------------------------------------------------------
        Protected Overrides Function ComputeMeshManifestation() As OnMesh
            ' The root appends its geometry into one mesh, which is then mapped out of UVW space
            ' through the guide.
            Dim mReturn As New OnMesh

            Root.AppendToMesh(mReturn)
            VertexServer.Guide.Unproject(mReturn)
            Return mReturn
        End Function

        Protected Overrides Function ComputeBoundingbox() As OnBox
            ' A cached mesh supplies an unprojected bounding box; without one, the root's UVW box
            ' is returned.
            If cache_MeshManifestation.IsCache Then
                Return New OnBox(DirectCast(cache_MeshManifestation.Cache, OnGeometry).BoundingBox)
            End If

            Return Root.Box
        End Function

        Protected Overridable Function InitialBBox() As OnBox
            ' Unlike the quadtree version, Height is left unchanged after Offset(0.001), so the
            ' root spans the full 3D extent of the vertices.
            Dim mReturn As New OnBox(VertexServer.UVWBoundingBox)
            mReturn.Offset(0.001)
            Return mReturn
        End Function

        Protected Overrides Sub Prepare()
            ' Rebuild order matches QuadTree.Prepare: reset, new root, box, normalize, then load
            ' vertices by containment.
            Clear()

            'Build the tree from VertexServer
            Root.Clear()
            m_Root = New OcTreeBranch(VertexServer)
            m_Root.Box = InitialBBox()
            m_Root.NormalizeBranch()
            m_Root.ParseVertexServerForContainment()
        End Sub

        Protected Overrides Function ProcessInstance() As Process
            Return New BinaryProcess(Me)
        End Function

        Protected Overrides Sub Recover()
            Clear()
        End Sub

        Protected Function PromptForSampleThreshold() As Boolean
            Dim mValue As Integer
            Dim mReturn As IRhinoCommand.result

            ' Same integer prompt as the quadtree: the current value is offered, and the result is
            ' stored only on success.
            mValue = SubdivisionOptions.SampleThreshold

            mReturn = RMA.Rhino.RhUtil.RhinoGetInteger("Sample threshold", True, mValue, 1.0)

            If mReturn = IRhinoCommand.result.success Then
                SubdivisionOptions.SampleThreshold = mValue
                Return True
            End If
            Return False
        End Function

        Public Overrides Function PromptForPainter() As Boolean
            Dim mObject As Object
            Dim mPainter As Painters.AbstractBinaryTreePainter

            ' Uses the same painter hierarchy as QuadTree. A cancelled pick or a failed settings
            ' prompt leaves the current painter in place.
            mObject = VertexServer.PromptForInstanceObject(GetType(Painters.AbstractBinaryTreePainter) _
               , "Select a binary tree shader" _
               , Painter.Name)

            If mObject Is Nothing Then
                Return False
            End If

            mPainter = DirectCast(mObject, Painters.AbstractBinaryTreePainter)

            If mPainter.PromptForSettings(Me) = False Then
                Return False
            End If

            Me.Painter = mPainter
            DestroyCaches()

            Return True
        End Function

        Public Overrides Sub Participate(ByVal iGetter As RMA.Rhino.MRhinoGet)
            ' Same option layout as QuadTree, with the size threshold shown as VolumeThreshold.
            iGetter.AcceptNumber(True)
            iGetter.AddCommandOption(New MRhinoCommandOptionName("Shader"), New MRhinoCommandOptionValue(Me.Painter.Name))

            If SubdivisionOptions(IRecursiveElement.SubDEvent.SampleCount) Then
                iGetter.AddCommandOption(New MRhinoCommandOptionName("SampleThreshold"), CDbl(SubdivisionOptions.SampleThreshold))
            Else
                iGetter.AddCommandOption(New MRhinoCommandOptionName("SampleThreshold"), New MRhinoCommandOptionValue("Inactive"))
            End If

            If SubdivisionOptions(IRecursiveElement.SubDEvent.BranchSize) Then
                iGetter.AddCommandOption(New MRhinoCommandOptionName("VolumeThreshold"), SubdivisionOptions.SizeThreshold)
            Else
                iGetter.AddCommandOption(New MRhinoCommandOptionName("VolumeThreshold"), New MRhinoCommandOptionValue("Inactive"))
            End If

            ' The two underrun toggles are added only when the options' default indexer returns
            ' True for the combined SampleCount Or BranchSize mask.
            If SubdivisionOptions(IRecursiveElement.SubDEvent.SampleCount Or IRecursiveElement.SubDEvent.BranchSize) Then
                Dim mOption0 As New MRhinoCommandOptionValue("No")
                Dim mOption1 As New MRhinoCommandOptionValue("Yes")
                iGetter.AddCommandOptionToggle(New MRhinoCommandOptionName("PreventSampleUnderrun") _
                    , mOption0 _
                    , mOption1 _
                    , SubdivisionOptions.PreventSampleUnderrun)
                iGetter.AddCommandOptionToggle(New MRhinoCommandOptionName("PreventVolumeUnderrun") _
                    , mOption0 _
                    , mOption1 _
                    , SubdivisionOptions.PreventSizeUnderrun)
            End If
        End Sub

        Public Overrides Function RespondToNumber(ByVal iNumber As Double) As Boolean
            ' Numbers below 1 are refused; others round with ties to even, so 1.5 becomes 2 and
            ' 4.5 becomes 4.
            If iNumber < 1 Then
                Return False
            End If
            SubdivisionOptions.SampleThreshold = Convert.ToInt32(iNumber)
            Return True
        End Function

        Public Overrides Function RespondToOption(ByVal iGetter As RMA.Rhino.MRhinoGet) As Boolean
            Dim mName As String
            Dim mReturn As Boolean

            mReturn = True
            mName = iGetter.Option.m_english_option_name
            Select Case mName
                Case "Shader"
                    ' A chosen painter repaints the existing root at once, and False is returned
                    ' whether or not a painter was chosen.
                    If PromptForPainter() Then
                        Painter.Paint(Me, Root)
                        DestroyCaches()
                    End If
                    Return False
                Case "SampleThreshold"
                    mReturn = PromptForSampleThreshold()
                Case "VolumeThreshold"
                    mReturn = PromptForVolumeThreshold()
                Case "PreventSampleUnderrun"
                    SubdivisionOptions.PreventSampleUnderrun = Not SubdivisionOptions.PreventSampleUnderrun
                Case "PreventVolumeUnderrun"
                    SubdivisionOptions.PreventSizeUnderrun = Not SubdivisionOptions.PreventSizeUnderrun
                Case Else
                    mReturn = False
            End Select

            Return mReturn
        End Function

        Protected Function PromptForVolumeThreshold() As Boolean
            Dim mGetNumber As MRhinoGetNumber
            Dim mGetDist As MRhinoGetDistance
            Dim mOption As String
            Dim mIndicatesNumber As Boolean

            ' Same two-mode loop as the area prompt, but the edge length is cubed: typing 2 stores
            ' a volume of 8.
            mIndicatesNumber = True
            While True
                If mIndicatesNumber = True Then
                    mGetNumber = New MRhinoGetNumber
                    mGetNumber.SetCommandPrompt("Volume threshold")
                    mGetNumber.AddCommandOption(New MRhinoCommandOptionName("Disable"))
                    mGetNumber.AddCommandOption(New MRhinoCommandOptionName("ByEdgeLength"))
                    mGetNumber.SetDefaultNumber(SubdivisionOptions.SizeThreshold)
                    mGetNumber.SetLowerLimit(SubdivisionOptions.MinimumAllowedSize)
                    Select Case mGetNumber.GetNumber
                        Case IRhinoGet.result.number
                            SubdivisionOptions.SizeThreshold = mGetNumber.Number
                            SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent Or IRecursiveElement.SubDEvent.BranchSize
                            Return True
                        Case IRhinoGet.result.option
                            mOption = mGetNumber.Option.m_english_option_name
                            If mOption = "Disable" Then
                                ' Only the BranchSize bit is cleared; SampleCount and any other
                                ' flags stay as they were.
                                SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent And Not IRecursiveElement.SubDEvent.BranchSize
                                Return True
                            ElseIf mOption = "ByEdgeLength" _
                            OrElse mOption = "ByVolume" Then
                                mIndicatesNumber = Not mIndicatesNumber
                            End If
                        Case Else
                            Return False
                    End Select
                Else
                    ' In VB, 1 / 3 is floating-point division, so the default edge is the cube
                    ' root of the stored volume; 27 offers about 3.
                    mGetDist = New MRhinoGetDistance
                    mGetDist.SetCommandPrompt("Box edge length threshold")
                    mGetDist.AddCommandOption(New MRhinoCommandOptionName("Disable"))
                    mGetDist.AddCommandOption(New MRhinoCommandOptionName("ByVolume"))
                    ' The default is the edge of a cube of the stored volume.
                    mGetDist.SetDefaultNumber(System.Math.Pow(SubdivisionOptions.SizeThreshold, 1 / 3))

                    Select Case mGetDist.GetDistance
                        Case IRhinoGet.result.number
                            'Number() returns the length in the units of the 
                            'active modeling space.  I need it cubed because I'm 
                            'dealing with volume.
                            SubdivisionOptions.SizeThreshold = System.Math.Pow(mGetDist.Number, 3)
                            SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent Or IRecursiveElement.SubDEvent.BranchSize
                            Return True
                        Case IRhinoGet.result.distance
                            'Distance() returns the separation between two 
                            'user-picked points.  I need it cubed because I'm dealing 
                            'with volumes.
                            SubdivisionOptions.SizeThreshold = System.Math.Pow(mGetDist.Distance, 3)
                            SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent Or IRecursiveElement.SubDEvent.BranchSize
                            Return True
                        Case IRhinoGet.result.option
                            mOption = mGetDist.Option.m_english_option_name
                            If mOption = "Disable" Then
                                SubdivisionOptions.SubDivisionEvent = SubdivisionOptions.SubDivisionEvent And Not IRecursiveElement.SubDEvent.BranchSize
                                Return True
                            ElseIf mOption = "ByEdgeLength" _
                            OrElse mOption = "ByVolume" Then
                                mIndicatesNumber = Not mIndicatesNumber
                            End If
                        Case Else
                            Return False
                    End Select
                End If
            End While
        End Function

        ''' <summary>
        ''' Octree counterpart of QuadTree.BinaryProcess. Options are captured at construction, and
        ''' Internal_Process subdivides the root and then paints it.
        ''' </summary>
        Public Class BinaryProcess
            Inherits Process

            '--------------------------------------------------------------
            '   Public Members
            '--------------------------------------------------------------
            Public Sub New(ByVal nTree As OcTree)
                MyBase.New(nTree.VertexServer, "OcTree")

                m_Tree = nTree

                m_SubDivOptions = nTree.SubdivisionOptions
            End Sub

            Public Overrides ReadOnly Property ProgressMessage() As String
                Get
                    Return "Computing OcTree solution.   Press Escape to cancel..."
                End Get
            End Property

            '--------------------------------------------------------------
            '   Protected Members
            '--------------------------------------------------------------
            Protected m_Tree As OcTree
            Protected m_SubDivOptions As OcTreeBranch.OcTreeSubdivisionOptions

            Protected Overrides Sub Internal_Process()
                ' The root is subdivided fully before the painter runs over the finished tree.
                m_Tree.Root.Subdivide(m_SubDivOptions)

                m_Tree.Painter.Paint(m_Tree, m_Tree.Root)
            End Sub


        End Class

    End Class

End Namespace
