Imports RMA.OpenNURBS
Imports System.Windows.Forms
Imports RMA.Rhino
Imports System.Math
Imports PointConstruct.RhLib.Math
Imports PointConstruct.RhLib.Collections

Namespace Components
    Namespace BinaryTree

        ''' <summary>
        ''' Elements inherit IComparable so that collections of them can be sorted.
        ''' </summary>
        Public Interface IRecursiveElement
            Inherits IComparable
            'Base properties

            Enum RecursiveContinuation
                ''' <summary>
                ''' The numbering starts at 1, so an unset value of 0 matches no member. An
                ''' uninitialised result is never read as Continue.
                ''' </summary>
                [Continue] = 1
                AbortBranch = 2
                AbortProcess = 3
            End Enum

            Enum SubDEvent
                ''' <summary>
                ''' The numbering starts at 1 here too, so 0 stays outside every named event.
                ''' </summary>
                SampleCount = 1
                BranchSize = 2
            End Enum

            ReadOnly Property Size() As Double
            ReadOnly Property SizeLinear() As Double
            Property Colour() As OnColor
            Property RecursionDepth() As Integer
            Property VertexServer() As VertexServer
            ''' <summary>
            ''' The element indexes points by way of this shared index array and the VertexServer.
            ''' </summary>
            Property IndexServer() As SmartInt32Array
            ReadOnly Property DownstreamBranchCount() As Integer

            ReadOnly Property Occupancy() As Integer
            ReadOnly Property MaxOccupancy() As Integer
            ReadOnly Property Saturation() As Double
            ReadOnly Property IsSaturated() As Boolean

            ReadOnly Property IsTwig() As Boolean
            ReadOnly Property IsLeaf() As Boolean
            ReadOnly Property IsRoot() As Boolean

            Sub NormalizeBranch()

            ReadOnly Property Center() As On3dPoint
            ''' <summary>
            ''' Returns average point for all points indexed in the point cross reference array, or the Box Centre, if no points are indexed
            ''' </summary>
            ''' <remarks></remarks>
            ReadOnly Property AveragePoint() As On3dPoint

            ''' <summary>
            ''' Determines if a point is within this object's containing box
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Function ContainsPoint(ByVal iPt As IOn3dPoint) As Boolean

            ''' <summary>
            ''' This overload takes single-precision points, so callers need not convert them to
            ''' IOn3dPoint first.
            ''' </summary>
            Function ContainsPoint(ByVal iPt As IOn3fPoint) As Boolean

            Function GetBRepForm() As OnBrep

            Function GetMeshForm() As OnMesh

            Function GetNurbForm() As OnCurve()

            ''' <summary>
            ''' This object will append it's meshing information to an existing mesh.
            ''' </summary>
            ''' <param name="Mesh"></param>
            ''' <remarks></remarks>
            Sub AppendToMesh(ByVal Mesh As OnMesh)

            Sub CollapseSaturatedBranches()

        End Interface

    End Namespace
End Namespace
