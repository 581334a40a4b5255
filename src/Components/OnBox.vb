' Bounding box with extra constructors, face planes, corner and parametric point lookup, and
' in-place resizing. Most members read or write the inherited m_min and m_max directly. The
' two-point and six-coordinate constructors sort each axis so that m_min holds the smaller values.
' The size setters move only m_max and do not re-sort.
Imports System.Drawing
Imports RMA.Rhino
Imports RMA.OpenNURBS


Namespace Components
Public Class OnBox : Inherits OnBoundingBox

Public Sub New()
    MyBase.New()
End Sub
Public Sub New(ByVal iOther As OnBoundingBox)
    MyBase.New(iOther)
End Sub
Public Sub New(ByVal iOther As OnBox)
    MyBase.New(iOther)
End Sub
Public Sub New(ByVal Center As IOn3dPoint, ByVal x_size As Double, ByVal y_size As Double, ByVal z_size As Double)
    ' The sizes are half-extents: Center (0,0,0) with x_size 1 spans x from -1 to 1, so the box is
    ' 2 wide.
    MyBase.New(New On3dPoint(Center.x - (x_size), Center.y - (y_size), Center.z - (z_size)), New On3dPoint(Center.x + (x_size), Center.y + (y_size), Center.z + (z_size)))
End Sub
Public Sub New(ByVal A As IOn3dPoint, ByVal B As IOn3dPoint)
    ' Sorted per axis: A(3,0,5) and B(1,2,4) give min (1,0,4) and max (3,2,5).
    MyBase.New(New On3dPoint(Math.Min(A.x, B.x), Math.Min(A.y, B.y), Math.Min(A.z, B.z)), New On3dPoint(Math.Max(A.x, B.x), Math.Max(A.y, B.y), Math.Max(A.z, B.z)))
End Sub
Public Sub New(ByVal x_min As Double, ByVal y_min As Double, ByVal z_min As Double, ByVal x_max As Double, ByVal y_max As Double, ByVal z_max As Double)
    MyBase.New(New On3dPoint(Math.Min(x_min, x_max), Math.Min(y_min, y_max), Math.Min(z_min, z_max)), New On3dPoint(Math.Max(x_min, x_max), Math.Max(y_min, y_max), Math.Max(z_min, z_max)))
End Sub
Public Sub New(ByVal geometry As OnGeometry)
    MyBase.New(geometry.BoundingBox)
End Sub

Public Enum BoxFace As Integer
    X_negative
    X_positive
    Y_negative
    Y_positive
    Z_negative
    Z_positive
End Enum
Public Enum Extend As Integer
    Neg = -1
    Mid = 0
    Pos = 1
End Enum
Public Enum Axis As Integer
    X = 0
    Y = 1
    Z = 2
End Enum

