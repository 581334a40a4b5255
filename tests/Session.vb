Imports RMA.OpenNURBS
Imports RMA.Rhino

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs typed lines through the host's command line with the plug-in loaded, in a new document.
''' </summary>
Public Module Session
    Public ReadOnly PlugInPath As String = GetType(PointConstruct.Plugin.PointConstructPlugIn).Assembly.Location

    Public Function Run(ByVal ParamArray lines() As String) As String
        RhUtil.RhinoApp().NewDocument()
        Dim output As New IO.StringWriter()
        RhinoCommandLine.Start(New IO.StringReader(String.Join(vbLf, lines) & vbLf), output, True)
        RhinoHost.LoadPlugIn(PlugInPath)
        RhinoHost.Run()
        Return output.ToString()
    End Function

    Public Function Objects() As List(Of MRhinoObject)
        Return RhUtil.RhinoApp().ActiveDoc().m_Objects
    End Function

    Public Function Geometry(Of T As OnGeometry)(ByVal id As Integer) As T
        Return DirectCast(RhUtil.RhinoApp().ActiveDoc().FindObject(id).Geometry(), T)
    End Function

    Public Function Points(ByVal pline As OnPolylineCurve) As List(Of String)
        Return pline.m_pline.Select(Function(p) p.ToString()).ToList()
    End Function
End Module
