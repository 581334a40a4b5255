' Represents one Delaunay triangle as three corner indices into a vertex list, plus two cached
' geometric results. The circumcircle is computed in the constructors from 2D coordinates, either
' the x and y of an On3dPointArray or the U and V of a VertexServer, and answers point-in-circle
' and x-sweep tests. FaceProps is filled separately by ComputeProps from 3D XYZ distances. It
' supplies edge lengths, the longest and shortest edge, the area and the shape ratio that cullers
' read. Sides are numbered the same way throughout: 0 is A–B, 1 is B–C and 2 is C–A.
Imports System.Math
Imports RMA.Rhino
Imports RMA.OpenNURBS

Namespace Components.Delaunay
    Public Class Face : Implements IComparable : Implements ICopyReferenceType(Of Face)

#Region "Nested Structures"

        ''' <summary>
        ''' The values are distinct powers of two, so they can be combined as bit flags.
        ''' </summary>
        Public Enum FaceType As Integer
            Unknown = 0
            Interior = 1
            SingleExposed = 2
            DoubleExposed = 4
            TripleExposed = 8
        End Enum

        Public Class FaceProps : Implements ICopyReferenceType(Of FaceProps)

#Region "Members"
            ''' <summary>
            ''' NaN marks every measurement as not yet computed. Circumference and AverageEdgeLength
            ''' also read as NaN until ComputeProps runs.
            ''' </summary>
            Private m_Area As Double = Double.NaN
            Private m_Ratio As Double = Double.NaN
            Private m_Length() As Double = {Double.NaN, Double.NaN, Double.NaN}
            ''' <summary>
            ''' Stays -1 until ComputeProps picks an index, so EdgeLength with Longest or Shortest
            ''' needs ComputeProps to have run first.
            ''' </summary>
            Private m_LongestEdgeIndex As Integer = -1
            Private m_ShortestEdgeIndex As Integer = -1
#End Region

#Region "Code Properties"
            Public ReadOnly Property Area() As Double
                Get
                    Return m_Area
                End Get
            End Property
            Public ReadOnly Property Ratio() As Double
                Get
                    Return m_Ratio
                End Get
            End Property
            Public ReadOnly Property Circumference() As Double
                Get
                    Return m_Length(0) + m_Length(1) + m_Length(2)
                End Get
            End Property
            Public ReadOnly Property AverageEdgeLength() As Double
                Get
                    Return (m_Length(0) + m_Length(1) + m_Length(2)) / 3.0
                End Get
            End Property
            ''' <summary>
            ''' A, B and C read the stored side lengths directly, while Shortest and Longest go
            ''' through the stored indices. Any other value matches no case and returns 0.
            ''' </summary>
            Default Public ReadOnly Property EdgeLength(ByVal EdgeIndex As EdgeIndex) As Double
                Get
                    Select Case EdgeIndex
                        Case EdgeIndex.A
                            Return m_Length(0)
                        Case EdgeIndex.B
                            Return m_Length(1)
                        Case EdgeIndex.C
                            Return m_Length(2)
                        Case EdgeIndex.Longest
                            Return m_Length(LongestEdgeIndex)
                        Case EdgeIndex.Shortest
                            Return m_Length(ShortestEdgeIndex)
                    End Select
                End Get
            End Property
            Public Property LongestEdgeIndex() As Integer
                Get
                    Return m_LongestEdgeIndex
                End Get
                Set(ByVal value As Integer)
                    m_LongestEdgeIndex = value
                End Set
            End Property
            Public Property ShortestEdgeIndex() As Integer
                Get
                    Return m_ShortestEdgeIndex
                End Get
                Set(ByVal value As Integer)
                    m_ShortestEdgeIndex = value
                End Set
            End Property

            ''' <summary>
            ''' Shortest is 3 and Longest is set to 5, so the value 4 names no member.
            ''' </summary>
            Public Enum EdgeIndex
                A
                B
                C
                Shortest
                Longest = 5
            End Enum
#End Region

