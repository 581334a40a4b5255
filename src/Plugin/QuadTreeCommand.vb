' Provides the QuadTree command: it collects vertices, projects them, builds a QuadTree over them
' and computes a first solution, then hands the tree to the shared option loop, which adds the
' result to the document.
Imports System
Imports PointConstruct.Components
Imports PointConstruct.Components.BinaryTree
Imports RMA.Rhino

Namespace Plugin
    Public Class QuadTreeCommand
        Inherits RMA.Rhino.MRhinoCommand

        Public Overrides Function CommandUUID() As System.Guid
            ' Fixed identifier Rhino uses for this command; changing it registers a different
            ' command.
            Return New Guid("{df09a392-d848-499f-9f4b-b167192674ad}")
        End Function

        Public Overrides Function EnglishCommandName() As String
            Return "QuadTree"
        End Function

        Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result
            ' establish the current set of points
            Dim ivs As New VertexServer()
            If ivs.PromptForInput("Select vertices for QuadTree calculation") = False Then
                ' user never provided a valid input sequence
                Return RMA.Rhino.IRhinoCommand.result.cancel
            End If
            ivs.Project()
            ' construct the quad tree
            Dim iTree As New QuadTree(ivs)
            ' A failed first solution cancels before the option loop starts.
            If iTree.ComputeSolution(True) = False Then
                Return RMA.Rhino.IRhinoCommand.result.cancel
            End If
            Return PointConstructCommand.StandardCommandStructure(iTree, Nothing)
        End Function
    End Class
End Namespace
