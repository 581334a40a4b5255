' Colours each network link by its length relative to the shortest and longest links. A first pass
' finds the length range, and a second maps each length through a green-orange-red gradient.
Namespace Components.Network.Painters
Public Class StrainPainter : Inherits AbstractNetworkPainter

    Protected Overrides Sub Paint_Network(ByVal network As Network)

        'Calculate domain of link lengths
        Dim min_len As Double = Double.MaxValue
        ' Starting from opposite extremes lets the first link set both bounds; with no links the
        ' second loop colours nothing.
        Dim max_len As Double = Double.MinValue
        For Each nod As NetworkNode In network
            For Each link As NetworkNode.NetworkLink In nod
                min_len = Math.Min(min_len, link.Length)
                max_len = Math.Max(max_len, link.Length)
            Next
        Next

        'set link colours
        Dim grad As New RhLib.GUI.OnColorGradient
        grad.Add(New RhLib.GUI.OnColorGradientGrip(min_len, 0, 150, 0))
        ' Grips sit at min, midpoint and max: lengths from 2 to 6 give green at 2, orange at 4 and
        ' red at 6, so a length of 5 lands between orange and red.
        grad.Add(New RhLib.GUI.OnColorGradientGrip(0.5 * (min_len + max_len), 255, 155, 0))
        grad.Add(New RhLib.GUI.OnColorGradientGrip(max_len, 200, 0, 0))
        For Each nod As NetworkNode In network

            For Each link As NetworkNode.NetworkLink In nod
                link.Colour = grad.SolveColor(link.Length)
            Next

        Next

    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Strain"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Colour networks links by strain factor"
        End Get
    End Property

End Class
End Namespace