#Region "Methods"

            ''' <summary>
            ''' Lengths are measured between the corners' XYZ points in side order AB, BC, CA. Index
            ''' 0 here is therefore the same side that ContainsEdge reports as 0.
            ''' </summary>
            Public Sub ComputeProps(ByVal iFace As Face, ByVal vServer As VertexServer)
                m_Length(0) = vServer(iFace.A).Distance_xyz(vServer(iFace.B))
                m_Length(1) = vServer(iFace.B).Distance_xyz(vServer(iFace.C))
                m_Length(2) = vServer(iFace.C).Distance_xyz(vServer(iFace.A))

                ' An index wins only if it is strictly greater than both others; otherwise index 2
                ' is taken. An equilateral triangle therefore gets 2 as both its longest and its
                ' shortest index.
                If m_Length(0) > m_Length(1) AndAlso m_Length(0) > m_Length(2) Then
                    m_LongestEdgeIndex = 0
                ElseIf m_Length(1) > m_Length(0) AndAlso m_Length(1) > m_Length(2) Then
                    m_LongestEdgeIndex = 1
                Else
                    m_LongestEdgeIndex = 2
                End If

                If (m_Length(0) < m_Length(1) AndAlso m_Length(0) < m_Length(2)) Then
                    m_ShortestEdgeIndex = 0
                ElseIf (m_Length(1) < m_Length(0) AndAlso m_Length(1) < m_Length(2)) Then
                    m_ShortestEdgeIndex = 1
                Else
                    m_ShortestEdgeIndex = 2
                End If

                Dim hDistance As Double
                Dim hLine As OnLine
                Dim hPointP As On3dPoint

                ' Height is the distance from the corner opposite the longest side to that side's
                ' line. The ratio is the longest side over the height, and the area is half of
                ' base times height. Example: base 4 with the opposite corner 2 away gives ratio 2
                ' and area 4. An equilateral triangle of side 2 has height about 1.732 and ratio
                ' about 1.155, the lowest value any triangle can reach. Collinear corners give
                ' height 0 and an infinite ratio.
                Select Case m_LongestEdgeIndex
                    Case 0
                        hLine = New OnLine(vServer(iFace.A).XYZPoint, vServer(iFace.B).XYZPoint)
                        hPointP = vServer(iFace.C).XYZPoint
                        hDistance = hLine.DistanceTo(hPointP)
                        m_Ratio = m_Length(0) / hDistance
                        m_Area = (m_Length(0) * hDistance) * 0.5
                    Case 1
                        hLine = New OnLine(vServer(iFace.B).XYZPoint, vServer(iFace.C).XYZPoint)
                        hPointP = vServer(iFace.A).XYZPoint
                        hDistance = hLine.DistanceTo(hPointP)
                        m_Ratio = m_Length(1) / hDistance
                        m_Area = (m_Length(1) * hDistance) * 0.5
                    Case 2
                        hLine = New OnLine(vServer(iFace.C).XYZPoint, vServer(iFace.A).XYZPoint)
                        hPointP = vServer(iFace.B).XYZPoint
                        hDistance = hLine.DistanceTo(hPointP)
                        m_Ratio = m_Length(2) / hDistance
                        m_Area = (m_Length(2) * hDistance) * 0.5
                End Select
            End Sub

            ''' <summary>
            ''' Copies the scalars and allocates a new length array, so later changes to one
            ''' object's lengths do not reach the other.
            ''' </summary>
            Public Function CastCopy() As FaceProps Implements ICopyReferenceType(Of FaceProps).CastCopy
                Dim hProp As New FaceProps
                hProp.m_Area = m_Area
                hProp.m_Ratio = m_Ratio
                hProp.m_ShortestEdgeIndex = m_ShortestEdgeIndex
                hProp.m_LongestEdgeIndex = m_LongestEdgeIndex
                hProp.m_Length = New Double() {m_Length(0), m_Length(1), m_Length(2)}
                Return hProp
            End Function

#End Region

        End Class

#End Region

#Region "Members"
        ''' <summary>
        ''' Corner indices into the vertex list the face was built from; -1 means unset.
        ''' </summary>
        Protected m_A As Integer
        Protected m_B As Integer
        Protected m_C As Integer
        ''' <summary>
        ''' A plain flag that callers use to mark the face; CastCopy carries it over.
        ''' </summary>
        Protected m_Cull As Boolean
        ''' <summary>
        ''' Only the parameterless constructor creates this object. The other constructors leave it
        ''' Nothing until ComputeProps runs, which is why CastCopy tests it.
        ''' </summary>
        Protected m_Props As FaceProps
