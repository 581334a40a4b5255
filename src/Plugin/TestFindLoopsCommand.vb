' Test command that collects vertices and subdivides them with a QuadTree under a sample threshold
' chosen by the user. It keeps only the leaf branches whose vertex counts fall within occupancy
' limits the user also chooses. Each loop that QuadTree.FindLoops returns for those leaves is
' added to the document as a polyline curve. A cancelled prompt or a failed solution ends the
' command with cancel.
Imports RMA.Rhino
Imports PointConstruct.Components.BinaryTree
Imports PointConstruct.Components
Imports PointConstruct.RhLib.Collections
Imports RMA.OpenNURBS

Namespace Plugin
    Public Class TestFindLoopsCommand
        Inherits MRhinoTestCommand

        Public Overrides Function CommandUUID() As Guid

            Return New Guid("{EDAD99B8-2E16-459D-817B-37D792318B8D}")

        End Function

        Public Overrides Function EnglishCommandName() As String
            Return "TestFindLoops"
        End Function

        Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result

            Dim vServer As New VertexServer()
            If vServer.PromptForInput("Find loop input") = False Then
                Return IRhinoCommand.result.cancel
            End If

            ' occupancy options
            Dim iThreshold As Integer = 10
            Dim iLowerLimit As Integer
            Dim iUpperLimit As Integer
            ' The threshold defaults to 10 with a lower bound of 2, and the occupancy defaults
            ' follow from it: 10 gives a lower limit of 5 (integer division) and an upper limit of
            ' 10.
            Dim iRes As IRhinoCommand.result = RhUtil.RhinoGetInteger("Sample threshold", True, iThreshold,
                                             2)
            Select Case iRes
                Case IRhinoCommand.result.success
                    iLowerLimit = iThreshold \ 2
                    iUpperLimit = iThreshold
                Case Else
                    Return IRhinoCommand.result.cancel
            End Select
            ' The lower limit is bounded to 1..threshold−1, and the upper limit is then bounded
            ' from the chosen lower limit up to the threshold, which keeps lower at or below
            ' upper.
            iRes = RhUtil.RhinoGetInteger("Lower occupancy limit", True, iLowerLimit,
                                   1, iThreshold - 1)
            If iRes <> IRhinoCommand.result.success Then
                Return IRhinoCommand.result.cancel
            End If
            iRes = RhUtil.RhinoGetInteger("Upper occupancy limit", True, iUpperLimit,
                                   iLowerLimit, iThreshold)
            If iRes <> IRhinoCommand.result.success Then
                Return IRhinoCommand.result.cancel
            End If

            Dim iQuadTree As New QuadTree(vServer)
            ' Only the sample threshold reaches the subdivision; the occupancy limits are applied
            ' afterwards to the finished leaves.
            iQuadTree.SubdivisionOptions.SampleThreshold = iThreshold

            If iQuadTree.ComputeSolution(True) = False Then
                Return IRhinoCommand.result.cancel
            End If

            Dim iLeaves As New SmartArray(Of QuadTreeBranch)
            iQuadTree.Root.AppendLeafBranches(iLeaves)

            ' Sort out the occupancy limits
            For i As Integer = 0 To iLeaves.Count - 1
                ' Leaves outside the inclusive range are set to Nothing in place and removed later
                ' by RemoveNulls, so the indices stay valid while the loop runs.
                If iLeaves(i).IndexServer.Count < iLowerLimit Or iLeaves(i).IndexServer.Count > iUpperLimit Then
                    iLeaves(i) = Nothing
                End If
            Next
            iLeaves.RemoveNulls()

            Dim iLoops As SimpleArray(Of OnPolyline)
            iLoops = QuadTree.FindLoops(iLeaves, True)

            Dim op As OnPolyline
            For Each op In iLoops
                RhUtil.RhinoApp().ActiveDoc().AddCurveObject(New OnPolylineCurve(op))
            Next

            Return IRhinoCommand.result.success

        End Function

    End Class
End Namespace
