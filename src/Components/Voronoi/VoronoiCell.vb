Imports PointConstruct.Components.Guides
Imports System.Windows.Forms.Application
Imports PointConstruct.RhLib.Caching

Imports RMA.OpenNURBS
Imports PointConstruct.RhLib.Collections

Namespace Components.Voronoi
	''' <summary>
	''' VoronoiCell represents a polygon in a Voronoi Diagram.  The list of vertices in the polygon itself
	'''  constitues the class.
	''' </summary>
	''' <remarks>1/31/2008: This class is NOT done.  It may never be.  It was put on ice because Rhino/PIT is sufficient
	'''at the moment.
	''' </remarks>
	Public Class VoronoiCell
		Inherits SmartArray(Of VoronoiNetworkVertex)
		Implements IComparable
		Implements PointConstruct.RhLib.Caching.ICacheObjectImplementation
		'This guy represents a vortice of the polygon.
		'x and y are stored in ctype(On3dPoint).x and .y
		Public Class VoronoiNetworkVertex
			Inherits On3dPoint
			Implements IComparable



			Sub New(ByVal nCoordinate As IOn3dPoint, Optional ByVal nNew As Boolean = False)
				MyBase.New(nCoordinate)
				m_New = nNew
			End Sub

			Sub New(ByVal x As Double, ByVal y As Double, Optional ByVal nNew As Boolean = False)
				MyBase.New(x, y, 0)
				m_New = nNew
			End Sub

			Protected m_New As Boolean = False
			Public Property IsNew() As Boolean
				Get
					Return m_New
				End Get
				Set(ByVal nNew As Boolean)
					m_New = nNew
				End Set
			End Property

			Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
				Dim m As IOn3dPoint = DirectCast(obj, IOn3dPoint)
				' Only x is compared, so two vertices with the same x and different y compare as
				' equal.
				Return MyBase.x.CompareTo(m.x)
			End Function
		End Class

		Protected cache_SimpleBoundary As New CacheObject(Of OnPolyline)(AddressOf CreateSimplifiedPolyline)
		Protected m_Origin As On3dPoint
		Protected boxtag As Boolean = False
		Protected m_Colour As New OnColor(255, 255, 255)


		''' <summary>
		''' The cell starts as the box rectangle, with corners in the order (min,min), (max,min),
		''' (max,max), (min,max).
		''' </summary>
		Sub New(ByVal nOrigin As IOn3dPoint, ByVal BBox As OnBoundingBox)
			m_Origin = New On3dPoint(nOrigin)
			Me.Capacity = 4
			MyBase.Add(New VoronoiNetworkVertex(BBox.m_min.x, BBox.m_min.y))
			MyBase.Add(New VoronoiNetworkVertex(BBox.m_max.x, BBox.m_min.y))
			MyBase.Add(New VoronoiNetworkVertex(BBox.m_max.x, BBox.m_max.y))
			MyBase.Add(New VoronoiNetworkVertex(BBox.m_min.x, BBox.m_max.y))
			' Make a rectangle of the minimum bounding box of the site
		End Sub

		Public Sub ComputeBoxTag(ByVal box As OnBoundingBox)
			'Renders the cell a boxcell.  Implies that the site was used
			'to light the original box and hence borders it.
			' Currently doen not support not long box cells that don't coincide to 2 vertices in the cell it self.
			For i As Integer = 0 To MyBase.Count - 1
				'Any corner point of the original box that happens to be a corner of this box makes it a box cell.
				If (MyBase.At(i).x = box.m_min.x OrElse MyBase.At(i).x = box.m_max.x OrElse MyBase.At(i).y = box.m_min.y OrElse MyBase.At(i).y = box.m_max.y) Then
					' The tag is only ever set, never cleared. A vertex with either coordinate
					' exactly equal to a box side marks the cell, using exact Double equality.
					boxtag = True
					Exit For
				End If
			Next
		End Sub

		ReadOnly Property IsBoxCell() As Boolean
			Get
				Return boxtag
			End Get
		End Property

		'Constraints added in 1.0 to assure robust ness of the program with faulty voronoi regions.
		'When a cell is incomplete, it is open at the point where it touches the bounding box.
		'We need to find the region that is closer to the origin of other than any other voronoi region.
		'If that region is completely engulfed by the bounding box, we want to close it off.
		Public Sub SliceCell(ByVal pOther As On3dPoint)
			'This method slices the cell with the preset guide at its origin. 
			'At the junction with OTHER, the cell should be perpendicular to 
			'the cut.  The minimum locus of points located closer to A rather
			' than OTHER are kept.

			'if normal is negative, going up slice up to going down
			'if normal positive, going down slice it to going up

			'Part 1: Find the slice line.
			Dim xm, ym, xp, yp As Double
			' The cut runs along the perpendicular bisector of the site and pOther. Only its
			' direction matters, because Intersect treats it as an infinite line.
			ConstructCuttingLine(pOther, xm, ym, xp, yp)

			' x now contain the x coordinates of this cutting vector
			'Part 2: Make the cut, find all vertices that intersect with the cutting line
			Dim nNormal As Integer = -1
			Dim Dclose As Double
			Dim nNext As Integer
			Dim nCuts As Integer = 0

			Dim nIsClosestNormal As Boolean
			Do
				nNormal += 1
				' Finds link after which cut is performed
				nNext = (nNormal + 1) Mod MyBase.Count
				' end of loop doesn't loop to next segment but to the first point
				'Find intersection point
				Dclose = Intersect(MyBase.At(nNormal).x, MyBase.At(nNormal).y, MyBase.At(nNext).x, MyBase.At(nNext).y, xm, ym, xp, yp)

				If (Dclose < 0.0R) Then
					'Means no intersection so no cuts are done.
					Continue Do
				End If
				'From here on Dclose>=0 meaning we have an intersection.
				nCuts += 1
				'This is just a counter for the number of cuts performed.
				If (Dclose = 0.0R) Then
					'Mark item as NEW
					MyBase.At(nNormal).IsNew = True
				Else
					' Dclose>0 so that means close is NOT a vertice but a point on a segment.
					'Find point at intersection in the original coordinate system
					Dim c As New VoronoiNetworkVertex(New On3dPoint(MyBase.At(nNormal).x + Dclose * (MyBase.At(nNext).x - MyBase.At(nNormal).x), MyBase.At(nNormal).y + Dclose * (MyBase.At(nNext).y - MyBase.At(nNormal).y), 0), True)

					' The new vertex goes straight after the edge start so the ring order is kept,
					' and stepping nNormal past it stops the next pass from testing the half-edge
					' it just created.
					MyBase.Add(c, nNormal + 1)
					' insert new point after normal and make sure we don't test it again
					nNormal += 1
				End If
				' A straight line crosses a convex polygon at most twice, so the scan stops after
				' the second cut.
				If (nCuts = 2) Then
					Exit Do
				End If
			Loop While nNormal < MyBase.Count - 1
			' With no cut the cell is left unchanged. With one cut only the new-vertex flags are
			' cleared, so no vertex is removed.
			If (nCuts = 0) Then
				Return
				' Nothing should change
			ElseIf (nCuts = 1) Then
				' Shouldn't really be possible except for rounding errors, deal with likely...
				For i As Integer = 0 To MyBase.Count - 1
					MyBase.At(i).IsNew = False
				Next
				Return
			End If
			' Part 3: Find out which patch is relevant
			Dim v1sqd As Double
			' variables for closest vertice determination
			Dim v2sqd As Double

			For i As Integer = 0 To MyBase.Count - 1
				If (MyBase.At(i).IsNew = False) Then
					'Find the first vertice that is not new.
					'Use this as a starting point to find as a first SEED the vertice closes to the opposite side.
					v1sqd = (MyBase.At(i).x - m_Origin.x) * (MyBase.At(i).x - m_Origin.x) + (MyBase.At(i).y - m_Origin.y) * (MyBase.At(i).y - m_Origin.y)
					v2sqd = (MyBase.At(i).x - pOther.x) * (MyBase.At(i).x - pOther.x) + (MyBase.At(i).y - pOther.y) * (MyBase.At(i).y - pOther.y)

					' The seed must be nearer the own site than the other site by more than
					' 0.00001 in squared distance, so vertices lying on the bisector are never
					' taken as seeds.
					If (v1sqd < v2sqd - 0.00001) Then
						' ok we have a seed, this needs to be closer than 0.00001.
						nNormal = i - 1
						' remember closest vertice
						' set nearest vertice as the preceding one to the 
						' equi-distant points
						Exit For
					End If
				End If

			Next



			' found the whole way round, all points new, if we have new points
			nIsClosestNormal = False
			' The walk starts on the seed, which is kept, so the state is off there, turns on at
			' the first new vertex and off at the second. Everything in between lies on the far
			' side and is removed.
			For i As Integer = 0 To MyBase.Count - 1			' now walk around, if we pass a new point it state changes
				nNormal += 1
				nNormal = nNormal Mod MyBase.Count
				If (MyBase.At(nNormal).IsNew) Then
					' reset new point
					MyBase.At(nNormal).IsNew = False

					' and toggle state
					nIsClosestNormal = Not (nIsClosestNormal)

				ElseIf (nIsClosestNormal) Then			' leave out the offending vertices
					' Slots are set to Nothing rather than removed so the indices used by this
					' walk stay valid until RemoveNulls compacts the list.
					MyBase.At(nNormal) = Nothing
					'---------------------------------------------------------------------'
					'---------------------------------------------------------------------'
					'----Handled right here at the moment by just deleting the piece of
					'----corner that runs over the edge.  A proper implentation should walk
					'----around the corner along the new tag up to the final cut and then
					'----not caring about the loss of the corner.
					'---------------------------------------------------------------------'
					'---------------------------------------------------------------------'
				End If
			Next
			' remove the deleted vertices.
			RemoveNulls()
		End Sub


		Public Property Site() As On3dPoint
			Get
				Return m_Origin
			End Get
			Set(ByVal value As On3dPoint)
				m_Origin = value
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

		ReadOnly Property BoundingBox() As OnBoundingBox
			Get
				' An empty cell has no box and returns Nothing. The box is always flat at z = 0.
				If (MyBase.Count = 0) Then
					Return Nothing
				End If
				Dim Xbox(), Ybox() As Double
				Xbox = New Double(1) {MyBase.At(0).x, MyBase.At(0).x}
				Ybox = New Double(1) {MyBase.At(0).y, MyBase.At(0).y}
				Dim i As Integer
				For i = 1 To MyBase.Count - 1
					Xbox(0) = Math.Min(Xbox(0), MyBase.At((i)).x)
					Xbox(1) = Math.Max(Xbox(1), MyBase.At((i)).x)
					Ybox(0) = Math.Min(Ybox(0), MyBase.At((i)).y)
					Ybox(1) = Math.Max(Ybox(1), MyBase.At((i)).y)
				Next i
				Return New OnBoundingBox(New On3dPoint(Xbox(0), Ybox(0), 0), New On3dPoint(Xbox(1), Ybox(1), 0))
			End Get
		End Property


		Private Sub ConstructCuttingLine(ByVal pOther As IOn3dPoint, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
			' given the 2 points origin and other return two points near its center line
			' that span the perpendicular bisection
			x1 = (pOther.x + m_Origin.x) / 2
			' point on perpendicular bisector
			y1 = (pOther.y + m_Origin.y) / 2
			' y now contains a point on the perpendicular bisection at infinity
			x2 = x1 - (pOther.y - m_Origin.y)
			' The second point is the midpoint plus the site-to-other vector turned 90 degrees.
			' For origin (0,0) and other (2,0) the points are (1,0) and (1,2), which is the line x
			' = 1.
			y2 = y1 + (pOther.x - m_Origin.x)
		End Sub

		'TIP TIP TIP-- DECISION-- Attention-- All the definitions work 
		'in this class are designed to work completely with the 2D plane
		' If the only objects that will serve as sites are Guides, then
		'why bother.  Can this be a contraint for the project.  Can we
		'only work in the 2D case.

		Public Shared Function Intersect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double) As Double
			' should return -t if the lines don't cross each other
			' interesting is at which the lines (p1,p2) and (p3,p4) 
			Dim d As Double
			d = (y4 - y3) * (x2 - x1) - (y2 - y1) * (x4 - x3)
			' denominator of the t fraction
			If (d = 0.0R) Then
				Return -1
			End If
			Dim n As Double
			n = (x4 - x3) * (y1 - y3) - (y4 - y3) * (x1 - x3)
			' numerator of the t fraction
			Dim t As Double
			' t is checked against the first segment only, so (p3,p4) acts as an infinite line. A
			' result of -1 also covers parallel lines, where d is zero.
			t = n / d
			' fraction of the intersection point found on the p1 p2 site
			If (t < 0.0R) Then
				Return -1
			End If
			' Excluding t = 1 means a vertex lying on the line is reported once, as t = 0 for the
			' edge that starts there, not a second time for the edge that ends there.
			If (t >= 1.0R) Then
				Return -1
			End If
			Return t
			' point inside segment -- return t, the crossing point is ( x1 + t * (x2-x1) ,   y1 + t * (y2 - y1)
			'this uses the coordinates of the original coordinate system for the position
			'of the cut.
		End Function


		Protected Function CreateSimplifiedPolyline() As OnPolyline
			' Fewer than two vertices cannot form a boundary. Nothing is returned, and
			' UnprojectBoundary passes it on as Nothing.
			If (MyBase.Count < 2) Then
				Return Nothing
			End If
			Dim rc As New OnPolyline(CastOnPolyline)
			Dim tolerance As Double = 0.000001
			rc.Clean(tolerance)
			Return rc
		End Function
		'Input-None
		'Output Onpolyline.clean temp flatten boundary.
		ReadOnly Property SimpleBoundary() As OnPolyline
			Get
				Return cache_SimpleBoundary.Cache
			End Get
		End Property

		Public ReadOnly Property CastBlob(Optional ByVal CollapsePercentage As Double = 0) As OnNurbsCurve
			Get
				Dim vs As New OnPolyline
				' start with vertice just to know contractor for arlist idems
				Dim i As Integer
				For i = 0 To MyBase.Count - 1
					vs.Append(New On3dPoint(Me(i)))
					' just clone elements
				Next
				If (CollapsePercentage > 0) Then
					' CollapsePercentage is a percentage of the polyline length. A value of 5 on a
					' length of 200 gives a clean tolerance of 10.
					vs.Clean(CollapsePercentage * 0.01 * vs.Length())
				End If
				Dim poly As OnNurbsCurve = New OnNurbsCurve
				Dim vertice As New SmartArray(Of VoronoiNetworkVertex)(vs.Count)
				For i = 0 To vs.Count - 1
					vertice.Add(New VoronoiNetworkVertex(vs(i), False))
				Next i
				vertice.Shrink()
				' shouldn't wast to much mem right here.
				poly.CreatePeriodicUniformNurbs(3, 4, DirectCast(vertice.LocalArray, IOn3dPoint()))
				Return poly
			End Get
		End Property

		ReadOnly Property CastOnCurve() As OnPolylineCurve
			Get
				Return New OnPolylineCurve(CastOnPolyline)
			End Get
		End Property


		Private cache_CastOnPolyline As OnPolyline
		ReadOnly Property CastOnPolyline() As OnPolyline
			Get
				' Built once and returned on later calls, until DestroyCaches.
				If (Not (cache_CastOnPolyline Is Nothing)) Then
					Return cache_CastOnPolyline
				End If

				cache_CastOnPolyline = New OnPolyline()
				Dim i As Integer
				For i = 0 To MyBase.Count - 1
					cache_CastOnPolyline.Append(New On3dPoint(Me(i)))
				Next i

				' close it off.
				cache_CastOnPolyline.Append(New On3dPoint(FirstItem))
				Return cache_CastOnPolyline
			End Get
		End Property

		'Arraylist of onlineObjects
		Private cache_LineSegments As System.Collections.ArrayList
		ReadOnly Property CastOnLineSegments() As ArrayList
			Get
				If (Not (cache_LineSegments Is Nothing)) Then
					Return cache_LineSegments
				End If
				cache_LineSegments = New ArrayList
				Dim i As Integer
				For i = 0 To MyBase.Count - 2
					cache_LineSegments.Add(New OnLine(Me(i), Me(i + 1)))
				Next
				' close loop
				cache_LineSegments.Add(New OnLine(LastItem, FirstItem))
				Return cache_LineSegments
			End Get
		End Property

        Public Function UnprojectBoundary(ByVal iGuide As Guides.AbstractGuide) As OnPolyline

            Dim rc As OnPolyline = SimpleBoundary
            If (rc Is Nothing) Then
                Return Nothing
            End If

            Dim aux As New OnPolyline
            For i As Integer = 0 To rc.Count - 1
                aux.Append(iGuide.Unproject(rc.Item(i)))
            Next
            Return aux
        End Function

		Protected Function Pt3D2Pt3F(ByVal pt As On3dPoint) As On3fPoint
			Return New On3fPoint(Convert.ToSingle(pt.x), Convert.ToSingle(pt.y), Convert.ToSingle(pt.z))
		End Function

		Public Sub AppendToMesh(ByVal iMesh As OnMesh)
			' Service to return a OnMesh of Faces containing the current cell geommetry

			' 1: Add Point for the centroid
			Dim k As Integer = iMesh.m_V.Count
			Dim guidePt As On3fPoint = Pt3D2Pt3F(Site)
			' The site is placed on z = 0 to match the flat boundary vertices.
			guidePt.z = 0
			iMesh.m_V.Append(guidePt)
			' One colour is appended for every vertex so that m_C stays index-aligned with m_V.
			iMesh.m_C.Append(Colour)
			' 2 Add Points for the boundary
			Dim i As Integer
			For i = 0 To MyBase.Count - 1
				iMesh.m_V.Append(Pt3D2Pt3F(Me(i)))
				iMesh.m_C.Append(Colour)
			Next

			' 4 Build faces
			Dim nFirstFace As Integer = iMesh.m_F.Count
			' Room for one triangle per boundary edge is reserved before SetTriangle writes into
			' those slots.
			iMesh.m_F.SetCount(iMesh.m_F.Count + MyBase.Count)

			' The faces form a fan from the site. For k = 10 and 4 boundary vertices the triangles
			' are (10,11,12), (10,12,13), (10,13,14), and the last wraps to (10,14,11).
			For i = 0 To MyBase.Count - 1
				Dim p0, p1, p2 As Integer
				' index of point
				p0 = k
				p1 = k + i + 1
				p2 = k + i + 2
				If (i = MyBase.Count - 1) Then p2 = k + 1
				iMesh.SetTriangle(nFirstFace + i, p0, p1, p2)
			Next
		End Sub

		ReadOnly Property RMA_Area() As Double
			Get
				Static cache_rma_Area As Double = System.Double.NaN
				If (Not Double.IsNaN(cache_rma_Area)) Then
					Return cache_rma_Area
				End If

				Dim mp As New OnMassProperties
				Dim crv As New OnPolylineCurve(SimpleBoundary)
				crv.AreaMassProperties(New On3dPoint(0, 0, 0), _
				   New On3dVector(0, 0, 1), mp, True, False, False, False, _
				   RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().AbsoluteTolerance(), 0.1)

				' Abs drops the sign, so the area does not depend on the winding direction.
				cache_rma_Area = Math.Abs(mp.Area())
				Return cache_rma_Area
			End Get
		End Property

		ReadOnly Property Area() As Double
			Get
				Static cache_Area As Double = System.Double.NaN
				If (Not Double.IsNaN(cache_Area)) Then
					Return cache_Area
				End If
				'These methods have seriously issues with accuracy of the area method. This is taken care of by the above implementation.
				Dim Ymin As Double = FirstItem.y
				Dim i As Integer
				For i = 1 To MyBase.Count - 1
					Ymin = Math.Min(Ymin, Me(i).y)
				Next
				' Ymin -1 is used as base to compute the area of each sub polygon located under
				' the cell.

				cache_Area = 0
				' Ymin - 1 sits below every vertex, so each strip height stays positive.
				For i = 0 To MyBase.Count - 2
					cache_Area += ComputeSegmentArea(Me(i).x, Me(i).y, Me(i + 1).x, Me(i + 1).y, Ymin - 1)
				Next
				cache_Area += ComputeSegmentArea(LastItem.x, LastItem.y, FirstItem.x, FirstItem.y, Ymin - 1)
				' Either winding gives the area.
				cache_Area = Math.Abs(cache_Area)
				Return cache_Area
			End Get
		End Property


		Private Function ComputeSegmentArea(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal Base As Double) As Double
			'Calculates the area underneath the selected segment: positive going from high to low x,
			'negative going from low to high, so the area under the far side of the cell cancels.
			Dim A, B As Double
			A = Math.Abs(x1 - x2) * Math.Abs(y1 - y2) * 0.5
			' The result is the triangle under the sloped part plus the strip down to Base. For
			' (0,2) to (4,0) with Base -1 that is 4 + 4 = 8.
			B = Math.Abs(x1 - x2) * (Math.Min(y1, y2) - Base)
			Return Math.Sign(x1 - x2) * (A + B)
		End Function

		ReadOnly Property Circumference() As Double
			Get
				Static cache_circumference As Double = Double.NaN
				If (Not Double.IsNaN(cache_circumference)) Then
					Return cache_circumference
				End If
				cache_circumference = 0
				For Each line As OnLine In CastOnLineSegments
					cache_circumference += line.Length
				Next
				Return cache_circumference
			End Get
		End Property

		ReadOnly Property LongestEdge() As Double
			Get
				Static cache_LongestEdge As Double = Double.NaN
				If (Not Double.IsNaN(cache_LongestEdge)) Then
					Return cache_LongestEdge
				End If
				' Starting at Double.MinValue means any edge length replaces the initial value.
				cache_LongestEdge = Double.MinValue
				For Each line As OnLine In CastOnLineSegments
					cache_LongestEdge = Math.Max(cache_LongestEdge, line.Length)
				Next
				Return cache_LongestEdge
			End Get
		End Property

		ReadOnly Property Projection_P_OntoBoundary() As On3dPoint
			Get
				Static cache_Projection_P_OntoBoundary As On3dPoint
				If (Not cache_Projection_P_OntoBoundary Is Nothing) Then Return cache_Projection_P_OntoBoundary
				Dim RC As ArrayList = CastOnLineSegments
				Dim dBase As Double = System.Double.MaxValue
				Dim d As Double
				Dim line As OnLine
				For Each line In RC
					d = line.DistanceTo(Me.m_Origin)
					' Strict less-than keeps the first edge when two are equally near.
					If (d < dBase) Then
						dBase = d
						cache_Projection_P_OntoBoundary = line.ClosestPointTo(Me.m_Origin)
					End If
				Next
				Return cache_Projection_P_OntoBoundary
			End Get
		End Property


		ReadOnly Property ShortestDistanceSiteToEdge() As Double
			Get
				Static DistanceSiteToEdge As Double = System.Double.NaN
				If (Not Double.IsNaN(DistanceSiteToEdge)) Then
					Return DistanceSiteToEdge
				End If
				DistanceSiteToEdge = Me.Site.DistanceTo(New On3dPoint(Projection_P_OntoBoundary))
				Return DistanceSiteToEdge
			End Get
		End Property

		Shared Function ComputeOrientXForm(ByVal vFrom As On3dVector, ByVal vTo As On3dVector) As OnXform
			vFrom.Unitize()
			Dim rc As OnXform
			' The planes use only the x and y of each unitized vector, so any z component is
			' ignored.
			Dim ofrom As New OnPlane(New On3dPoint(0, 0, 0), New On3dVector(vFrom.x, vFrom.y, 0), New On3dVector(-vFrom.y, vFrom.x, 0))
			vTo.Unitize()
			Dim oto As New OnPlane(New On3dPoint(0, 0, 0), New On3dVector(vTo.x, vTo.y, 0), New On3dVector(-vTo.y, vTo.x, 0))
			rc = New OnXform()
			rc.ChangeBasis(oto, ofrom)
			Return rc
		End Function

		' This code makes the Voronoicell (or some class derived from it)
		' sortable. Since it will inhereit from 3dpoint, which might only be a good reason for
		' sorting them along an axis -- but for now this will suffice to enable the 'remove duplicates' code
		' to run correctly.

		Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
			Dim m As VoronoiCell = DirectCast(obj, VoronoiCell)
			' Cells are ordered by the x of their site alone, so equal x counts as equal whatever
			' y is.
			Return m_Origin.x.CompareTo(m.m_Origin.x)
		End Function

		Public Sub DestroyCaches() Implements ICacheObjectImplementation.DestroyCaches
			' The outline, its segments and the simplified boundary are cleared here. The Static
			' values in the other properties are left as they are.
			cache_CastOnPolyline = Nothing
			cache_LineSegments = Nothing
			cache_SimpleBoundary.DestroyCache()
		End Sub
	End Class

End Namespace
