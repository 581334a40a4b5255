' Colours each leaf by how many points its index list holds, on a green-to-red ramp scaled to the
' smallest and largest count among the leaves.
Imports PointConstruct.Components.BinaryTree.Painters
Imports PointConstruct.RhLib.GUI

Namespace Components.BinaryTree.Painters

    Public Class OccupancyPainter : Inherits AbstractBinaryTreePainter

        Private min As Integer
        Private max As Integer
        Private iGradient As New OnColorGradient

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Colour boxes by occupancy"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Occupancy"
            End Get
        End Property


        ''' <summary>
        ''' Reset on every Paint so that the first PreProcess call replaces these values with that
        ''' leaf's count.
        ''' </summary>
        Protected Overrides Sub Initialize(ByVal construct As IPointConstructAlgorithm)
            min = Integer.MaxValue
            max = Integer.MinValue
        End Sub

        Protected Overrides Sub PreProcess(ByVal Branch As IRecursiveElement)
            min = System.Math.Min(min, Branch.IndexServer.Count)
            max = System.Math.Max(max, Branch.IndexServer.Count)
        End Sub

        Protected Overrides Sub FinalizePreProcess()
            iGradient = New OnColorGradient

            ' Grips sit at 0, 25, 50, 75 and 100 percent of the count range. With counts from 2 to
            ' 10 they fall at 2, 4, 6, 8 and 10, so a leaf holding 6 points gets (230, 230, 0).
            iGradient.Add(New OnColorGradientGrip(min + 0.0 * (max - min), 100, 255, 100))
            iGradient.Add(New OnColorGradientGrip(min + 0.25 * (max - min), 125, 255, 0))
            iGradient.Add(New OnColorGradientGrip(min + 0.5 * (max - min), 230, 230, 0))
            iGradient.Add(New OnColorGradientGrip(min + 0.75 * (max - min), 255, 150, 0))
            iGradient.Add(New OnColorGradientGrip(min + 1.0 * (max - min), 220, 0, 0))
        End Sub

        Protected Overrides Sub PostProcess(ByVal Branch As IRecursiveElement)
            Branch.Colour = iGradient.SolveColor(Branch.IndexServer.Count)
        End Sub

    End Class


End Namespace
