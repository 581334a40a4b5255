' Bins a point set into a rectangular grid of cells. PixelGridProcess rebuilds I_Count by J_Count
' Pixel objects over the grid's bounding box and adds each vertex index to the cell that MapX and
' MapY pick from its U,V. Each Pixel keeps its own box from the parent's PointAt, and its Count
' drives meshing, text dots, contrast and neighbourhood searches. ComputeMeshManifestation turns
' each occupied pixel into a quad in the pixel's Colour. Caches are cleared before and after
' processing and when the painter changes, so box and mesh are rebuilt from the current pixels.
Imports RMA.OpenNURBS
Imports System.Windows.Forms
Imports RMA.Rhino
Imports PointConstruct.RhLib
Imports PointConstruct.RhLib.GUI
Imports PointConstruct.RhLib.Collections
Imports PointConstruct.Components.PixelGrid.Painters

Namespace Components.PixelGrid


    ''' <summary>
    ''' Side shared by two pixels, used to compare their point counts; edges sort by the x of their
    ''' start point.
    ''' </summary>
    Public Class PixelEdge

        Implements IComparable
        Protected m_pixA, m_pixB As Pixel
        Protected m_Edge As OnLine

        Public Sub New(ByVal pixA As Pixel, ByVal pixB As Pixel)
            m_pixA = pixA
            m_pixB = pixB
            SolveEdge()
        End Sub

        ''' <summary>
        ''' Takes side iEdgeIndex of pixA's box, counter-clockwise from min: 0 bottom, 1 right, 2
        ''' top, 3 left. pixB is not checked, and any other index falls back to SolveEdge, which
        ''' needs the boxes to be adjacent.
        ''' </summary>
        Public Sub New(ByVal pixA As Pixel, ByVal pixB As Pixel, ByVal iEdgeIndex As Integer)
            m_pixA = pixA
            m_pixB = pixB
            With pixA.Box
                Dim ptMin As On3dPoint = .m_min
                Dim ptMax As On3dPoint = .m_max
                Select Case iEdgeIndex
                    Case 0
                        m_Edge = New OnLine(New On3dPoint(ptMin), New On3dPoint(ptMax.x, ptMin.y, ptMin.z))
                    Case 1
                        m_Edge = New OnLine(New On3dPoint(ptMax.x, ptMin.y, ptMin.z), New On3dPoint(ptMax))

                    Case 2
                        m_Edge = New OnLine(New On3dPoint(ptMax), New On3dPoint(ptMin.x, ptMax.y, ptMin.z))

                    Case 3
                        m_Edge = New OnLine(New On3dPoint(ptMin.x, ptMax.y, ptMin.z), New On3dPoint(ptMin))

                    Case Else
                        SolveEdge()
                End Select
            End With

        End Sub

        Public Property PixelA() As Pixel
            Get
                Return m_pixA
            End Get
            Set(ByVal value As Pixel)
                m_pixA = value
            End Set
        End Property

        Public Property PixelB() As Pixel
            Get
                Return m_pixB
            End Get
            Set(ByVal value As Pixel)
                m_pixB = value
            End Set
        End Property

        ''' <summary>
        ''' Boxes are compared with exact equality. B right of A (same min y, A.max.x = B.min.x)
        ''' gives A's right side; B left of A gives B's right side; B below A (same min x, A.min.y =
        ''' B.max.y) gives A's bottom; B above A gives B's bottom. Example: A spans x 0..1 and B
        ''' spans x 1..2, both with min y 0, so the edge is the vertical line at x = 1. Diagonal or
        ''' offset boxes match no case.
        ''' </summary>
        Public Sub SolveEdge()
            Dim boxA As OnBoundingBox = PixelA.Box
            Dim boxB As OnBoundingBox = PixelB.Box

            If boxA.m_min.y = boxB.m_min.y AndAlso boxA.m_max.x = boxB.m_min.x Then
                'vertical edge along PixelB.m_min.x
                m_Edge = New OnLine(New On3dPoint(boxA.m_max.x, boxA.m_min.y, boxA.m_min.z), New On3dPoint(boxA.m_max.x, boxA.m_max.y, boxA.m_min.z))

            ElseIf boxA.m_min.y = boxB.m_min.y AndAlso boxA.m_min.x = boxB.m_max.x Then
                'vertical edge along PixelB.m_max.x
                m_Edge = New OnLine(New On3dPoint(boxB.m_max.x, boxB.m_min.y, boxB.m_min.z), New On3dPoint(boxB.m_max.x, boxB.m_max.y, boxB.m_min.z))

            ElseIf boxA.m_min.x = boxB.m_min.x AndAlso boxA.m_min.y = boxB.m_max.y Then
                'horizontal edge along PixelA.m_min.y
                m_Edge = New OnLine(New On3dPoint(boxA.m_min.x, boxA.m_min.y, boxA.m_min.z), New On3dPoint(boxA.m_max.x, boxA.m_min.y, boxA.m_min.z))

            ElseIf boxA.m_min.x = boxB.m_min.x AndAlso boxA.m_max.y = boxB.m_min.y Then
                'horizontal edge along PixelA.m_max.y
                m_Edge = New OnLine(New On3dPoint(boxB.m_min.x, boxB.m_min.y, boxB.m_min.z), New On3dPoint(boxB.m_max.x, boxB.m_min.y, boxB.m_min.z))
            Else
                Throw New Exception("Pixels are not adjacent")
            End If

        End Sub

        Public ReadOnly Property Edge() As OnLine
            Get
                Return m_Edge
            End Get
        End Property

        Public ReadOnly Property Parent() As PixelGrid
            Get
                Return PixelA.Parent
            End Get
        End Property

        ''' <summary>
        ''' Ratio of the larger count to the smaller. It is infinity when exactly one pixel is
        ''' empty, and 0 when both are empty because result keeps its default. VB's And binds
        ''' tighter than Or, so the first test is (A empty, B not) or (A not, B empty).
        ''' </summary>
        Public ReadOnly Property RelativeContrast() As Double
            Get
                Dim result As Double
                If PixelA.Count = 0 And PixelB.Count > 0 Or PixelA.Count > 0 And PixelB.Count = 0 Then
                    result = Double.PositiveInfinity
                ElseIf PixelA.Count = 0 And PixelB.Count = 0 Then
                    'undefined --Property returns 0
                Else
                    ' Integer / Integer gives a Double in VB, so counts 6 and 2 give 3.0 and
                    ' counts 5 and 2 give 2.5.
                    result = System.Math.Max(PixelA.Count, PixelB.Count) / System.Math.Min(PixelA.Count, PixelB.Count)

                End If
                Return result
            End Get
        End Property

        Public ReadOnly Property AbsoluteContrast() As Integer
            Get
                ' Counts 6 and 2 give 4, in either order.
                Return System.Math.Abs(PixelA.Count - PixelB.Count)
            End Get
        End Property


        ''' <summary>
        ''' Only the start x is compared, so edges that share it compare equal whatever their y. obj
        ''' must be a PixelEdge or the cast throws.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim px2 As PixelEdge = CType(obj, PixelEdge)
            Return Me.m_Edge.from.x.CompareTo(px2.m_Edge.from.x)
        End Function

    End Class


    ''' <summary>
    ''' One grid cell. Its inherited integer list holds the indices of the vertices that fall in it,
    ''' and I,J give its column and row.
    ''' </summary>
    Public Class Pixel
        Inherits SmartInt32Array
        Implements IComparable
        Protected m_Box As OnBox
        Protected m_Parent As PixelGrid
        Protected m_i As Integer
        Protected m_j As Integer
        ''' <summary>
        ''' Every pixel starts white until something assigns Colour.
        ''' </summary>
        Protected m_Colour As New OnColor(255, 255, 255)

        Public Sub New(ByVal nParent As PixelGrid, ByVal nI As Integer, ByVal nJ As Integer)
            m_Parent = nParent
            m_i = nI
            m_j = nJ
            RecomputeBox()
        End Sub

        ''' <summary>
        ''' Uses the given box as is and skips RecomputeBox, so the box need not match I,J.
        ''' </summary>
        Public Sub New(ByVal nParent As PixelGrid, ByVal nI As Integer, ByVal nJ As Integer, ByVal nBox As OnBox)
            m_Parent = nParent
            m_i = nI
            m_j = nJ
            m_Box = nBox
        End Sub

        Public Property Parent() As PixelGrid
            Get
                Return m_Parent
            End Get
            Set(ByVal value As PixelGrid)
                m_Parent = value
            End Set
        End Property

        Public Property I() As Integer
            Get
                Return m_i
            End Get
            Set(ByVal value As Integer)
                m_i = value
            End Set
        End Property

        Public Property J() As Integer
            Get
                Return m_j
            End Get
            Set(ByVal value As Integer)
                m_j = value
            End Set
        End Property

        Public Property Colour() As OnColor
            Get
                Return m_Colour
            End Get
            Set(ByVal value As OnColor)
                m_Colour = value
            End Set
        End Property

        ''' <summary>
        ''' Turns I,J into fractions of the grid and maps them through PointAt onto the parent's
        ''' bounding box, at z 0. Example: with I_Count 10 and I = 3, u runs from 0.3 to 0.4. The
        ''' parent and its counts must be set first.
        ''' </summary>
        Public Sub RecomputeBox()
            Dim dTempX_min As Double = Me.I / m_Parent.I_Count
            Dim dTempX_max As Double
            Dim dTempY_min As Double = Me.J / m_Parent.J_Count
            Dim dTempY_max As Double

            dTempX_max = (Me.I + 1) / m_Parent.I_Count


            dTempY_max = (Me.J + 1) / m_Parent.J_Count

            m_Box = New OnBox(m_Parent.PointAt(dTempX_min, dTempY_min), m_Parent.PointAt(dTempX_max, dTempY_max))

        End Sub

        ''' <summary>
        ''' The outline is always added; the text dot showing the count is added only for occupied
        ''' pixels when asked.
        ''' </summary>
        Public Sub InsertIntoRhino(ByVal bIncludeTextDot As Boolean)
            Dim plBoundary As OnPolyline = Me.Boundary

            RhUtil.RhinoApp().ActiveDoc().AddCurveObject(plBoundary)

            If Me.Count = 0 Then Exit Sub

            If bIncludeTextDot Then
                Dim cTextDot As New OnTextDot
                cTextDot.SetPoint(Me.Box.Center)
                cTextDot.SetTextString(Me.Count.ToString())
                Dim cRhGeom As New MRhinoTextDot
                cRhGeom.SetDot(cTextDot)

                RhUtil.RhinoApp().ActiveDoc().AddObject(cRhGeom, False, False)
            End If


        End Sub
        Public Property Box() As OnBox
            Get
                Return m_Box
            End Get
            Set(ByVal value As OnBox)
                m_Box = value
            End Set
        End Property

        ''' <summary>
        ''' Closed outline of five points, the first repeated at the end. The two middle corners get
        ''' z 0, while the min and max corners keep their own z.
        ''' </summary>
        Public Function Boundary() As OnPolyline
            Dim plBoundary As OnPolyline

            With Me.Box
                plBoundary = New OnPolyline
                plBoundary.Append(New On3dPoint(.m_min))
                plBoundary.Append(New On3dPoint(.m_max.x, .m_min.y, 0))
                plBoundary.Append(New On3dPoint(.m_max))
                plBoundary.Append(New On3dPoint(.m_min.x, .m_max.y, 0))
                plBoundary.Append(New On3dPoint(.m_min))
            End With

            Return plBoundary
        End Function

        ''' <summary>
        ''' Orders pixels by I, then by J within the same I.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim px As Pixel = CType(obj, Pixel)
            If Me.I = px.I Then
                Return Me.J.CompareTo(px.J)
            Else
                Return Me.I.CompareTo(px.I)
            End If
        End Function

        ''' <summary>
        ''' Compares squared XY distance from the box centre with the squared radius, so no square
        ''' root is needed. A point exactly on the radius counts as within, and z is ignored.
        ''' </summary>
        Public Function IsWithinRange(ByVal cX As Double, ByVal cY As Double, ByVal R_Squared As Double) As Boolean
            Dim iSquaredDistanceToPoint As Double
            Dim dX As Double = Me.Box.Center.x - cX
            Dim dY As Double = Me.Box.Center.y - cY
            iSquaredDistanceToPoint = (dX * dX) + (dY * dY)

            'If <= range...
            Return iSquaredDistanceToPoint <= R_Squared

        End Function
    End Class


    Public Class PixelGrid
        Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of Pixel)

        ''' <summary>
        ''' Cells indexed (i, j). The same Pixel objects are also added to the base collection,
        ''' which For Each walks.
        ''' </summary>
        Protected m_Grid(,) As Pixel
        Protected m_I_Count As Integer
        Protected m_J_Count As Integer

        ''' <summary>
        ''' Defaults to a 10 by 10 grid with an OccupancyPainter.
        ''' </summary>
        Public Sub New(ByVal vServer As Components.VertexServer, Optional ByVal nI_Count As Integer = 10, Optional ByVal nJ_Count As Integer = 10)
            MyBase.New(vServer)
            m_I_Count = nI_Count
            m_J_Count = nJ_Count
            Me.Painter = New OccupancyPainter
        End Sub

        ''' <summary>
        ''' When set, Internal_Process keeps I_Count and derives J_Count from the box proportions.
        ''' </summary>
        Protected m_SquareGrid As Boolean = False
        Public Property SquareGrid() As Boolean
            Get
                Return m_SquareGrid
            End Get
            Set(ByVal value As Boolean)
                m_SquareGrid = value
            End Set
        End Property

        ''' <summary>
        ''' Product of the counts, which can differ from the number of stored pixels until the next
        ''' processing.
        ''' </summary>
        Public ReadOnly Property PixelCount() As Integer
            Get
                Return I_Count * J_Count
            End Get
        End Property

        ''' <summary>
        ''' Changing a count does not rebuild m_Grid; the change takes effect the next time the grid
        ''' is processed.
        ''' </summary>
        Public Property I_Count() As Integer
            Get
                Return m_I_Count
            End Get
            Set(ByVal value As Integer)
                m_I_Count = value
            End Set
        End Property

        Public Property J_Count() As Integer
            Get
                Return m_J_Count
            End Get
            Set(ByVal value As Integer)
                m_J_Count = value
            End Set
        End Property

        Public Function IsValidCoordinate(ByVal i As Integer, ByVal j As Integer) As Boolean
            If i < 0 Or i >= Me.I_Count Then Return False
            If j < 0 Or j >= Me.J_Count Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Indexer: out-of-range reads return Nothing and out-of-range writes are ignored.
        ''' </summary>
        Default Public Property Pixel(ByVal i As Integer, ByVal j As Integer) As Pixel
            Get
                If Not IsValidCoordinate(i, j) Then Return Nothing
                Return m_Grid(i, j)
            End Get
            Set(ByVal value As Pixel)
                If Not IsValidCoordinate(i, j) Then Exit Property
                m_Grid(i, j) = value
            End Set
        End Property

        ''' <summary>
        ''' Once the mesh is cached, its box is returned; otherwise the base value.
        ''' </summary>
        Public Overrides ReadOnly Property BoundingBox() As OnBox
            Get
                If cache_MeshManifestation.IsCache Then
                    Return New OnBox(cache_MeshManifestation.Cache.BoundingBox())
                Else
                    Return MyBase.BoundingBox
                End If
            End Get
        End Property

        ''' <summary>
        ''' Falls back to the vertex server's UVW box when there is no mesh yet.
        ''' </summary>
        Protected Overrides Function ComputeBoundingbox() As OnBox
            If cache_MeshManifestation.IsCache Then
                Return New OnBox(cache_MeshManifestation.Cache.BoundingBox())
            Else
                Return VertexServer.UVWBoundingBox
            End If

        End Function

        ''' <summary>
        ''' Reserves one face and four vertices per pixel. It emits a quad only for occupied pixels,
        ''' in box-corner order from min, counter-clockwise. It then passes the flat mesh to the
        ''' vertex server's guide Unproject.
        ''' </summary>
        Protected Overrides Function ComputeMeshManifestation() As OnMesh
            Dim cMesh As New OnMesh(Me.Count, Me.Count * 4, False, False)
            Dim iVertex As Integer = -1
            Dim iFace As Integer = -1
            'Compute grid
            For Each pCell As Pixel In Me
                If pCell.Count = 0 Then Continue For
                ' Colours are appended in vertex order, so colour k belongs to vertex k.
                cMesh.m_C.Append(pCell.Colour) '0
                cMesh.m_C.Append(pCell.Colour) '1
                cMesh.m_C.Append(pCell.Colour) '2
                cMesh.m_C.Append(pCell.Colour) '3
                iVertex += 1
                ' Corners are narrowed to Single and placed at z 0.
                cMesh.SetVertex(iVertex, New On3fPoint(Convert.ToSingle(pCell.Box.m_min.x), Convert.ToSingle(pCell.Box.m_min.y), 0))
                iVertex += 1
                cMesh.SetVertex(iVertex, New On3fPoint(Convert.ToSingle(pCell.Box.m_max.x), Convert.ToSingle(pCell.Box.m_min.y), 0))
                iVertex += 1
                cMesh.SetVertex(iVertex, New On3fPoint(Convert.ToSingle(pCell.Box.m_max.x), Convert.ToSingle(pCell.Box.m_max.y), 0))
                iVertex += 1
                cMesh.SetVertex(iVertex, New On3fPoint(Convert.ToSingle(pCell.Box.m_min.x), Convert.ToSingle(pCell.Box.m_max.y), 0))
                iFace += 1
                ' Uses the four vertices just set. Example: the second occupied pixel gives
                ' vertices 4 to 7 and face 1.
                cMesh.SetQuad(iFace, iVertex - 3, iVertex - 2, iVertex - 1, iVertex - 0)
            Next

            Me.VertexServer.Guide.Unproject(cMesh)

            Return cMesh
        End Function

        ''' <summary>
        ''' Measured on the first pixel, since RecomputeBox splits the box evenly; it needs at least
        ''' one pixel.
        ''' </summary>
        Public ReadOnly Property CellWidth() As Double
            Get
                Return Me.FirstItem.Box.m_max.x - Me.FirstItem.Box.m_min.x
            End Get
        End Property


        Public ReadOnly Property CellHeight() As Double
            Get
                Return Me.FirstItem.Box.m_max.y - Me.FirstItem.Box.m_min.y
            End Get
        End Property

        Public Sub AppendCellsToRhDoc(Optional ByVal IncludeTextDots As Boolean = True)
            For Each px As Pixel In Me
                px.InsertIntoRhino(IncludeTextDots)
            Next
        End Sub

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Represents a two-dimensional grid of rectangles"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "PixelGrid"
            End Get
        End Property


        ''' <summary>
        ''' Normalises x within the UVW box, scales by I_Count, floors and clamps. Example: box x
        ''' 0..10 with I_Count 10 sends x = 3.7 to 3. x = 10 gives 10, clamped to 9, and x below the
        ''' minimum gives a negative index, clamped to 0.
        ''' </summary>
        Public Function MapX(ByVal x As Double) As Integer
            'Find the U parameter
            Dim dPercentage As Double = (x - Me.VertexServer.UVWBoundingBox.m_min.x) / (Me.VertexServer.UVWBoundingBox.m_max.x - Me.VertexServer.UVWBoundingBox.m_min.x)

            'Find the index
            dPercentage *= Me.I_Count
            Dim iIndex As Integer = Convert.ToInt32(System.Math.Floor(dPercentage))

            'Clamp
            iIndex = System.Math.Max(iIndex, 0)
            iIndex = System.Math.Min(iIndex, Me.I_Count - 1)

            Return iIndex

        End Function

        ''' <summary>
        ''' Same as MapX on y with J_Count, so every point lands in some row.
        ''' </summary>
        Public Function MapY(ByVal y As Double) As Integer
            'Find the V parameter
            Dim dPercentage As Double = (y - Me.VertexServer.UVWBoundingBox.m_min.y) / (Me.VertexServer.UVWBoundingBox.m_max.y - Me.VertexServer.UVWBoundingBox.m_min.y)

            'Find the index
            dPercentage *= Me.J_Count
            Dim iIndex As Integer = Convert.ToInt32(System.Math.Floor(dPercentage))

            'Clamp
            iIndex = System.Math.Max(iIndex, 0)
            iIndex = System.Math.Min(iIndex, Me.J_Count - 1)

            Return iIndex

        End Function

        ''' <summary>
        ''' u,v are fractions of the bounding box and z is always 0. Example: u 0.5, v 0 gives the
        ''' middle of the bottom edge.
        ''' </summary>
        Public Function PointAt(ByVal u As Double, ByVal v As Double) As On3dPoint
            Dim cBBox As OnBoundingBox = Me.BoundingBox

            Return New On3dPoint(cBBox.m_min.x + (u * (cBBox.m_max.x - cBBox.m_min.x)), cBBox.m_min.y + (v * (cBBox.m_max.y - cBBox.m_min.y)), 0)
        End Function

        ''' <summary>
        ''' Scans all pixels and keeps occupied ones whose centre lies within SearchRadius. Given
        ''' OmitRadius, it also drops those within it, leaving the ring omit &lt; d &lt;= search.
        ''' The NaN default means nothing is omitted.
        ''' </summary>
        Public Function FindPixels(ByVal x As Double, ByVal y As Double, ByVal SearchRadius As Double, Optional ByVal OmitRadius As Double = Double.NaN) As SmartArray(Of Pixel)
            Dim iPixels As New SmartArray(Of Pixel)
            Dim iSquaredSearchRadius As Double = System.Math.Pow(SearchRadius, 2)
            Dim iSquaredOmitRadius As Double

            If Not Double.IsNaN(OmitRadius) Then
                iSquaredOmitRadius = System.Math.Pow(OmitRadius, 2)

                'Search for and omit
                For Each px As Pixel In Me
                    'Only process elements with one or more points in them
                    If px.Count > 0 Then
                        If px.IsWithinRange(x, y, iSquaredSearchRadius) AndAlso Not px.IsWithinRange(x, y, iSquaredOmitRadius) Then iPixels.Add(px)
                    End If
                Next

            Else
                'Search only
                For Each px As Pixel In Me
                    If px.Count > 0 Then
                        If px.IsWithinRange(x, y, iSquaredSearchRadius) Then iPixels.Add(px)
                    End If
                Next
            End If

            Return iPixels
        End Function

        ''' <summary>
        ''' The pixel and the occupied pixels around it out to the first ring, so that the local
        ''' group and the rings of GetRemoteGroup leave no gap between them.
        ''' </summary>
        Public Function GetLocalGroup(ByVal px As Pixel) As SmartArray(Of Pixel)
            Return FindPixels(px.Box.Center.x, px.Box.Center.y, ClusterLevelRadius(1))
        End Function

        ''' <summary>
        ''' The occupied pixels of ring n around the pixel: out to ClusterLevelRadius(n), beyond
        ''' ClusterLevelRadius(n - 1).
        ''' </summary>
        Public Function GetRemoteGroup(ByVal px As Pixel, ByVal n As Integer) As SmartArray(Of Pixel)
            Return FindPixels(px.Box.Center.x, px.Box.Center.y, ClusterLevelRadius(n), ClusterLevelRadius(n - 1))
        End Function

        ''' <summary>
        ''' Level k reaches k + 1 cell widths. Example: width 1 gives a local group out to 2, ring 2
        ''' from 2 to 3, and ring 1 from 1 to 2.
        ''' </summary>
        Public ReadOnly Property ClusterLevelRadius(ByVal iLevel As Integer) As Double
            Get
                Return CellWidth * (iLevel + 1)
            End Get
        End Property

        ''' <summary>
        ''' Offers the painter types derived from AbstractPixelGridPainter, defaulting to the
        ''' current one. On cancel or declined settings the old painter stays.
        ''' </summary>
        Public Overrides Function PromptForPainter() As Boolean
            Dim cObject As Object = Me.VertexServer.PromptForInstanceObject(GetType(AbstractPixelGridPainter), "Select a pixelgrid shader", Painter.Name)
            If cObject Is Nothing Then Return False

            Dim cPainter As AbstractPixelGridPainter = CType(cObject, AbstractPixelGridPainter)

            If Not cPainter.PromptForSettings(Me) Then Return False

            Me.Painter = cPainter
            Me.Painter.Paint(Me, Nothing)
            ' Caches are cleared after painting so the next mesh picks up the new pixel colours.
            DestroyCaches()
            Return True


        End Function

        ''' <summary>
        ''' Accepts a bare number and shows the current counts and painter name as options.
        ''' </summary>
        Public Overrides Sub Participate(ByVal iGetter As MRhinoGet)

            iGetter.AcceptNumber(True)
            iGetter.AddCommandOption(New MRhinoCommandOptionName("XCount"), Me.I_Count)
            iGetter.AddCommandOption(New MRhinoCommandOptionName("YCount"), Me.J_Count)
            iGetter.AddCommandOption(New MRhinoCommandOptionName("Shader"), New MRhinoCommandOptionValue(Me.Painter.Name))
        End Sub

        ''' <summary>
        ''' A number above 2 sets both counts. Convert.ToInt32 rounds half to even, so 3.5 gives 4
        ''' and 4.5 gives 4.
        ''' </summary>
        Public Overrides Function RespondToNumber(ByVal iNumber As Double) As Boolean
            If iNumber <= 2 Then Return False

            Me.I_Count = Convert.ToInt32(iNumber)
            Me.J_Count = Convert.ToInt32(iNumber)

            Return True
        End Function

        ''' <summary>
        ''' Returns True only when a count was changed. Shader returns False even after a new
        ''' painter is set.
        ''' </summary>
        Public Overrides Function RespondToOption(ByVal iGetter As MRhinoGet) As Boolean
            Select Case iGetter.Option().m_english_option_name
                Case "XCount"
                    Dim iCount As Integer = I_Count
                    If RhUtil.RhinoGetInteger("Number of cells in x-direction", True, iCount, 2) = IRhinoCommand.result.success Then
                        I_Count = iCount
                        Return True
                    End If
                    Return False
                Case "YCount"
                    Dim iCount As Integer = J_Count
                    If RhUtil.RhinoGetInteger("Number of cells in y-direction", True, iCount, 2) = IRhinoCommand.result.success Then
                        J_Count = iCount
                        Return True
                    End If
                    Return False
                Case "Shader"
                    PromptForPainter()
                    Return False
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Adds the mesh as a single document object and reports one object added.
        ''' </summary>
        Public Overrides Function AddGeometryToRhino() As Integer

            Dim cAttr As MRhinoObjectAttributes = DefaultAttributes(Nothing)

            RhUtil.RhinoApp().ActiveDoc().AddMeshObject(Me.MeshManifestation, cAttr)
            Return 1

        End Function

        ''' <summary>
        ''' Prepare and Recover both clear caches, so box and mesh are recomputed from the rebuilt
        ''' pixels.
        ''' </summary>
        Protected Overrides Sub Prepare()
            DestroyCaches()
        End Sub

        Protected Overrides Function ProcessInstance() As IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of Pixel).Process
            Return New PixelGridProcess(Me)
        End Function

        Protected Overrides Sub Recover()
            DestroyCaches()
        End Sub

