Imports PointConstruct.Components
Imports PointConstruct.Components.PixelGrid
Imports PointConstruct.RhLib.GUI

Namespace Components.PixelGrid.Painters


    ''' <summary>
    ''' Painter that sets each pixel's colour from its own Count alone, without looking at
    ''' neighbouring pixels.
    ''' </summary>
    Public Class OccupancyPainter
        Inherits AbstractPixelGridPainter

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Colours pixels by the number of points they contain"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Occupancy"
            End Get
        End Property

        ''' <summary>
        ''' Colour depends only on Count. Every pixel is recoloured, empty ones included.
        ''' </summary>
        Protected Overrides Sub Paint_Grid(ByVal grid As PixelGrid)
            ' The gradient is built once per call and then reused for every pixel. Its grips are
            ' added in ascending order of their first argument: 1, 3, 5, 10, 20, 50.
            Dim cGradient As New OnColorGradient
            cGradient.Add(New OnColorGradientGrip(1, 0, 100, 0))
            cGradient.Add(New OnColorGradientGrip(3, 0, 200, 50))
            cGradient.Add(New OnColorGradientGrip(5, 0, 255, 100))
            cGradient.Add(New OnColorGradientGrip(10, 100, 0, 150))
            cGradient.Add(New OnColorGradientGrip(20, 150, 0, 50))
            cGradient.Add(New OnColorGradientGrip(50, 200, 0, 0))

            For Each px As Pixel In grid
                ' Pixels are taken one at a time, so each colour depends only on that pixel's
                ' Count and not on the order of the loop.
                px.Colour = cGradient.SolveColor(px.Count)
            Next


        End Sub


    End Class


    ''' <summary>
    ''' Painter that sets each pixel's colour from its four side neighbours instead of from the
    ''' pixel alone.
    ''' </summary>
    Public Class ExposurePainter
        Inherits AbstractPixelGridPainter

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Colours pixels by exposure rate"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Exposure"
            End Get
        End Property

        ''' <summary>
        ''' Colour follows how many of the pixel's four sides are exposed: the edge to an empty
        ''' neighbour has infinite relative contrast, and a side on the grid's border counts too.
        ''' </summary>
        Protected Overrides Sub Paint_Grid(ByVal grid As PixelGrid)
            ' The grips run from 0 to 4, the full range of the exposed count below.
            Dim cGradient As New OnColorGradient
            cGradient.Add(New OnColorGradientGrip(0, 0, 100, 0))
            cGradient.Add(New OnColorGradientGrip(2, 255, 200, 0))
            cGradient.Add(New OnColorGradientGrip(4, 200, 0, 0))

            For Each px As Pixel In grid
                Dim exposed As Integer = 0
                ' The four neighbours are left, right, below and above by grid index, with no
                ' diagonals.
                For Each neighbour As Pixel In New Pixel() {grid(px.I - 1, px.J), grid(px.I + 1, px.J), grid(px.I, px.J - 1), grid(px.I, px.J + 1)}
                    ' OrElse stops before a PixelEdge is built for a Nothing neighbour. This means
                    ' a corner pixel always counts at least 2 exposed sides.
                    If neighbour Is Nothing OrElse Double.IsPositiveInfinity(New PixelEdge(px, neighbour).RelativeContrast) Then exposed += 1
                Next
                px.Colour = cGradient.SolveColor(exposed)
            Next
        End Sub
    End Class

End Namespace
