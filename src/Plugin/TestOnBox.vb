' Test command that builds a 10×10×10 axis-aligned box brep with ON_BrepBox from eight corner
' points, adds it to the active document and redraws.
Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Plugin
Public Class TestOnBox
    Inherits MRhinoTestCommand

    Public Overrides Function CommandUUID() As Guid

        Return New Guid("{4C21AF0A-6526-4CDA-A546-8D033FFF76F8}")

    End Function

    Public Overrides Function EnglishCommandName() As String

        Return "TestOn_BRepBox"

    End Function

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result

        Dim P0, P1 As On3dPoint
        P0 = New On3dPoint(0.0, 0.0, 0.0)
        P1 = New On3dPoint(10.0, 0.0, 0.0)
        Dim P3 As On3dPoint = New On3dPoint(10.0, 10.0, 0.0)
        Dim P4 As On3dPoint = New On3dPoint(0.0, 10.0, 0.0)

        Dim P5 As On3dPoint = New On3dPoint(0.0, 0.0, 10.0)
        Dim P6 As On3dPoint = New On3dPoint(10.0, 0.0, 10.0)
        Dim P7 As On3dPoint = New On3dPoint(10.0, 10.0, 10.0)
        Dim P8 As On3dPoint = New On3dPoint(0.0, 10.0, 10.0)

        ' The array holds the z=0 square counter-clockwise from the origin, then the z=10 square
        ' in the same order, which is the bottom-then-top corner order ON_BrepBox takes.
        Dim P_s(7) As On3dPoint
        P_s(0) = P0 : P_s(1) = P1 : P_s(2) = P3 : P_s(3) = P4

        P_s(4) = P5 : P_s(5) = P6 : P_s(6) = P7 : P_s(7) = P8

        Dim brep1 As OnBrep = OnUtil.ON_BrepBox(P_s)

        RhUtil.RhinoApp().ActiveDoc().AddBrepObject(brep1)
        RhUtil.RhinoApp().ActiveDoc().Regen()

        Return IRhinoCommand.result.success


    End Function

End Class
End Namespace
