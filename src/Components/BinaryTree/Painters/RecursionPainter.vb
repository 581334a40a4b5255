' Colours leaves by recursion depth, from white at the shallowest leaf to black at the deepest,
' scaled to the depths actually present.
Imports PointConstruct.Components.BinaryTree.Painters
Imports PointConstruct.RhLib.GUI

Namespace Components.BinaryTree.Painters

    Public Class RecursionPainter : Inherits AbstractBinaryTreePainter

        Private min As Integer
        Private max As Integer
        Private iGradient As New OnColorGradient

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Colour boxes by recursiondepth"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Recursion"
            End Get
        End Property


        ''' <summary>
        ''' Reset on every Paint so a range from an earlier tree does not carry over; the first leaf
        ''' replaces both values.
        ''' </summary>
        Protected Overrides Sub Initialize(ByVal construct As IPointConstructAlgorithm)
            min = Integer.MaxValue
            max = Integer.MinValue
        End Sub

        Protected Overrides Sub PreProcess(ByVal Branch As IRecursiveElement)
            min = System.Math.Min(min, Branch.RecursionDepth)
            max = System.Math.Max(max, Branch.RecursionDepth)
        End Sub

        Protected Overrides Sub FinalizePreProcess()
            iGradient = New OnColorGradient

            ' Grips sit at 0, 50, 80 and 100 percent of the depth range. With depths from 2 to 12
            ' they fall at 2, 7, 10 and 12, so a leaf at depth 7 gets (150, 150, 150).
            iGradient.Add(New OnColorGradientGrip(min + 0.0 * (max - min), 255, 255, 255))
            iGradient.Add(New OnColorGradientGrip(min + 0.5 * (max - min), 150, 150, 150))
            iGradient.Add(New OnColorGradientGrip(min + 0.8 * (max - min), 100, 100, 100))
            iGradient.Add(New OnColorGradientGrip(min + 1.0 * (max - min), 0, 0, 0))
        End Sub

        Protected Overrides Sub PostProcess(ByVal Branch As IRecursiveElement)
            Branch.Colour = iGradient.SolveColor(Branch.RecursionDepth)
        End Sub

    End Class


End Namespace
