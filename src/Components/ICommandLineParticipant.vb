' Declares what an object must provide to take part in a Rhino get operation: Participate receives
' the MRhinoGet, and each Respond function takes one kind of result and returns a Boolean.
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports System.Math

Namespace Components
    Public Interface ICommandLineParticipant
        Sub Participate(ByVal iGetter As MRhinoGet)
        Function RespondToNonCanonicalResult(ByVal iGetter As MRhinoGet) As Boolean
        Function RespondToOption(ByVal iGetter As MRhinoGet) As Boolean
        Function RespondToString(ByVal iString As String) As Boolean
        Function RespondToNumber(ByVal iNumber As Double) As Boolean
    End Interface

End Namespace
