' Gives each leaf an independent random colour, ignoring its contents, so no pre-pass is needed.
Imports PointConstruct.Components.BinaryTree

Namespace Components.BinaryTree.Painters

    Public Class RandomPainter : Inherits AbstractBinaryTreePainter

        Private Rnd As New System.Random()

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Colour boxes randomly"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Random"
            End Get
        End Property


        Protected Overrides Sub PostProcess(ByVal Branch As IRecursiveElement)
            ' Random.Next excludes its upper bound, so each channel lies from 0 to 254.
            Branch.Colour = New RMA.OpenNURBS.OnColor(Rnd.Next(0, 255), Rnd.Next(0, 255), Rnd.Next(0, 255))
        End Sub

    End Class


End Namespace
