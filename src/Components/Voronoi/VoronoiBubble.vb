' Models one 3D Voronoi cell as a list of planar facets around a site point. A cell starts as the
' six faces of a box and is cut down by repeated SliceBubble calls. Each call clips the cell with
' the bisecting plane between the site and another point, then closes the cut with a new facet
' chained from the clipped edges. The finished facets can become a mesh, a joined polysurface or
' boundary polylines, or be written to and read from a binary stream. A cached box of all facet
' vertices serves the quick rejection test in SliceBubble, so it is dropped whenever facets
' change.
Imports PointConstruct.RhLib.Collections
Imports PointConstruct.RhLib.Caching
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports RMA.Rhino.RhUtil

Namespace Components.Voronoi
Public Class VoronoiBubble
    Inherits SmartArray(Of VoronoiBubbleFacet)
    Implements ICacheObjectImplementation, IComparable
#Region " Site point + foundations "
    Protected m_Site As On3dPoint
    ''' <summary>
    ''' Defaults to white and is not written by WriteTo3dvFile, so a bubble read from a stream keeps
    ''' this default.
    ''' </summary>
    Protected m_Colour As New OnColor(255, 255, 255)
#End Region
#Region " Constructors / Destructor / Disposal "
    ''' <summary>
    ''' Reads a record laid out by WriteTo3dvFile from the stream's current position; Success is
    ''' False if any part of it, including any facet, could not be read.
    ''' </summary>
    Public Sub New(ByVal iReader As System.IO.BinaryReader, ByRef Success As Boolean)
        Success = ReadFrom3dvFile(iReader)
    End Sub
    ''' <summary>
    ''' Starts the cell for nSite as the whole of nBox; slicing only removes space from it, so the
    ''' finished cell never reaches past this box.
    ''' </summary>
    Public Sub New(ByVal nSite As On3dPoint, ByVal nBox As OnBoundingBox)
        m_Site = nSite
        CreateInitialBoxBubble(nBox)
    End Sub
#End Region
#Region "Properties"
    Public Property Site() As On3dPoint
        Get
            Return m_Site
        End Get
        Set(value As On3dPoint)
            m_Site = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Clear drops any existing facets and the cached box, then the six quadrilateral faces of box
    ''' are added, each built from four of its eight corners.
    ''' </summary>
    Public Sub CreateInitialBoxBubble(ByVal box As OnBoundingBox)
        Clear()
        Dim corners As New On3dPointArray
        box.GetCorners(corners)
        '-bottom
        Add(New VoronoiBubbleFacet({corners(0), corners(2), corners(6), corners(4)}))
        '-top
        Add(New VoronoiBubbleFacet({corners(1), corners(5), corners(7), corners(3)}))

        '-front
        Add(New VoronoiBubbleFacet({corners(0), corners(1), corners(3), corners(2)}))
        '-back
        Add(New VoronoiBubbleFacet({corners(4), corners(5), corners(1), corners(0)}))

        '-left
        Add(New VoronoiBubbleFacet({corners(6), corners(7), corners(5), corners(4)}))
        '-right
        Add(New VoronoiBubbleFacet({corners(2), corners(3), corners(7), corners(6)}))


    End Sub
    ''' <summary>
    ''' Each facet builds its own mesh with the site's help and the parts are appended into one;
    ''' facets returning Nothing are skipped, so an empty bubble yields an empty mesh.
    ''' </summary>
    Public ReadOnly Property Mesh() As OnMesh
        Get
            Dim nMesh As New OnMesh
            Dim partMesh As OnMesh
            For Each facet As VoronoiBubbleFacet In Me
                partMesh = facet.Mesh(m_Site)
                If Not partMesh Is Nothing Then nMesh.Append(partMesh)
            Next
            Return nMesh
        End Get
    End Property
    Public ReadOnly Property BRep() As OnBrep
        Get
            ' Sized for every facet but filled only with facets that produced a face, packed from
            ' index 0; breps_valid_count holds the last filled index and starts at -1.
            Dim Breps(Count - 1) As OnBrep
            Dim breps_valid_count As Integer = -1
            Dim nBRep As OnBrep
            For i As Integer = 0 To Count - 1
                nBRep = Me(i).BRepFace()
                If Not nBRep Is Nothing Then
                    breps_valid_count += 1
                    Breps(breps_valid_count) = nBRep
                End If
            Next
            ' Trims the unused tail, e.g. 7 facets with 6 valid faces keep indices 0 to 5; with no
            ' valid face the array becomes empty before joining at 0.001 tolerance.
            ReDim Preserve Breps(breps_valid_count)
            Return RhinoJoinBreps(Breps, 0.001)
        End Get
    End Property
    ''' <summary>
    ''' Gives one polyline per facet, in facet order, without joining them.
    ''' </summary>
    Public Function Boundaries() As SimpleArray(Of OnPolyline)
        '-first we collect a simple array of segments
        Dim nPolylines As New SimpleArray(Of OnPolyline)
        For Each facet As VoronoiBubbleFacet In Me
            nPolylines.Add(facet.Boundary)
        Next

        Return nPolylines
    End Function
#Region "Low level i/o"
    Public Function WriteTo3dvFile(ByVal iWriter As IO.BinaryWriter) As Boolean
        ' Layout is an Int32 facet count, the site as three doubles, then each facet.
        ' ReadFrom3dvFile reads in exactly this order. The colour is not stored.
        iWriter.Write(Count)
        iWriter.Write(m_Site.x)
        iWriter.Write(m_Site.y)
        iWriter.Write(m_Site.z)

        For i As Integer = 0 To Count - 1
            If Not Me(i).WriteTo3dvFile(iWriter) Then Return False
        Next

        Return True
    End Function
    ''' <summary>
    ''' Facets are appended to whatever the bubble already holds. Any exception, such as reading
    ''' past the end of the stream, makes this return False, and facets read before the failure stay
    ''' in the list.
    ''' </summary>
    Public Function ReadFrom3dvFile(ByVal iReader As IO.BinaryReader) As Boolean
        Try
            Dim nCount As Integer = iReader.ReadInt32
            m_Site = New On3dPoint(iReader.ReadDouble, iReader.ReadDouble, iReader.ReadDouble)
            For i As Integer = 0 To nCount - 1
                Dim nFacet As New VoronoiBubbleFacet
                If Not nFacet.ReadFrom3dvFile(iReader) Then Return False

                Add(nFacet)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