#End Region

#Region "Constructors"

        Public Sub New()
            m_A = -1 : m_B = -1 : m_C = -1
            m_Props = New FaceProps
            m_Cull = False
        End Sub

        ''' <summary>
        ''' Builds the circumcircle from the x and y of the three points; z is ignored.
        ''' </summary>
        Public Sub New(ByVal nA As Integer, ByVal nB As Integer, ByVal nC As Integer, ByVal iVList As RMA.OpenNURBS.On3dPointArray)
            m_A = nA : m_B = nB : m_C = nC : m_Cull = False
            ComputeCC({iVList(nA).x, iVList(nA).y}, {iVList(nB).x, iVList(nB).y}, {iVList(nC).x, iVList(nC).y})
        End Sub

        ''' <summary>
        ''' Works like the point-array constructor but takes the corners' U and V from the vertex
        ''' server.
        ''' </summary>
        Public Sub New(ByVal nA As Integer, ByVal nB As Integer, ByVal nC As Integer, ByVal iVList As VertexServer)
            m_A = nA : m_B = nB : m_C = nC : m_Cull = False
            ComputeCC(iVList)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' The circumcircle is copied rather than recomputed, so the copy needs no vertex list.
        ''' Props is deep-copied when present.
        ''' </summary>
        Public Function CastCopy() As Face Implements ICopyReferenceType(Of Face).CastCopy
            Dim hFace As New Face
            hFace.m_A = m_A : hFace.m_B = m_B : hFace.m_C = m_C : hFace.m_Cull = m_Cull
            hFace.CC_u = CC_u : hFace.CC_v = CC_v : hFace.CC_r = CC_r
            If m_Props IsNot Nothing Then hFace.m_Props = m_Props.CastCopy
            Return hFace
        End Function

        Public Property A() As Integer
            Get
                Return m_A
            End Get
            Set(ByVal value As Integer)
                m_A = value
            End Set
        End Property

        Public Property B() As Integer
            Get
                Return m_B
            End Get
            Set(ByVal value As Integer)
                m_B = value
            End Set
        End Property

        Public Property C() As Integer
            Get
                Return m_C
            End Get
            Set(ByVal value As Integer)
                m_C = value
            End Set
        End Property

        ''' <summary>
        ''' cN is the index of the last filled slot, not a count. When sFind is a corner, the array
        ''' grows by two and the other two corners are written after cN. Example: cList {7}, cN 0,
        ''' face (7,3,9) and sFind 7 give {7,3,9} with cN 2. A value that is not a corner returns
        ''' False and leaves cList and cN unchanged.
        ''' </summary>
        Public Function CompleteCornerList(ByVal sFind As Integer, ByRef cList() As Integer, ByRef cN As Integer) As Boolean
            If sFind = m_A Then
                ReDim Preserve cList(cN + 2)
                cList(cN + 1) = m_B : cList(cN + 2) = m_C
                cN += 2
            ElseIf sFind = m_B Then
                ReDim Preserve cList(cN + 2)
                cList(cN + 1) = m_A : cList(cN + 2) = m_C
                cN += 2
            ElseIf sFind = m_C Then
                ReDim Preserve cList(cN + 2)
                cList(cN + 1) = m_A : cList(cN + 2) = m_B
                cN += 2
            Else : Return False
            End If
            Return True
        End Function

        ' Returns the index of a given vertexIndex (0, 1 or 2) or -1 if not found
        Default Public ReadOnly Property Contains(ByVal CornerIndex As Integer) As Integer
            Get
                If m_A = CornerIndex Then Return 0
                If m_B = CornerIndex Then Return 1
                If m_C = CornerIndex Then Return 2
                Return -1
            End Get
        End Property

        Public ReadOnly Property ContainsEdge(ByVal iA As Integer, ByVal iB As Integer) As Integer
            Get
                ' And binds tighter than OrElse, so each branch accepts the side in either
                ' direction. The result uses the same side numbering as FaceProps.
                If iA = m_A And iB = m_B OrElse iA = m_B And iB = m_A Then : Return 0
                ElseIf iA = m_B And iB = m_C OrElse iA = m_C And iB = m_B Then : Return 1
                ElseIf iA = m_C And iB = m_A OrElse iA = m_A And iB = m_C Then : Return 2
                End If
                Return -1
            End Get
        End Property

        Public ReadOnly Property ContainsEdge(ByVal iEdge As Edge) As Integer
            Get
                Return ContainsEdge(iEdge.Father, iEdge.Mother)
            End Get
        End Property

        ''' <summary>
        ''' Returns the side index of the first server edge, in server order, that lies on this
        ''' face, or -1 when none does. The result does not say which server edge matched.
        ''' </summary>
        Public ReadOnly Property ContainsEdge(ByVal eServer As EdgeServer) As Integer
            Get
                Dim hTemp As Integer
                For i As Integer = 0 To eServer.Count - 1
                    hTemp = ContainsEdge(eServer(i))
                    If hTemp >= 0 Then Return hTemp
                Next
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Returns one flag per side (AB, BC, CA) that tells whether the server holds that side in
        ''' either direction, using Edge.Matches. A single temporary Edge is reused by changing its
        ''' endpoints between the three searches.
        ''' </summary>
        Public ReadOnly Property SharedEdges(ByVal eServer As EdgeServer) As Boolean()
            Get
                Dim hTemp As New Edge(Me.A, Me.B)
                Dim hFound() As Boolean = {False, False, False}
                ' An empty server leaves all three flags False.
                If eServer.Count = 0 Then Return hFound
                For i As Integer = 0 To eServer.Count - 1
                    If eServer(i).Matches(hTemp) Then
                        hFound(0) = True : Exit For
                    End If
                Next
                hTemp.Father = Me.B : hTemp.Mother = Me.C
                For i As Integer = 0 To eServer.Count - 1
                    If eServer(i).Matches(hTemp) Then
                        hFound(1) = True : Exit For
                    End If
                Next
                hTemp.Father = Me.C : hTemp.Mother = Me.A
                For i As Integer = 0 To eServer.Count - 1
                    If eServer(i).Matches(hTemp) Then
                        hFound(2) = True : Exit For
                    End If
                Next
                Return hFound
            End Get
        End Property

        ''' <summary>
        ''' True when at least one corner index is above iMaxIndex. Example: with 99, face (5,100,7)
        ''' returns True and face (5,99,7) returns False.
        ''' </summary>
        Public Function ExceedsIndexThreshold(ByVal iMaxIndex As Integer) As Boolean
            If m_A <= iMaxIndex AndAlso m_B <= iMaxIndex AndAlso m_C <= iMaxIndex Then Return False
            Return True
        End Function


