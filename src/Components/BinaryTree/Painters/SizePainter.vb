' Colours leaves by their SizeLinear value on a dark-purple to pink ramp, scaled to the smallest
' and largest value among the leaves.
Imports PointConstruct.Components.BinaryTree.Painters
Imports PointConstruct.RhLib.GUI

Namespace Components.BinaryTree.Painters

    Public Class SizePainter : Inherits AbstractBinaryTreePainter

        Private min As Double
        Private max As Double
        Private iGradient As New OnColorGradient

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Colour boxes by area"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Area"
            End Get
        End Property


        Protected Overrides Sub Initialize(ByVal construct As IPointConstructAlgorithm)
            ' Double.MinValue is the most negative double, so the first leaf's value replaces it
            ' in max, just as it replaces MaxValue in min.
            min = Double.MaxValue
            max = Double.MinValue
        End Sub

        Protected Overrides Sub PreProcess(ByVal Branch As IRecursiveElement)
            min = System.Math.Min(min, Branch.SizeLinear)
            max = System.Math.Max(max, Branch.SizeLinear)
        End Sub

        Protected Overrides Sub FinalizePreProcess()
            iGradient = New OnColorGradient

            ' Grips sit at 0, 10, 50 and 100 percent of the range. With values from 1 to 11 they
            ' fall at 1, 2, 6 and 11, so the colour changes fastest among the smallest leaves.
            iGradient.Add(New OnColorGradientGrip(min + 0.0 * (max - min), 60, 0, 80))
            iGradient.Add(New OnColorGradientGrip(min + 0.1 * (max - min), 180, 0, 200))
            iGradient.Add(New OnColorGradientGrip(min + 0.5 * (max - min), 255, 20, 160))
            iGradient.Add(New OnColorGradientGrip(min + 1.0 * (max - min), 255, 70, 100))
        End Sub

        Protected Overrides Sub PostProcess(ByVal Branch As IRecursiveElement)
            Branch.Colour = iGradient.SolveColor(Branch.SizeLinear)
        End Sub

    End Class


End Namespace