#Region " ICacheObjectImplementation "

    ''' <summary>
    ''' Box cache built from ComputeBoundingBox; DestroyCaches discards the stored box so the next
    ''' read recomputes it from the current facets.
    ''' </summary>
    Protected cache_BBox As New CacheObject(Of OnBoundingBox)(AddressOf ComputeBoundingBox)

    Public Sub DestroyCaches() Implements ICacheObjectImplementation.DestroyCaches
        cache_BBox.DestroyCache()
    End Sub
    Public Overrides Sub Clear()
        MyBase.Clear()
        DestroyCaches()
    End Sub
    Protected Function ComputeBoundingBox() As OnBoundingBox
        Dim nPoints As New On3dPointArray
        For Each facet As VoronoiBubbleFacet In Me
            For Each vertex As VoronoiCell.VoronoiNetworkVertex In facet
                nPoints.Append(vertex)
            Next
        Next
        Return nPoints.BoundingBox
    End Function
    Public ReadOnly Property BoundingBox() As OnBoundingBox
        Get
            Return cache_BBox.Cache
        End Get
    End Property
#End Region
#Region "Operations"
    ''' <summary>
    ''' Largest distance from the site to any facet vertex; with no vertices the result is
    ''' Double.MinValue.
    ''' </summary>
    Public Function SpanningRadius() As Double
        Dim nMaxRadius As Double = Double.MinValue
        For Each facet As VoronoiBubbleFacet In Me
            For Each vertex As VoronoiCell.VoronoiNetworkVertex In facet
                nMaxRadius = Math.Max(nMaxRadius, Site.DistanceTo(vertex))
            Next
        Next

        Return nMaxRadius
    End Function
    ''' <summary>
    ''' Cuts away the part of the cell nearer to iOther than to the site and returns True once a
    ''' closing facet is added. It returns False when the plane cannot reach the cell or too few cut
    ''' edges form; in the second case facets may already have been dropped or clipped.
    ''' </summary>
    Public Function SliceBubble(ByVal iOther As On3dPoint) As Boolean
        '-first a sanity check, will iOther actually affect this bubble??
        Dim bBox As OnBoundingBox = Me.BoundingBox
        Dim BBoxCorners As New On3dPointArray
        bBox.GetCorners(BBoxCorners)
        Dim IsReachable As Boolean = False
        ' Points at least as near the site as iOther form a half-space, which is convex. If all
        ' eight corners lie strictly inside it, the whole cell does and the plane cannot cut it;
        ' one corner on iOther's side or on the bisector is enough to go on.
        For i As Integer = 0 To BBoxCorners.Count - 1
            If BBoxCorners(i).DistanceTo(iOther) <= BBoxCorners(i).DistanceTo(m_Site) Then
                IsReachable = True
                Exit For
            End If
        Next
        If IsReachable = False Then Return False

        Dim nPlane As OnPlane = ConstructCuttingPlane(iOther)
        Dim nSegments As New SimpleArray(Of OnLine)
        Dim ModificationMade As Boolean = False
        For i As Integer = 0 To Me.Count - 1
            Dim nFacet As VoronoiBubbleFacet = Me(i)
            Select Case nFacet.PlaneFacetIntersectionType(nPlane)
                Case VoronoiBubbleFacet.PlaneIntersection.Above
                    'no modification to the facet
                Case VoronoiBubbleFacet.PlaneIntersection.Below
                    ' Entries are nulled rather than removed so the indices of the remaining
                    ' facets stay valid during the loop; RemoveNulls compacts the list afterwards.
                    Me(i) = Nothing
                    ModificationMade = True
                    DestroyCaches()
                Case VoronoiBubbleFacet.PlaneIntersection.Intersect
                    ' The facet is clipped in place, and the cut edge it returns is kept for the
                    ' closing facet.
                    Dim nSegment As OnLine = Me(i).SliceCell(nPlane)
                    If Not nSegment Is Nothing Then nSegments.Add(nSegment)
                    DestroyCaches()
                Case Else
            End Select
        Next

        If ModificationMade Then RemoveNulls()

        Dim nFace As VoronoiBubbleFacet
        nFace = CreateBestGuessNGon(nSegments)
        If nFace Is Nothing Then
            Return False
        Else
            Add(nFace)
            Return True
        End If
    End Function
    '-New function for generating an N-gon code by matching points
    Protected Function CreateBestGuessNGon(ByVal nSegments As SimpleArray(Of OnLine)) As VoronoiBubbleFacet
        ' A polygon needs at least two edges; fewer gives Nothing, and SliceBubble then returns
        ' False.
        If nSegments Is Nothing Then Return Nothing
        If nSegments.Count < 2 Then Return Nothing
        Dim ToleranceDistance As Double = 0.00001
        Dim NewFace As New VoronoiBubbleFacet

        NewFace.Add(nSegments.FirstItem.from)
        NewFace.Add(nSegments.FirstItem.to)
        nSegments.RemoveAt(0)

        Dim Searching As Boolean = True
        While Searching
            If nSegments.Count = 0 Then Exit While
            ' Each pass looks for a segment touching either end of the chain within
            ' ToleranceDistance. On a match, the segment's other endpoint joins the chain, the
            ' segment is removed, and Continue While restarts the scan from index 0. A pass with
            ' no match ends the search, and any unmatched segments go unused.
            For i As Integer = 0 To nSegments.Count - 1
                If Math.Abs(nSegments(i).from.DistanceTo(NewFace.LastItem)) < ToleranceDistance Then
                    NewFace.Add(nSegments(i).to)
                    nSegments.RemoveAt(i)
                    Continue While
                End If
                If Math.Abs(nSegments(i).to.DistanceTo(NewFace.LastItem)) < ToleranceDistance Then
                    NewFace.Add(nSegments(i).from)
                    nSegments.RemoveAt(i)
                    Continue While
                End If
                If Math.Abs(nSegments(i).from.DistanceTo(NewFace.FirstItem)) < ToleranceDistance Then
                    NewFace.Add(nSegments(i).to, 0)
                    nSegments.RemoveAt(i)
                    Continue While
                End If
                If Math.Abs(nSegments(i).to.DistanceTo(NewFace.FirstItem)) < ToleranceDistance Then
                    NewFace.Add(nSegments(i).from, 0)
                    nSegments.RemoveAt(i)
                    Continue While
                End If
                If nSegments.Count = 1 Then Exit While
            Next
            Exit While
        End While

        ' A closed loop ends on its starting point, so that duplicate is dropped: segments A-B,
        ' B-C and C-A chain to A, B, C, A, and the face keeps A, B, C.
        If NewFace.FirstItem.DistanceTo(NewFace.LastItem) < ToleranceDistance Then
            NewFace.Count -= 1
        End If

        Return NewFace
    End Function
    ''' <summary>
    ''' The normal is half of Site minus iOther, so it points toward the site, and iOther plus that
    ''' normal is the midpoint. For example, site (0,0,0) and iOther (2,0,0) give normal (-1,0,0)
    ''' through (1,0,0).
    ''' </summary>
    Protected Function ConstructCuttingPlane(ByVal iOther As On3dPoint) As OnPlane
        Dim nNormal As On3dVector = Site - iOther
        nNormal *= 0.5
        Return New OnPlane(iOther + nNormal, nNormal)
    End Function
    ''' <summary>
    ''' Orders bubbles by facet count; obj must be a VoronoiBubble or the cast throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As System.Object) As Integer Implements IComparable.CompareTo
        Dim nOther As VoronoiBubble = CType(obj, VoronoiBubble)
        Return Count.CompareTo(nOther.Count)
    End Function
#End Region
End Class
End Namespace
