' Stand-in for the CAD host's SDK (RMA.OpenNURBS): points, vectors, colours and their arrays.
' Only the members the plug-in calls, with real arithmetic.
Namespace OpenNURBS

    Public Class IOn3dPoint
        Public x As Double
        Public y As Double
        Public z As Double

        Public Function DistanceTo(ByVal p As IOn3dPoint) As Double
            Return Math.Sqrt((x - p.x) ^ 2 + (y - p.y) ^ 2 + (z - p.z) ^ 2)
        End Function

        Public Shared Operator -(ByVal a As IOn3dPoint, ByVal b As IOn3dPoint) As On3dVector
            Return New On3dVector(a.x - b.x, a.y - b.y, a.z - b.z)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.####},{1:0.####},{2:0.####}", x, y, z)
        End Function
    End Class

    Public Class On3dPoint
        Inherits IOn3dPoint

        Public Sub New()
        End Sub
        Public Sub New(ByVal nx As Double, ByVal ny As Double, ByVal nz As Double)
            x = nx : y = ny : z = nz
        End Sub
        Public Sub New(ByVal p As IOn3dPoint)
            x = p.x : y = p.y : z = p.z
        End Sub

        Public Sub [Set](ByVal nx As Double, ByVal ny As Double, ByVal nz As Double)
            x = nx : y = ny : z = nz
        End Sub

        Public Overloads Shared Operator +(ByVal p As On3dPoint, ByVal v As On3dVector) As On3dPoint
            Return New On3dPoint(p.x + v.x, p.y + v.y, p.z + v.z)
        End Operator
        Public Overloads Shared Operator -(ByVal p As On3dPoint, ByVal v As On3dVector) As On3dPoint
            Return New On3dPoint(p.x - v.x, p.y - v.y, p.z - v.z)
        End Operator
    End Class

    Public Class On3dVector
        Public x As Double
        Public y As Double
        Public z As Double

        Public Sub New(ByVal nx As Double, ByVal ny As Double, ByVal nz As Double)
            x = nx : y = ny : z = nz
        End Sub
        Public Sub New(ByVal v As On3dVector)
            x = v.x : y = v.y : z = v.z
        End Sub

        Public ReadOnly Property Length() As Double
            Get
                Return Math.Sqrt(x * x + y * y + z * z)
            End Get
        End Property
        Public Function Unitize() As Boolean
            Dim l As Double = Length
            If l = 0.0 Then Return False
            x /= l : y /= l : z /= l
            Return True
        End Function
        Public ReadOnly Property MinimumCoordinateIndex() As Integer
            Get
                Dim ax As Double = Math.Abs(x), ay As Double = Math.Abs(y), az As Double = Math.Abs(z)
                If ax <= ay AndAlso ax <= az Then Return 0
                If ay <= az Then Return 1
                Return 2
            End Get
        End Property
        Public ReadOnly Property MinimumCoordinate() As Double
            Get
                Return Math.Min(Math.Abs(x), Math.Min(Math.Abs(y), Math.Abs(z)))
            End Get
        End Property
        Public Function MaximumCoordinate() As Double
            Return Math.Max(Math.Abs(x), Math.Max(Math.Abs(y), Math.Abs(z)))
        End Function

        Public Shared Operator *(ByVal v As On3dVector, ByVal d As Double) As On3dVector
            Return New On3dVector(v.x * d, v.y * d, v.z * d)
        End Operator
    End Class

    Public Class IOn3fPoint
        Public x As Single
        Public y As Single
        Public z As Single
    End Class

    Public Class On3fPoint
        Inherits IOn3fPoint

        Public Sub New(ByVal nx As Single, ByVal ny As Single, ByVal nz As Single)
            x = nx : y = ny : z = nz
        End Sub
        Public Sub [Set](ByVal nx As Double, ByVal ny As Double, ByVal nz As Double)
            x = CSng(nx) : y = CSng(ny) : z = CSng(nz)
        End Sub
    End Class

    Public Class On3fVector
        Public x As Single
        Public y As Single
        Public z As Single

        Public Sub New(ByVal nx As Single, ByVal ny As Single, ByVal nz As Single)
            x = nx : y = ny : z = nz
        End Sub
        Public Function Unitize() As Boolean
            Dim l As Double = Math.Sqrt(CDbl(x) * x + CDbl(y) * y + CDbl(z) * z)
            If l = 0.0 Then Return False
            x = CSng(x / l) : y = CSng(y / l) : z = CSng(z / l)
            Return True
        End Function
    End Class

    Public Class On2dPoint
        Public x As Double
        Public y As Double
        Public Sub New(ByVal nx As Double, ByVal ny As Double)
            x = nx : y = ny
        End Sub
    End Class

    Public Class On2fPoint
        Public x As Single
        Public y As Single
        Public Sub New()
        End Sub
        Public Sub New(ByVal nx As Single, ByVal ny As Single)
            x = nx : y = ny
        End Sub
    End Class

    ''' <summary>
    ''' The growable list behind every array of the stand-in: Count, Capacity, SetCount, Append
    ''' and a Default Item.
    ''' </summary>
    Public Class OnArray(Of T)
        Implements IEnumerable(Of T)
        Protected m_List As New List(Of T)
        Protected m_Capacity As Integer

        Public Sub New()
        End Sub
        Public Sub New(ByVal capacity As Integer)
            m_Capacity = capacity
        End Sub

        Public Function Count() As Integer
            Return m_List.Count
        End Function
        Public ReadOnly Property Capacity() As Integer
            Get
                Return Math.Max(m_Capacity, m_List.Count)
            End Get
        End Property
        Protected Overridable Function NewItem() As T
            Return Nothing
        End Function
        Public Sub SetCount(ByVal n As Integer)
            While m_List.Count < n : m_List.Add(NewItem()) : End While
            If m_List.Count > n Then m_List.RemoveRange(n, m_List.Count - n)
        End Sub
        Public Sub Append(ByVal item As T)
            m_List.Add(item)
        End Sub
        Default Public Property Item(ByVal index As Integer) As T
            Get
                Return m_List(index)
            End Get
            Set(ByVal value As T)
                ' Writing at index Count appends in this stub, but an openNURBS array does not
                ' grow through its indexer, so the host needs Append or SetCount for that.
                If index = m_List.Count Then m_List.Add(value) Else m_List(index) = value
            End Set
        End Property
        Public Function ToArray() As T()
            Return m_List.ToArray()
        End Function
        Public Sub ReverseOrder()
            m_List.Reverse()
        End Sub
        Public Sub RemoveAt(ByVal index As Integer)
            m_List.RemoveAt(index)
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return m_List.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.GetEnumerator()
        End Function
    End Class

    Public Class On3dPointArray
        Inherits OnArray(Of On3dPoint)

        Public Sub New()
        End Sub
        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub
        ''' <summary>
        ''' Stores a copy, as the host's point arrays hold values, not references.
        ''' </summary>
        Public Shadows Sub Append(ByVal p As IOn3dPoint)
            m_List.Add(New On3dPoint(p))
        End Sub
        Public Function BoundingBox() As OnBoundingBox
            Return OnBoundingBox.Of3d(m_List)
        End Function
        Public Function Transform(ByVal xf As OnXform) As Boolean
            For i As Integer = 0 To m_List.Count - 1 : m_List(i) = xf.Apply(m_List(i)) : Next
            Return True
        End Function
    End Class

    Public Class On3fPointArray
        Inherits OnArray(Of On3fPoint)
        Public Sub New()
        End Sub
        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub
    End Class

    Public Class On3fVectorArray
        Inherits OnArray(Of On3fVector)
    End Class

    Public Class On2fPointArray
        Inherits OnArray(Of On2fPoint)
    End Class

    Public Class OnColor
        Protected m_Red, m_Green, m_Blue, m_Alpha As Integer

        Public Sub New()
        End Sub
        Public Sub New(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
            SetRGB(r, g, b)
        End Sub
        Public Sub New(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer)
            SetRGB(r, g, b) : m_Alpha = a
        End Sub
        Public Sub New(ByVal c As OnColor)
            SetRGB(c.Red, c.Green, c.Blue) : m_Alpha = c.m_Alpha
        End Sub

        Public ReadOnly Property Red() As Integer
            Get
                Return m_Red
            End Get
        End Property
        Public ReadOnly Property Green() As Integer
            Get
                Return m_Green
            End Get
        End Property
        Public ReadOnly Property Blue() As Integer
            Get
                Return m_Blue
            End Get
        End Property
        Public ReadOnly Property FractionRed() As Double
            Get
                Return m_Red / 255.0
            End Get
        End Property
        Public ReadOnly Property FractionGreen() As Double
            Get
                Return m_Green / 255.0
            End Get
        End Property
        Public ReadOnly Property FractionBlue() As Double
            Get
                Return m_Blue / 255.0
            End Get
        End Property

        Public Sub SetRGB(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
            m_Red = Clamp(r) : m_Green = Clamp(g) : m_Blue = Clamp(b)
        End Sub
        ''' <summary>
        ''' Fractions are clamped to 0..1; a NaN fraction gives 0.
        ''' </summary>
        Public Sub SetFractionalRGB(ByVal r As Double, ByVal g As Double, ByVal b As Double)
            SetRGB(FromFraction(r), FromFraction(g), FromFraction(b))
        End Sub
        Private Shared Function FromFraction(ByVal f As Double) As Integer
            If Double.IsNaN(f) Then Return 0
            Return CInt(Math.Round(255 * Math.Max(0.0, Math.Min(1.0, f))))
        End Function
        Private Shared Function Clamp(ByVal c As Integer) As Integer
            Return Math.Max(0, Math.Min(255, c))
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0},{1},{2}", m_Red, m_Green, m_Blue)
        End Function
    End Class

    Public Class ArrayOnColor
        Inherits OnArray(Of OnColor)
        Public Sub New()
        End Sub
        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub
    End Class

End Namespace