#Region "Circumcircle"
        Protected CC_u As Double
        Protected CC_v As Double
        Protected CC_r As Double

        ''' <summary>
        ''' Finds the center where the perpendicular bisectors of corners 1–2 and corners 2–3
        ''' intersect, each bisector written as slope times offset from its midpoint. A horizontal
        ''' side has a vertical bisector that cannot be written that way, so that side's midpoint x
        ''' becomes the center's u directly. Example: (0,0),(2,0),(0,2) takes the first branch,
        ''' where mbc is 1, u is 1, v is 1*(1-1)+1 = 1 and r is √2. Collinear corners give parallel
        ''' bisectors and a non-finite center.
        ''' </summary>
        Public Function ComputeCC(ByVal uv1() As Double, ByVal uv2() As Double, ByVal uv3() As Double) As Boolean
            Dim hEpsilon As Double = 0.0000000001
            Dim mab, mbc As Double, xab, xbc, yab, ybc As Double
            Dim x1 As Double = uv1(0), x2 As Double = uv2(0), x3 As Double = uv3(0)
            Dim y1 As Double = uv1(1), y2 As Double = uv2(1), y3 As Double = uv3(1)

            'Special case; slope of side 1 equals 0
            If Abs(y2 - y1) < hEpsilon Then
                mbc = -(x3 - x2) / (y3 - y2)
                xab = (x2 + x3) / 2
                ybc = (y2 + y3) / 2
                CC_u = (x2 + x1) / 2 'is center of circumcircle
                CC_v = mbc * (CC_u - xab) + ybc 'is center of circumcircle
                'Special case; slope of side 2 equals 0
            ElseIf Abs(y3 - y2) < hEpsilon Then
                mab = -(x2 - x1) / (y2 - y1)
                xab = (x1 + x2) / 2
                yab = (y1 + y2) / 2
                CC_u = (x3 + x2) / 2 'is center of circumcircle
                CC_v = mab * (CC_u - xab) + yab 'is center of circumcircle

                'Standard case
            Else
                mab = -(x2 - x1) / (y2 - y1)
                mbc = -(x3 - x2) / (y3 - y2)
                xab = (x1 + x2) / 2
                xbc = (x2 + x3) / 2
                yab = (y1 + y2) / 2
                ybc = (y2 + y3) / 2
                CC_u = (mab * xab - mbc * xbc + ybc - yab) / (mab - mbc) 'is center of circumcircle
                CC_v = mab * (CC_u - xab) + yab 'is center of circumcircle
            End If
            ' The radius is the distance from the center to the second corner; mab and mbc are
            ' reused to hold the offsets.
            mab = x2 - CC_u
            mbc = y2 - CC_v
            CC_r = Sqrt(mab * mab + mbc * mbc)
        End Function
        Public Function ComputeCC(ByVal vServer As VertexServer) As Boolean
            Return ComputeCC({vServer(A).U, vServer(A).V}, {vServer(B).U, vServer(B).V}, {vServer(C).U, vServer(C).V})
        End Function
        ''' <summary>
        ''' z is 0 because the circle lies in the 2D plane it was computed in.
        ''' </summary>
        Public ReadOnly Property CCCenter() As On3dPoint
            Get
                Return New On3dPoint(CC_u, CC_v, 0)
            End Get
        End Property
        Public ReadOnly Property CCRadius() As Double
            Get
                Return CC_r
            End Get
        End Property
        ''' <summary>
        ''' True when xCoord is strictly right of the circle's rightmost point u + r, and once true
        ''' for some x it stays true for every larger x. Example: center u 1 with radius √2 ≈ 1.414
        ''' gives True for x 2.5 and False for x 2.4.
        ''' </summary>
        Public ReadOnly Property IsBeyondCC(ByVal xCoord As Double) As Boolean
            Get
                Return CC_u + CC_r < xCoord
            End Get
        End Property
        Public ReadOnly Property IncludesCoordinate(ByVal x As Double, ByVal y As Double) As Boolean
            Get
                ' Squared distances are compared so that no square root is needed, and points on
                ' the circle count as inside. For the circle through (0,0),(2,0),(0,2), the point
                ' (2,2) gives 2 <= 2 and returns True.
                Dim hTemp As Double = (x - CC_u) * (x - CC_u) + (y - CC_v) * (y - CC_v)
                Return hTemp <= CC_r * CC_r
            End Get
        End Property

