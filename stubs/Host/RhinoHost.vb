' Stand-in for the CAD host program: a console command line. It loads a plug-in assembly as the
' host does, registers its commands, and runs what is typed: command names, and the host's own
' lines that make geometry (Point, PointCloud, Polyline, Curve, PlaneSurface) or show it (List).
Imports System.Reflection
Imports RMA.OpenNURBS

Namespace Rhino

    Public NotInheritable Class RhinoHost
        Public Shared ReadOnly Commands As New SortedDictionary(Of String, MRhinoCommand)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        Public Shared Function Main(ByVal args() As String) As Integer
            If args.Length < 1 Then
                Console.Error.WriteLine("usage: mono RhinoStandIn.exe <path of the plug-in dll>")
                Return 2
            End If
            RhinoCommandLine.Start(Console.In, Console.Out, Console.IsInputRedirected)
            LoadPlugIn(args(0))
            Run()
            Return 0
        End Function

        ''' <summary>
        ''' Creates the utility plug-in, calls OnLoadPlugIn and registers every command class.
        ''' </summary>
        Public Shared Function LoadPlugIn(ByVal path As String) As MRhinoUtilityPlugIn
            Dim asm As Assembly = Assembly.LoadFrom(path)
            Dim plugIn As MRhinoUtilityPlugIn = Nothing
            Commands.Clear()
            For Each t As Type In asm.GetTypes()
                If t.IsAbstract Then Continue For
                If t.IsSubclassOf(GetType(MRhinoUtilityPlugIn)) Then plugIn = DirectCast(Activator.CreateInstance(t), MRhinoUtilityPlugIn)
                If t.IsSubclassOf(GetType(MRhinoCommand)) Then
                    Dim command As MRhinoCommand = DirectCast(Activator.CreateInstance(t), MRhinoCommand)
                    Commands(command.EnglishCommandName()) = command
                End If
            Next
            If plugIn Is Nothing Then Throw New InvalidOperationException("No plug-in class in " & path)
            If plugIn.OnLoadPlugIn() <> 1 Then Throw New InvalidOperationException(plugIn.PlugInName() & " did not load")
            RhinoCommandLine.WriteLine(String.Format("Loaded plug-in {0} {1}", plugIn.PlugInName(), plugIn.PlugInVersion()))
            RhinoCommandLine.WriteLine(String.Format("{0} commands: {1}", Commands.Count, String.Join(" ", New List(Of String)(Commands.Keys).ToArray())))
            Return plugIn
        End Function

        Public Shared Sub Run()
            Do
                RhinoCommandLine.Write("Command: ")
                Dim line As String = RhinoCommandLine.ReadLine()
                If line Is Nothing Then
                    RhinoCommandLine.WriteLine("")
                    Return
                End If
                If Not Execute(line.Trim()) Then Return
            Loop
        End Sub

        ''' <summary>
        ''' Runs one line typed at the Command prompt; False for Exit.
        ''' </summary>
        Public Shared Function Execute(ByVal line As String) As Boolean
            If line.Length = 0 Then Return True
            Dim words() As String = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim doc As MRhinoDoc = RhUtil.RhinoApp().ActiveDoc()
            Dim points As New On3dPointArray()
            For i As Integer = 1 To words.Length - 1
                Dim p As On3dPoint = MRhinoGetPoint.ParsePoint(words(i))
                If p IsNot Nothing Then points.Append(p)
            Next
            Dim added As MRhinoObject = Nothing
            Select Case words(0).ToLowerInvariant()
                Case "exit"
                    Return False
                Case "list"
                    SyncLock doc.m_Objects
                        For Each obj As MRhinoObject In doc.m_Objects : RhinoCommandLine.WriteLine(Describe(obj)) : Next
                    End SyncLock
                    Return True
                ' The geometry lines take their points only from the rest of the same line and
                ' never prompt for them. A wrong count adds nothing and prints the could-not-make
                ' message, where Rhino's own commands would prompt for the missing points.
                Case "point"
                    If points.Count = 1 Then added = doc.AddPointObject(points(0))
                Case "pointcloud"
                    If points.Count > 0 Then added = doc.AddPointCloudObject(points)
                Case "polyline"
                    If points.Count > 1 Then added = doc.AddCurveObject(New OnPolyline(points))
                Case "curve"
                    Dim nurbs As New OnNurbsCurve()
                    If nurbs.CreateClampedUniformNurbs(3, 4, points.ToArray()) Then added = doc.AddCurveObject(nurbs)
                Case "planesurface"
                    If points.Count = 2 Then added = doc.AddSurfaceObject(New OnPlaneSurface(points(0), points(1)))
                Case Else
                    ' Only the first word reaches the command and the rest of the line is dropped.
                    ' Rhino's command line takes a space as Enter, so there the later words would
                    ' answer the command's prompts.
                    RunCommand(words(0))
                    Return True
            End Select
            If added Is Nothing Then
                RhinoCommandLine.WriteLine("Could not make " & words(0) & " from """ & line & """.")
            Else
                RhinoCommandLine.WriteLine("Added " & Describe(added))
            End If
            Return True
        End Function

        Public Shared Function RunCommand(ByVal name As String) As IRhinoCommand.result
            Dim command As MRhinoCommand = Nothing
            If Not Commands.TryGetValue(name, command) Then
                RhinoCommandLine.WriteLine("Unknown command: " & name)
                Return IRhinoCommand.result.unknown_command
            End If
            Dim rc As IRhinoCommand.result
            Try
                rc = command.RunCommand(New IRhinoCommandContext())
            Catch ex As Exception
                RhinoCommandLine.WriteLine(String.Format("{0} failed: {1}", command.EnglishCommandName(), ex))
                rc = IRhinoCommand.result.failure
            End Try
            RhinoCommandLine.WriteLine(String.Format("{0}: {1}", command.EnglishCommandName(), rc))
            Return rc
        End Function

        Public Shared Function Describe(ByVal obj As IRhinoObject) As String
            Dim group As String = RhUtil.RhinoApp().ActiveDoc().GroupName(obj)
            Return String.Format("{0} {1}{2}", obj.m_Id, obj.Geometry().Describe(), If(group.Length > 0, " group=""" & group & """", ""))
        End Function
    End Class

End Namespace
