' Maps a number to a colour by interpolating linearly between sorted colour stops. Each grip holds
' a value and a colour whose channels are clamped to 0..255, and grips compare by value so the
' gradients can sort them. SolveColor sorts when needed and returns the end colours for values
' outside the stops. Otherwise it blends the two grips that bracket the value. ColorGradient works
' with System.Drawing colours including alpha; OnColorGradient works with OpenNURBS colours
' without alpha.
Namespace RhLib.GUI
Public Class ColorGradientGrip
 Implements System.IComparable

 Protected m_Value As Double
 Protected m_R As Integer
 Protected m_G As Integer
 Protected m_B As Integer
 ''' <summary>
 ''' Alpha defaults to fully opaque, so grips built without an alpha argument stay opaque.
 ''' </summary>
 Protected m_A As Integer = 255

 Public Sub New(ByVal nValue As Double, ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer)
  m_Value = nValue
  ' The constructors go through the property setters so channels get clamped, for example 300
  ' becomes 255 and -5 becomes 0.
  Me.R = Red
  Me.G = Green
  Me.B = Blue
 End Sub
 Public Sub New(ByVal nValue As Double, ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer, ByVal Alpha As Integer)
  m_Value = nValue
  Me.R = Red
  Me.G = Green
  Me.B = Blue
  Me.A = Alpha
 End Sub
 Public Sub New(ByVal nValue As Double, ByVal Color As Drawing.Color)
  m_Value = nValue
  ' Unlike the OnColorGradientGrip constructor that takes a Drawing.Color, this one keeps the
  ' colour's alpha.
  R = Color.R
  G = Color.G
  B = Color.B
  A = Color.A
 End Sub

 Public Property Value() As Double
  Get
   Return m_Value
  End Get
  Set(ByVal value As Double)
   m_Value = value
  End Set
 End Property
 Public Property R() As Integer
  Get
   Return m_R
  End Get
  Set(ByVal value As Integer)
   m_R = System.Math.Min(255, System.Math.Max(value, 0))
  End Set
 End Property
 Public Property G() As Integer
  Get
   Return m_G
  End Get
  Set(ByVal value As Integer)
   m_G = System.Math.Min(255, System.Math.Max(value, 0))
  End Set
 End Property
 Public Property B() As Integer
  Get
   Return m_B
  End Get
  Set(ByVal value As Integer)
   m_B = System.Math.Min(255, System.Math.Max(value, 0))
  End Set
 End Property
 Public Property A() As Integer
  Get
   Return m_A
  End Get
  Set(ByVal value As Integer)
   m_A = System.Math.Min(255, System.Math.Max(value, 0))
  End Set
 End Property

 Public Overridable Property Color() As Drawing.Color
  Get
   Return Drawing.Color.FromArgb(Me.m_A, Me.m_R, Me.m_G, Me.m_B)
  End Get
  Set(ByVal value As Drawing.Color)
   R = value.R
   G = value.G
   B = value.B
   A = value.A
  End Set
 End Property

 ' IComparable
 Public Overridable Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
  ' Only Value takes part in the ordering, so grips with equal values compare as 0 whatever their
  ' colours. An argument that is not a ColorGradientGrip throws InvalidCastException.
  Dim P As ColorGradientGrip = CType(obj, ColorGradientGrip)
  Return Me.m_Value.CompareTo(P.m_Value)
 End Function

 ''' <summary>
 ''' Blends each channel linearly, where t = 0 gives this grip and t = 1 gives iOther. CInt rounds
 ''' half to even. SolveColor only passes t in (0, 1], which keeps the channels inside 0..255 as
 ''' FromArgb requires.
 ''' </summary>
 Public Overridable Function BlendWith(ByVal t As Double, ByVal iOther As ColorGradientGrip) As Drawing.Color
  Dim nR As Integer = CInt(Me.R + t * (iOther.R - Me.R))
  Dim nG As Integer = CInt(Me.G + t * (iOther.G - Me.G))
  Dim nB As Integer = CInt(Me.B + t * (iOther.B - Me.B))
  Dim nA As Integer = CInt(Me.A + t * (iOther.A - Me.A))
  Return Drawing.Color.FromArgb(nA, nR, nG, nB)
 End Function
End Class

