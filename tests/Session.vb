Imports RMA.OpenNURBS
Imports RMA.Rhino

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs typed lines through the host's command line with the plug-in loaded, in a new document.
''' </summary>
Public Module Session
    Public ReadOnly PlugInPath As String = GetType(PointConstruct.Plugin.PointConstructPlugIn).Assembly.Location

    ''' <summary>
    ''' A line "&lt;wait&gt;" is not typed: the input pauses there for two seconds, as a user who
    ''' works in a window before typing on.
    ''' </summary>
    Public Function Run(ByVal ParamArray lines() As String) As String
        RhUtil.RhinoApp().NewDocument()
        Dim output As New IO.StringWriter()
        RhinoCommandLine.Start(New PausingReader(lines), output, True)
        RhinoHost.LoadPlugIn(PlugInPath)
        RhinoHost.Run()
        Return output.ToString()
    End Function

    Private Class PausingReader
        Inherits IO.TextReader
        Private ReadOnly m_Lines As New Queue(Of String)
        Public Sub New(ByVal lines() As String)
            For Each line As String In lines : m_Lines.Enqueue(line) : Next
        End Sub
        Public Overrides Function ReadLine() As String
            If m_Lines.Count = 0 Then Return Nothing
            Dim line As String = m_Lines.Dequeue()
            If line <> "<wait>" Then Return line
            Threading.Thread.Sleep(2000)
            Return ReadLine()
        End Function
    End Class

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