#Region "Properties"
''' <summary>
''' An index outside 0..2 would fall through and return the default value, Axis.X.
''' </summary>
Public ReadOnly Property ThinnestAxis() As Axis
    Get
        Select Case Diagonal.MinimumCoordinateIndex
            Case 0
                Return Axis.X
            Case 1
                Return Axis.Y
            Case 2
                Return Axis.Z
        End Select
    End Get
End Property

Public Property MinimumThickness() As Double
    Get
        Return Diagonal.MinimumCoordinate
    End Get
    Set(ByVal value As Double)
        ' Only grows the box. If the thinnest side already reaches value, nothing changes.
        ' Otherwise each side shorter than value is set to exactly value around the old centre, so
        ' 10x1x4 with value 3 becomes 10x3x4.
        If MinimumThickness >= value Then Return
        ' The centre is copied first because the edits below move m_min and m_max and would shift
        ' it part way through.
        Dim mid_point As New On3dPoint(Me.Center)
        If Width < value Then
            m_min.x = mid_point.x - (0.5 * value)
            m_max.x = mid_point.x + (0.5 * value)
        End If
        If Depth < value Then
            m_min.y = mid_point.y - (0.5 * value)
            m_max.y = mid_point.y + (0.5 * value)
        End If
        If Height < value Then
            m_min.z = mid_point.z - (0.5 * value)
            m_max.z = mid_point.z + (0.5 * value)
        End If
    End Set
End Property
Public Property Width() As Double
    Get
        Return Math.Abs(Diagonal.x)
    End Get
    Set(ByVal value As Double)
        ' Resizes outward from m_min, which stays fixed; the Height and Depth setters do the same
        ' on z and y.
        m_max.x = m_min.x + value
    End Set
End Property
Public Property Height() As Double
    Get
        Return Math.Abs(Diagonal.z)
    End Get
    Set(ByVal value As Double)
        m_max.z = m_min.z + value
    End Set
End Property
Public Property Depth() As Double
    Get
        Return Math.Abs(Diagonal.y)
    End Get
    Set(ByVal value As Double)
        m_max.y = m_min.y + value
    End Set
End Property
#End Region

#Region "Methods"
''' <summary>
''' Each parameter is normalised per axis: 0 gives the minimum, 1 the maximum, 0.5 the midpoint, and
''' values outside 0..1 extrapolate.
''' </summary>
Public Function PointAt(ByVal u As Double, ByVal v As Double, ByVal w As Double) As On3dPoint
    Return New On3dPoint(m_min.x + (u * (m_max.x - m_min.x)), _
                         m_min.y + (v * (m_max.y - m_min.y)), _
                         m_min.z + (w * (m_max.z - m_min.z)))
End Function

''' <summary>
''' Each plane is built from a face corner and two more points on that face; the order of the points
''' sets the plane's orientation. An unlisted enum value returns Nothing.
''' </summary>
Public Overloads Function GetFace(ByVal face As BoxFace) As OnPlane
    Select Case face
        Case BoxFace.X_negative : Return New OnPlane(m_min, PointAt(0, 0, 1), PointAt(0, 1, 0))
        Case BoxFace.X_positive : Return New OnPlane(m_max, PointAt(1, 0, 1), PointAt(1, 1, 0))
        Case BoxFace.Y_negative : Return New OnPlane(m_min, PointAt(1, 0, 0), PointAt(0, 0, 1))
        Case BoxFace.Y_positive : Return New OnPlane(m_max, PointAt(1, 1, 0), PointAt(0, 1, 1))
        Case BoxFace.Z_negative : Return New OnPlane(m_min, PointAt(0, 1, 0), PointAt(1, 0, 0))
        Case BoxFace.Z_positive : Return New OnPlane(m_max, PointAt(0, 1, 1), PointAt(1, 0, 1))
    End Select
    Return Nothing
End Function
Public Overloads Function GetCorner(ByVal x As Extend, ByVal y As Extend, ByVal z As Extend) As On3dPoint
    Dim x_val As Double = 0
    Dim y_val As Double = 0
    Dim z_val As Double = 0
    Select Case x
        Case Extend.Neg : x_val = m_min.x
        ' Mid takes the centre on that axis, so (Mid,Mid,Mid) is Center and (Neg,Mid,Pos) is the
        ' midpoint of an edge.
        Case Extend.Mid : x_val = Center.x
        Case Extend.Pos : x_val = m_max.x
    End Select
    Select Case y
        Case Extend.Neg : y_val = m_min.y
        Case Extend.Mid : y_val = Center.y
        Case Extend.Pos : y_val = m_max.y
    End Select
    Select Case z
        Case Extend.Neg : z_val = m_min.z
        Case Extend.Mid : z_val = Center.z
        Case Extend.Pos : z_val = m_max.z
    End Select
    Return New On3dPoint(x_val, y_val, z_val)
End Function

Public Sub Inflate(ByVal iFactor As Double)
    Dim trans As New OnXform
    ' Scaling about the centre keeps it fixed, so a factor of 2 doubles every side.
    trans.Scale(Center, iFactor)
    Transform(trans)
End Sub
Public Sub Offset(ByVal iDistance As Double)

    Dim pt_a As On3dPoint = m_min + New On3dVector(-iDistance, -iDistance, -iDistance)
    Dim pt_b As On3dPoint = m_max + New On3dVector(iDistance, iDistance, iDistance)
    ' Re-sorting keeps min below max when a negative distance crosses over: a box from 0 to 2
    ' offset by -3 gives 3 and -1, stored as -1..3.
    m_min.Set(Math.Min(pt_a.x, pt_b.x), Math.Min(pt_a.y, pt_b.y), Math.Min(pt_a.z, pt_b.z))
    m_max.Set(Math.Max(pt_a.x, pt_b.x), Math.Max(pt_a.y, pt_b.y), Math.Max(pt_a.z, pt_b.z))

End Sub
''' <summary>
''' Grows the box just enough to contain the point; Nothing is ignored, as is a Nothing box in the
''' overload below.
''' </summary>
Public Overloads Sub Grow(ByVal pt As IOn3dPoint)
    If pt Is Nothing Then Return
    m_min.Set(Math.Min(m_min.x, pt.x), Math.Min(m_min.y, pt.y), Math.Min(m_min.z, pt.z))
    m_max.Set(Math.Max(m_max.x, pt.x), Math.Max(m_max.y, pt.y), Math.Max(m_max.z, pt.z))
End Sub
Public Overloads Sub Grow(ByVal box As IOnBoundingBox)
    If box Is Nothing Then Return
    m_min.Set(Math.Min(m_min.x, box.m_min.x), Math.Min(m_min.y, box.m_min.y), Math.Min(m_min.z, box.m_min.z))
    m_max.Set(Math.Max(m_max.x, box.m_max.x), Math.Max(m_max.y, box.m_max.y), Math.Max(m_max.z, box.m_max.z))
End Sub
#End Region


End Class
End Namespace
