Option Strict On
Option Explicit On
Imports RMA.OpenNURBS
Imports PointConstruct.Components.Guides

Namespace Components

    ''' <summary>
    ''' Represents a <see cref="Vertex" /> with both XYZ and UVW attributes.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Vertex
        Implements ICopyReferenceType(Of Vertex)
        Implements System.IComparable

        ''' <summary>TAG for this <see cref="Vertex" />.
        ''' </summary>
        ''' <remarks>May be used to characterize the <see cref="Vertex" />:
        ''' <list type="bullet">
        ''' <item>should it be considered a duplicate.</item>
        ''' <item>should it be processed or ignored.</item>
        ''' <item>etc.</item>
        ''' </list>
        ''' </remarks>
        Protected m_Tag As VertexType = VertexType.Regular
        ''' <summary>
        ''' Every vertex starts with its own point objects, so the constructors can call Set on them
        ''' without checking for Nothing.
        ''' </summary>
        Protected m_xyz As New On3dPoint
        Protected m_uvw As New On3dPoint
        Protected m_Index As Integer

        ''' <summary>Blank constructor.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' A Nothing argument leaves that point as created by the field initializer. The tag stays
        ''' Regular and the index is -1 unless one is given.
        ''' </summary>
        Public Sub New(ByVal iXYZ As IOn3dPoint, Optional ByVal iUVW As IOn3dPoint = Nothing, Optional ByVal iIndex As Integer = -1)
            If (iXYZ IsNot Nothing) Then
                ' Coordinates are copied into this vertex's own point, so the caller's point is
                ' never held.
                m_xyz.Set(iXYZ.x, iXYZ.y, iXYZ.z)
            End If
            If (iUVW IsNot Nothing) Then
                m_uvw.Set(iUVW.x, iUVW.y, iUVW.z)
            End If
            m_Index = iIndex
        End Sub

        ''' <summary>Create a <see cref="Vertex" /> from a supplied <see cref="On3fPoint" />.
        ''' </summary>
        ''' <param name="iXYZ">The XYZ point.</param>
        ''' <param name="iUVW">The UVW point.</param>
        ''' <param name="iIndex">The index.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal iXYZ As IOn3fPoint, Optional ByVal iUVW As IOn3fPoint = Nothing, Optional ByVal iIndex As Integer = -1)
            ' This follows the same rules as the double-precision constructor, widening
            ' single-precision values to double.
            If (iXYZ IsNot Nothing) Then
                m_xyz.Set(iXYZ.x, iXYZ.y, iXYZ.z)
            End If
            If (iUVW IsNot Nothing) Then
                m_uvw.Set(iUVW.x, iUVW.y, iUVW.z)
            End If
            m_Index = iIndex
        End Sub
        ''' <summary>Create a <see cref="Vertex" /> from supplied coordinates.
        ''' </summary>
        ''' <param name="nX">This is the X coordinate.</param>
        ''' <param name="nY">This is the Y coordinate.</param>
        ''' <param name="nZ">This is the Z coordinate.</param>
        ''' <param name="nU">This is the U coordinate.</param>
        ''' <param name="nV">This is the V coordinate.</param>
        ''' <param name="nW">This is the W coordinate.</param>
        ''' <param name="nTag"></param>
        ''' <param name="iIndex"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal nX As Double, ByVal nY As Double, ByVal nZ As Double, ByVal nU As Double, ByVal nV As Double, ByVal nW As Double, Optional ByVal nTag As VertexType = VertexType.Regular, Optional ByVal iIndex As Integer = -1)
            m_xyz.Set(nX, nY, nZ)
            m_uvw.Set(nU, nV, nW)
            m_Tag = nTag
            m_Index = iIndex
        End Sub
        ''' <summary>Create a <see cref="Vertex" /> from supplied coordinates.
        ''' </summary>
        ''' <param name="nX">This is the X coordinate.</param>
        ''' <param name="nY">This is the Y coordinate.</param>
        ''' <param name="nZ">This is the Z coordinate.</param>
        ''' <param name="nTag"></param>
        ''' <param name="iIndex"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal nX As Double, ByVal nY As Double, ByVal nZ As Double, Optional ByVal nTag As VertexType = VertexType.Regular, Optional ByVal iIndex As Integer = -1)
            ' The UVW point keeps its initial value until it is set or Project is called.
            m_xyz.Set(nX, nY, nZ)
            m_Tag = nTag
            m_Index = iIndex
        End Sub

        ''' <summary>Explicitly make a copy.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CastCopy() As Vertex Implements ICopyReferenceType(Of Vertex).CastCopy
            Dim _Copy As New Vertex
            _Copy.m_Index = m_Index
            _Copy.m_Tag = m_Tag
            ' A new On3dPoint is built from each source point, so the copy and this vertex never
            ' share a point object and editing one leaves the other unchanged.
            _Copy.m_xyz = New On3dPoint(m_xyz)
            _Copy.m_uvw = New On3dPoint(m_uvw)
            Return _Copy
        End Function

        ''' <summary>
        ''' Delineates the <see cref="Vertex" /> relative position with respect to other <see cref="Vertex" /> objects.
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum VertexType As Integer
            ''' <summary>
            ''' The values are powers of two so several can be combined on one vertex with Or.
            ''' Unknown has no bit, so it can never be added or removed as a flag.
            ''' </summary>
            Unknown = 0
            Regular = 1
            [Virtual] = 2
            AutoVirtual = 4
            SuperTriangle = 8
            Duplicate = 16
        End Enum

        ''' <summary>The "Tag" of the Vertex.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Tag() As VertexType
            Get
                Return Me.m_Tag
            End Get
            Set(ByVal Value As VertexType)
                Me.m_Tag = Value
            End Set
        End Property

        ''' <summary>
        ''' Convenient way to check if the IsTag action is requested.
        ''' </summary>
        ''' <param name="iTag"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsTag(ByVal iTag As VertexType) As Boolean
            Return (Me.Tag And iTag) = iTag
        End Function

        ''' <summary>
        ''' Convenient way to add another tag.
        ''' </summary>
        ''' <param name="iTag"></param>
        ''' <remarks>Bitwise OR.</remarks>
        Public Sub SetTag(ByVal iTag As VertexType)
            ' Adding a tag never removes one, so a vertex can carry Regular and Duplicate
            ' together.
            Me.m_Tag = Me.Tag Or iTag
        End Sub

        ''' <summary>
        ''' Convenient way to clear one or more tags.
        ''' </summary>
        ''' <param name="iTag"></param>
        ''' <remarks>Bitwise AND.</remarks>
        Public Sub ClipTag(ByVal iTag As VertexType)
            ' This clears only the bits passed in. For example, a tag of Regular Or Duplicate (17)
            ' with ClipTag(Duplicate) leaves Regular (1).
            Me.Tag = CType(Me.Tag And (Not iTag), VertexType)
        End Sub

        ''' <summary>
        ''' A U (start) value. (required)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property U() As Double
            Get
                Return Me.m_uvw.x
            End Get
            Set(ByVal Value As Double)
                Me.m_uvw.x = Value
            End Set
        End Property

        ''' <summary>
        ''' A V (start) value. (required)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property V() As Double
            Get
                Return Me.m_uvw.y
            End Get
            Set(ByVal Value As Double)
                Me.m_uvw.y = Value
            End Set
        End Property

        ''' <summary>
        ''' A W (start) value. (required)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property W() As Double
            Get
                Return Me.m_uvw.z
            End Get
            Set(ByVal Value As Double)
                Me.m_uvw.z = Value
            End Set
        End Property

        ''' <summary>An X (start) value.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property X() As Double
            Get
                Return Me.m_xyz.x
            End Get
            Set(ByVal Value As Double)
                Me.m_xyz.x = Value
            End Set
        End Property

        ''' <summary>
        ''' A Y (start) value.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Y() As Double
            Get
                Return Me.m_xyz.y
            End Get
            Set(ByVal Value As Double)
                Me.m_xyz.y = Value
            End Set
        End Property

        ''' <summary>
        ''' A Z (start) value.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Z() As Double
            Get
                Return Me.m_xyz.z
            End Get
            Set(ByVal Value As Double)
                Me.m_xyz.z = Value
            End Set
        End Property

        ''' <summary>Represents a point in double format.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UVWPoint() As On3dPoint
            Get
                ' This returns the stored point itself, not a copy, so changes made through it
                ' change this vertex's U, V and W.
                Return Me.m_uvw
            End Get
            Set(ByVal Value As On3dPoint)
                ' The given point is stored by reference and is then shared with the caller. A
                ' Nothing value makes U, V and W throw afterwards.
                Me.m_uvw = Value
            End Set
        End Property

        ''' <summary>Represents a point in float format.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UVWPointf() As On3fPoint
            Get
                ' This builds a new single-precision point each call, so precision is lost and
                ' writing to the result does not reach this vertex.
                Return New On3fPoint(Convert.ToSingle(Me.m_uvw.x), Convert.ToSingle(Me.m_uvw.y), Convert.ToSingle(Me.m_uvw.z))
            End Get
            Set(ByVal Value As On3fPoint)
                Me.m_uvw.Set(Value.x, Value.y, Value.z)
            End Set
        End Property

        ''' <summary>Represents a point in double format.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property XYZPoint() As On3dPoint
            Get
                ' This returns the stored point itself, not a copy, so changes made through it
                ' move this vertex.
                Return Me.m_xyz
            End Get
            Set(ByVal Value As On3dPoint)
                ' The given point is stored by reference and is then shared with the caller. A
                ' Nothing value makes X, Y and Z throw afterwards.
                Me.m_xyz = Value
            End Set
        End Property

        ''' <summary>Represents a point in float format.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property XYZPointf() As On3fPoint
            Get
                ' This builds a new single-precision point each call, so precision is lost and
                ' writing to the result does not reach this vertex.
                Return New On3fPoint(Convert.ToSingle(Me.m_xyz.x), Convert.ToSingle(Me.m_xyz.y), Convert.ToSingle(Me.m_xyz.z))
            End Get
            Set(ByVal Value As On3fPoint)
                Me.m_xyz.Set(Value.x, Value.y, Value.z)
            End Set
        End Property

        ''' <summary>
        ''' An *unordered* UV pair.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property UVPoint() As On2dPoint
            Get
                ' This is a new point built from U and V only. W is dropped, and the result is
                ' detached from this vertex.
                Return New On2dPoint(Me.m_uvw.x, Me.m_uvw.y)
            End Get
        End Property

        ''' <summary>
        ''' An *unordered* UV pair.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property UVPointf() As On2fPoint
            Get
                Return New On2fPoint(Convert.ToSingle(Me.m_uvw.x), Convert.ToSingle(Me.m_uvw.y))
            End Get
        End Property

        ''' <summary>
        ''' An *unordered* XY pair.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property XYPoint() As On2dPoint
            Get
                Return New On2dPoint(Me.m_xyz.x, Me.m_xyz.y)
            End Get
        End Property

        ''' <summary>
        ''' An *unordered* XY pair.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property XYPointf() As On2fPoint
            Get
                Return New On2fPoint(Convert.ToSingle(Me.m_xyz.x), Convert.ToSingle(Me.m_xyz.y))
            End Get
        End Property

        ''' <summary>Convenient way to get/set this vertex index reference.
        '''</summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Index() As Integer
            Get
                Return Me.m_Index
            End Get
            Set(ByVal Value As Integer)
                Me.m_Index = Value
            End Set
        End Property

        ''' <summary>Project this vertex XYZ on a guide surface.
        ''' </summary>
        ''' <param name="iGuide">The guide.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Project(ByVal iGuide As AbstractGuide) As Boolean
            ' The guide's result replaces the UVW point even when it is Nothing. The return value
            ' is the only signal of that case, and after a False result the U, V and W properties
            ' will throw.
            m_uvw = iGuide.Project(m_xyz)
            Return m_uvw IsNot Nothing
        End Function

        ''' <summary>Sort by U first then V.
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            ' A Nothing argument leaves _Vertex as Nothing, so the next line throws. An object of
            ' another type makes the cast throw.
            Dim _Vertex As Vertex = CType(obj, Vertex)
            ' Only U and then V are compared. W, XYZ, tag and index take no part, so two vertices
            ' at the same UV position but different heights sort as equal.
            If _Vertex.U < Me.U Then
                Return 1
            ElseIf (_Vertex.U > Me.U) Then
                Return -1
            Else
                If _Vertex.V < Me.V Then
                    Return 1
                ElseIf _Vertex.V > Me.V Then
                    Return -1
                Else
                    ' A NaN in U or V fails every comparison above, so such a vertex reports equal
                    ' to anything it meets.
                    Return 0
                End If
            End If
        End Function

        ''' <summary>The U-V plane distance between the vertex and an other.
        ''' </summary>
        ''' <param name="iOther">The other vertex to measure the distance with.</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Distance_uv(ByVal iOther As Vertex) As Double
            Get
                ' This is the default property, so vertexA(vertexB) gives the UV distance. For
                ' example, a difference of 3 in U and 4 in V gives 5.
                Return Math.Sqrt(Distance_uv2(iOther))
            End Get
        End Property

        ''' <summary>The squared U-V plane distance between the vertex and an other.
        ''' </summary>
        ''' <param name="iOther">The other vertex to measure the distance with.</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Distance_uv2(ByVal iOther As Vertex) As Double
            Get
                ' This skips the square root, so it is cheaper for ranking or threshold tests when
                ' the threshold is squared too. For example, U differing by 3 and V by 4 gives 25.
                Return ((Me.U - iOther.U) * (Me.U - iOther.U) + (Me.V - iOther.V) * (Me.V - iOther.V))
            End Get
        End Property

        ''' <summary>
        ''' This is the U-V-W space distance between this vertex and another, the square root of
        ''' Distance_uvw2.
        ''' </summary>
        Public ReadOnly Property Distance_uvw(ByVal iOther As Vertex) As Double
            Get
                Return Math.Sqrt(Distance_uvw2(iOther))
            End Get
        End Property

        ''' <summary>The squared U-V-W space distance between the vertex and an other.
        ''' </summary>
        ''' <param name="iOther">The other vertex to measure the distance with.</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Distance_uvw2(ByVal iOther As Vertex) As Double
            Get
                ' Unlike Distance_uv2, W is included here. For example, differences of 1, 2 and 2
                ' give 9.
                Return ((Me.U - iOther.U) * (Me.U - iOther.U) + (Me.V - iOther.V) * (Me.V - iOther.V) + (Me.W - iOther.W) * (Me.W - iOther.W))
            End Get
        End Property

        ''' <summary>The X-Y plane distance between the vertex and an other.
        ''' </summary>
        ''' <param name="iOther">The other vertex to measure the distance with.</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Distance_xy(ByVal iOther As Vertex) As Double
            Get
                Return Math.Sqrt(Distance_xy2(iOther))
            End Get
        End Property

        ''' <summary>The squared X-Y plane distance between the vertex and an other.
        ''' </summary>
        ''' <param name="iOther">The other vertex to measure the distance with.</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Distance_xy2(ByVal iOther As Vertex) As Double
            Get
                ' Z is ignored, so points stacked vertically measure as 0 apart.
                Return ((Me.X - iOther.X) * (Me.X - iOther.X) + (Me.Y - iOther.Y) * (Me.Y - iOther.Y))
            End Get
        End Property


        ''' <summary>The X-Y-Z space distance between the vertex and an other.
        ''' </summary>
        ''' <param name="iOther">The other vertex to measure the distance with.</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Distance_xyz(ByVal iOther As Vertex) As Double
            Get
                Return Math.Sqrt(Distance_xyz2(iOther))
            End Get
        End Property

        ''' <summary>The squared X-Y-Z space distance between the vertex and an other.
        ''' </summary>
        ''' <param name="iOther">The other vertex to measure the distance with.</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Distance_xyz2(ByVal iOther As Vertex) As Double
            Get
                Return ((Me.X - iOther.X) * (Me.X - iOther.X) + (Me.Y - iOther.Y) * (Me.Y - iOther.Y) + (Me.Z - iOther.Z) * (Me.Z - iOther.Z))
            End Get
        End Property


    End Class
End Namespace