Public Class OnColorGradientGrip
 Inherits ColorGradientGrip

 Public Sub New(ByVal nValue As Double, ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer)
  MyBase.New(nValue, Red, Green, Blue)
 End Sub
 Public Sub New(ByVal nValue As Double, ByVal Color As RMA.OpenNURBS.OnColor)
  MyBase.New(nValue, Color.Red, Color.Green, Color.Blue)
 End Sub
 Public Sub New(ByVal nValue As Double, ByVal Color As Drawing.Color)
  ' The alpha of the given colour is dropped; the grip stays opaque.
  MyBase.New(nValue, Color.R, Color.G, Color.B)
 End Sub

 ''' <summary>
 ''' Shadows rather than overrides, so this OnColor version applies only through an
 ''' OnColorGradientGrip reference. A ColorGradientGrip reference still gets the base Drawing.Color.
 ''' </summary>
 Public Shadows Property Color() As RMA.OpenNURBS.OnColor
  Get
   Return New RMA.OpenNURBS.OnColor(m_R, m_G, m_B)
  End Get
  Set(ByVal value As RMA.OpenNURBS.OnColor)
   R = value.Red
   G = value.Green
   B = value.Blue
  End Set
 End Property

 ''' <summary>
 ''' Same arithmetic as the base BlendWith, without alpha.
 ''' </summary>
 Public Overloads Function BlendWith(ByVal t As Double, ByVal iOther As OnColorGradientGrip) As RMA.OpenNURBS.OnColor
  Dim nR As Integer = CInt(Me.R + t * (iOther.R - Me.R))
  Dim nG As Integer = CInt(Me.G + t * (iOther.G - Me.G))
  Dim nB As Integer = CInt(Me.B + t * (iOther.B - Me.B))
  Return New RMA.OpenNURBS.OnColor(nR, nG, nB)
 End Function
End Class

Public Class ColorGradient
 Inherits RhLib.Collections.SmartArray(Of ColorGradientGrip)
 ''' <summary>
 ''' Compute the color of sValue in this gradient
 ''' </summary>
 ''' <param name="sValue"></param>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Public Function SolveColor(ByVal sValue As Double) As Drawing.Color

  ' Interpolation relies on the grips being in ascending Value order.
  If Not Me.Sorted Then Me.Sort()
  Dim N As Integer = Count - 1
  ' An empty gradient yields black.
  If N < 0 Then Return Drawing.Color.Black
  ' Values below the first stop or above the last clamp to the end colours.
  If sValue <= m_T(0).Value Then Return m_T(0).Color
  If sValue >= m_T(N).Value Then Return m_T(N).Color

  ' else interpolate between the two
  For i As Integer = 0 To N - 1
   ' The first grip whose value reaches sValue closes the bracket. Since sValue already exceeds
   ' grip i, the two grips differ in value and the division cannot be by zero.
   If sValue <= m_T(i + 1).Value Then
    ' For example, grips at 3 and 7 with sValue 5 give t = (5 - 3) / (7 - 3) = 0.5.
    Dim t As Double = (sValue - m_T(i).Value) / (m_T(i + 1).Value - m_T(i).Value)
    Return m_T(i).BlendWith(t, m_T(i + 1))
   End If
  Next
  ' Reached only when no comparison holds, as with a NaN input, which then gets the last colour.
  Return m_T(N).Color
 End Function

 ''' <summary>
 ''' Compute the colors of all values in iValue in colArray.
 ''' colArray must be at least dimensioned iValue(0to ubound)
 ''' </summary>
 ''' <param name="colArray"></param>
 ''' <param name="iValues"></param>
 ''' <remarks></remarks>
 Public Sub PopulateColorArray(ByVal colArray() As Drawing.Color, ByVal iValues() As Double)
  ' colArray must be at least as long as iValues, or the assignment throws
  ' IndexOutOfRangeException.
  For i As Integer = 0 To iValues.GetUpperBound(0)
   colArray(i) = Me.SolveColor(iValues(i))
  Next
 End Sub
End Class

Public Class OnColorGradient
 Inherits RhLib.Collections.SmartArray(Of OnColorGradientGrip)
 ''' <summary>
 ''' Computes the color of the gradient at the position sValue
 ''' </summary>
 ''' <param name="sValue"></param>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Public Function SolveColor(ByVal sValue As Double) As RMA.OpenNURBS.OnColor

  If Not Me.Sorted Then Me.Sort()
  Dim N As Integer = Count - 1
  ' An empty gradient yields black, as in ColorGradient.
  If N < 0 Then Return New RMA.OpenNURBS.OnColor(0, 0, 0)
  If sValue <= m_T(0).Value Then Return m_T(0).Color
  If sValue >= m_T(N).Value Then Return m_T(N).Color

  ' else interpolate between the two
  For i As Integer = 0 To N - 1
   If sValue <= m_T(i + 1).Value Then
    Dim t As Double = (sValue - m_T(i).Value) / (m_T(i + 1).Value - m_T(i).Value)
    Return m_T(i).BlendWith(t, m_T(i + 1))
   End If
  Next
  Return m_T(N).Color
 End Function
 ''' <summary>
 ''' Computes the color of the gradient at the positions given by the array iValues
 ''' </summary>
 ''' <param name="colArray"></param>
 ''' <param name="iValues"></param>
 ''' <remarks></remarks>
 Public Sub PopulateColorArray(ByVal colArray As RMA.OpenNURBS.ArrayOnColor, ByVal iValues() As Double)
  For i As Integer = 0 To iValues.GetUpperBound(0)
   ' Appends rather than overwrites, so any entries already in colArray stay in front of the new
   ' ones.
   colArray.Append(SolveColor(iValues(i)))
  Next
 End Sub
End Class
End Namespace
