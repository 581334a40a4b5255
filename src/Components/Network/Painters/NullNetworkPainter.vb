' Painter that sets every link of a network to black, a uniform colouring that does not depend on
' any link data.
Namespace Components.Network.Painters
Public Class NullNetworkPainter : Inherits AbstractNetworkPainter

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Draw the network in black"
        End Get
    End Property

    Protected Overloads Overrides Sub Paint_Network(ByVal network As Network)
        For Each nod As NetworkNode In network
            For Each link As NetworkNode.NetworkLink In nod
                ' A new OnColor is built for each link, so no two links hold the same colour
                ' instance.
                link.Colour = New RMA.OpenNURBS.OnColor(0, 0, 0)
            Next
        Next
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Null"
        End Get
    End Property

End Class
End Namespace
