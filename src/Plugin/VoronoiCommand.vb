' Defines the Voronoi command. It collects and cleans the input points, computes a Delaunay
' solution from them and derives the Voronoi cells from that. It then passes the cell server,
' together with the face server, to the shared output routine.
Imports RMA.Rhino
Imports RMA.Rhino.RhUtil
Imports RMA.OpenNURBS

Namespace Plugin
Public Class VoronoiCommand
    Inherits MRhinoCommand
    Public Overrides Function CommandUUID() As System.Guid
        ' Fixed identifier that must stay the same for Rhino to recognise this as the same
        ' command.
        Return New Guid("{baf70eec-aa77-4671-9451-6d21c9775fa4}")
    End Function
    Public Overrides Function EnglishCommandName() As String
        Return "Voronoi"
    End Function
    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result
        '-get a server with vertices defined
        Dim vServer As New Components.VertexServer
        If vServer.PromptForInput("Select vertices for voronoi solution") = False Then
            Return IRhinoCommand.result.cancel
        End If

        vServer.Project()
        RhinoApp.SetCommandPrompt("Searching for duplicates... please wait")
        RhinoApp.Wait(1)
        ' Runs after Project, so duplicates are judged on the projected points.
        vServer.RemoveSortedDuplicates(False)

        Dim fServer As New Components.Delaunay.FaceServer(vServer)
        If Not fServer.ComputeSolution(True) Then Return IRhinoCommand.result.failure
        '-declare the Voronoi Cell (solution) server
        Dim vCellServer As New Components.Voronoi.VoronoiCellServer(fServer)
        If Not vCellServer.ComputeSolution(True) Then Return IRhinoCommand.result.cancel

        '-Output and Options
        Return PointConstructCommand.StandardCommandStructure(vCellServer, {fServer})
    End Function
End Class
End Namespace