#Region "Process"

        ''' <summary>
        ''' Background step that rebuilds and fills the pixels of one grid.
        ''' </summary>
        Public Class PixelGridProcess
            Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of Pixel).Process
            Protected m_PixelGrid As PixelGrid

            Public Sub New(ByVal pGrid As PixelGrid)
                MyBase.New(pGrid.VertexServer, "PixelGrid")
                m_PixelGrid = pGrid
            End Sub

            ''' <summary>
            ''' Replaces the pixels with I_Count by J_Count new ones over the grid's box, puts each
            ''' vertex index into the pixel its U,V maps to, and paints. A square grid keeps I_Count
            ''' and sets J_Count so that the cells come out square.
            ''' </summary>
            Protected Overrides Sub Internal_Process()
                With m_PixelGrid
                    .Clear()
                    If .SquareGrid Then
                        Dim box As OnBox = .BoundingBox
                        ' Example: depth 5, width 10 and I_Count 10 give J_Count 5. The result is
                        ' never below 1.
                        .J_Count = System.Math.Max(1, Convert.ToInt32(box.Depth * .I_Count / box.Width))
                    End If
                    ' ReDim drops the old array; Clear above has already emptied the base
                    ' collection.
                    ReDim .m_Grid(.I_Count - 1, .J_Count - 1)
                    For i As Integer = 0 To .I_Count - 1
                        For j As Integer = 0 To .J_Count - 1
                            .m_Grid(i, j) = New Pixel(m_PixelGrid, i, j)
                            .Add(.m_Grid(i, j))
                        Next
                    Next
                    For v As Integer = 0 To VertexServer.Count - 1
                        ' Progress as a percentage of vertices placed.
                        m_Progress = 100 * v / VertexServer.Count
                        ' MapX and MapY clamp, so points beyond the box go to the border cells.
                        .m_Grid(.MapX(VertexServer(v).U), .MapY(VertexServer(v).V)).Add(v)
                    Next
                    ' Painting comes after filling, so the painter sees the final counts.
                    .Painter.Paint(m_PixelGrid, Nothing)
                End With
            End Sub


        End Class

#End Region

    End Class

End Namespace