#End Region

        Public Property Cull() As Boolean
            Get
                Return m_Cull
            End Get
            Set(ByVal value As Boolean)
                m_Cull = value
            End Set
        End Property

        ''' <summary>
        ''' All three corners must be set (non-negative) and distinct, so a face from the
        ''' parameterless constructor, with -1 corners, fails.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                If m_A < 0 OrElse m_B < 0 OrElse m_C < 0 Then Return False
                If m_A = m_B Then Return False
                If m_B = m_C Then Return False
                If m_C = m_A Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Replaces m_Props with a new object instead of updating it, so a FaceProps obtained
        ''' earlier keeps its old values.
        ''' </summary>
        Public Sub ComputeProps(ByVal iServer As VertexServer)
            m_Props = New FaceProps
            m_Props.ComputeProps(Me, iServer)
        End Sub
        Public Property Props() As FaceProps
            Get
                Return m_Props
            End Get
            Set(ByVal value As FaceProps)
                m_Props = value
            End Set
        End Property

#End Region

#Region "Methods"

#Region "IComparable Interface"
        ''' <summary>
        ''' obj must be a Face. Faces are ordered by corner A only, so two faces that share A
        ''' compare equal whatever their other corners are.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim hFace As Face = obj
            Return m_A.CompareTo(hFace.m_A)
        End Function
#End Region

#End Region

    End Class

End Namespace
