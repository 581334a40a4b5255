' Stand-in for the CAD host's SDK (RMA.Rhino): plug-ins, commands and their result codes.
Namespace Rhino

    Public Class IRhinoCommand
        Public Enum result
            success = 0
            cancel = 1
            [nothing] = 2
            failure = 3
            unknown_command = 4
            exit_rhino = &HFFFFFFF
        End Enum
    End Class

    Public Class IRhinoCommandContext
    End Class

    Public MustInherit Class MRhinoCommand
        Inherits IRhinoCommand
        Public MustOverride Function CommandUUID() As Guid
        Public MustOverride Function EnglishCommandName() As String
        Public MustOverride Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
    End Class

    Public MustInherit Class MRhinoTestCommand
        Inherits MRhinoCommand
    End Class

    Public MustInherit Class MRhinoUtilityPlugIn
        Public MustOverride Function PlugInID() As Guid
        Public MustOverride Function PlugInName() As String
        Public MustOverride Function PlugInVersion() As String
        Public Overridable Function OnLoadPlugIn() As Integer
            Return 1
        End Function
    End Class

    Public MustInherit Class MRhinoPlugInAttributes
        Public Overridable Function Organization() As String
            Return ""
        End Function
        Public Overridable Function Address() As String
            Return ""
        End Function
        Public Overridable Function Country() As String
            Return ""
        End Function
        Public Overridable Function Phone() As String
            Return ""
        End Function
        Public Overridable Function Fax() As String
            Return ""
        End Function
        Public Overridable Function UpdateURL() As String
            Return ""
        End Function
        Public Overridable Function Email() As String
            Return ""
        End Function
        Public Overridable Function Website() As String
            Return ""
        End Function
    End Class

End Namespace
