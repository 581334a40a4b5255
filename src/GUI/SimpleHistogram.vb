' Shows a bar histogram of values added at run time. Values accumulate in m_Values, and the binned
' counts live in a cache built by ComputeHistogram; AddValue and BarCount discard that cache so
' the next paint rebuilds it. The colour and domain setters only store the value and repaint.
' Painting scales the bars so the tallest one fills the control height.
Imports System.Windows.Forms
Imports System.Drawing


Namespace GUI
    Partial Public Class SimpleHistogram
        Inherits UserControl
        ''' <summary>
        ''' Every value ever added; the histogram is rebuilt from all of them.
        ''' </summary>
        Protected m_Values As New PointConstruct.RhLib.Collections.SmartDoubleArray()

#Region "Properties"
        Protected m_Bars As Integer = 10
        Protected m_BarColour As Color = Color.Red
        Protected m_Domain As Double() = {Double.MinValue, Double.MaxValue}
        Protected m_DomainColour As Color = Color.GreenYellow
#End Region

        Public Sub New()
            InitializeComponent()
        End Sub

#Region "public functions"
        ''' <summary>
        ''' Holds the last computed HistogramList, with ComputeHistogram as its build delegate.
        ''' </summary>
        Protected cache_Histogram As New PointConstruct.RhLib.Caching.CacheObject(Of HistogramList)(AddressOf ComputeHistogram)
        ''' <summary>
        ''' Invalidates the cache but does not repaint; the new value shows on the next paint.
        ''' </summary>
        Public Sub AddValue(ByVal val As Double)
            m_Values.Add(val)
            cache_Histogram.DestroyCache()
        End Sub
        Public Property BarCount() As Integer
            Get
                Return m_Bars
            End Get
            Set(ByVal value As Integer)
                m_Bars = value
                ' A new bar count changes every bin, so the cached histogram is discarded.
                cache_Histogram.DestroyCache()
            End Set
        End Property
        Public Property BarColour() As Color
            Get
                Return m_BarColour
            End Get
            Set(ByVal value As Color)
                m_BarColour = value
                Refresh()
            End Set
        End Property
        Public Property DomainColour() As Color
            Get
                Return m_DomainColour
            End Get
            Set(ByVal value As Color)
                m_DomainColour = value
                Refresh()
            End Set
        End Property
        Public Property Domain_A() As Double
            Get
                Return m_Domain(0)
            End Get
            Set(ByVal value As Double)
                m_Domain(0) = value
                Refresh()
            End Set
        End Property
        Public Property Domain_B() As Double
            Get
                Return m_Domain(1)
            End Get
            Set(ByVal value As Double)
                m_Domain(1) = value
                Refresh()
            End Set
        End Property
#End Region

#Region "PrivateClasses"
        ''' <summary>
        ''' Splits the range min..max into equal bins and counts the values that fall in each.
        ''' </summary>
        Protected Class HistogramList
            Public MaxHeight As Integer = 0
            Public Counts As Integer()
            Protected m_min As Double
            Protected m_max As Double
            Public Sub New(ByVal BarCount As Integer, ByVal min As Double, ByVal max As Double)
                m_min = min
                m_max = max
                Counts = New Integer(BarCount - 1) {}
            End Sub
            Public Sub AddValue(ByVal val As Double)
                Dim ind As Integer = 0
                ' When min equals max, because only one distinct value was added, every value goes
                ' to bin 0 and no division by zero occurs.
                If m_max > m_min Then
                    ' Example: min 0, max 10 and 10 bins: 3.7 gives bin 3, and the maximum 10
                    ' gives 10, one past the last bin.
                    ind = Convert.ToInt32(Math.Floor((val - m_min) / (m_max - m_min) * Counts.Length))
                End If
                ' ind is passed through Clip with the bin bounds before it indexes Counts, because
                ' the maximum alone lands past the end.
                RhLib.Math.Util.Clip(ind, 0, Counts.GetUpperBound(0))
                Counts(ind) += 1
                ' The tallest bar so far; the paint handler uses it to scale heights.
                MaxHeight = Math.Max(MaxHeight, Counts(ind))
            End Sub
        End Class
#End Region

#Region "Private compute functions"
        Protected Function ComputeHistogram() As HistogramList
            ' Min and max start at opposite extremes; with no values the range stays inverted,
            ' nothing is binned and MaxHeight stays 0.
            Dim minVal As Double = Double.MaxValue, maxVal As Double = Double.MinValue
            For i As Integer = 0 To m_Values.Count - 1
                minVal = Math.Min(minVal, m_Values(i))
                maxVal = Math.Max(maxVal, m_Values(i))
            Next
            Dim iList As New HistogramList(m_Bars, minVal, maxVal)
            For i As Integer = 0 To m_Values.Count - 1
                iList.AddValue(m_Values(i))
            Next
            Return iList
        End Function

        Private Sub SimpleHistogram_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
            e.Graphics.Clear(BackColor)

            ' When nothing is counted, the control is left blank and no division by zero occurs.
            If cache_Histogram.Cache.MaxHeight = 0 Then
                Return
            End If

            ' Example: height 200 and a tallest bar of 8 give 25 pixels per count, so a count of 3
            ' draws a 75-pixel bar whose top is at y 125, because y grows downward.
            Dim PixelsPerCount As Double = CDbl(Height) / CDbl(cache_Histogram.Cache.MaxHeight)
            Dim BarWidth As Double = CDbl(Width) / CDbl(BarCount)

            Dim barBrush As New SolidBrush(BarColour)
            For i As Integer = 0 To cache_Histogram.Cache.Counts.GetUpperBound(0)
                Dim rec As New Rectangle(Convert.ToInt32(i * BarWidth), Convert.ToInt32(Height - cache_Histogram.Cache.Counts(i) * PixelsPerCount), Convert.ToInt32(BarWidth), Convert.ToInt32(cache_Histogram.Cache.Counts(i) * PixelsPerCount))
                e.Graphics.FillRectangle(barBrush, rec)
                ' Each bar's count is printed near the top edge, at the bar's left x.
                e.Graphics.DrawString(Convert.ToString(cache_Histogram.Cache.Counts(i)), Font, Brushes.Black, Convert.ToSingle(i * BarWidth), 5)
            Next
            barBrush.Dispose()
        End Sub
#End Region
    End Class
End Namespace
