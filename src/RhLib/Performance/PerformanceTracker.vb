' Measures elapsed wall-clock time across pause and resume cycles and, on Stop, hands a formatted
' message to an optional display delegate. A tracker starts running by default. Pause folds the
' current run into the stored total, Resume begins a new run, and Duration adds any running span
' to that total without changing state. DurationMessage turns the total into whole milliseconds,
' and the two shared Display methods match the delegate signature for showing that message in a
' message box or on the Rhino command line.
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports System.Math

Namespace RhLib.Performance
    ''' <summary>
    ''' Times work in DateTime ticks of 100 ns. m_StartTicks holds the tick count when the current
    ''' run began, with 0 meaning paused. m_Duration holds the ticks gathered over earlier runs.
    ''' </summary>
    Public Class PerformanceTracker
        Protected m_StartTicks As Long = 0
        Protected m_Duration As Long = 0
        Protected m_Tag As String
        Protected m_Delegate As DisplayTrackerDuration

        Public Delegate Sub DisplayTrackerDuration(ByVal iMessage As String)

        ''' <summary>
        ''' With Start set to False the tracker is created paused, so Duration stays 0 until Resume
        ''' is called.
        ''' </summary>
        Sub New(ByVal nTag As String, Optional ByVal Start As Boolean = True)
            m_Tag = nTag

            If Start Then
                m_StartTicks = System.DateTime.Now.Ticks
            End If
        End Sub

        Sub New(ByVal nTag As String, ByVal iDisplayDelegate As DisplayTrackerDuration, Optional ByVal Start As Boolean = True)
            Me.New(nTag, Start)
            m_Delegate = iDisplayDelegate
        End Sub

        Public ReadOnly Property Duration() As Long
            Get

                If IsPaused Then
                    Return m_Duration
                Else
                    ' Example: 20000 stored ticks plus a run begun 10000 ticks ago gives 30000
                    ' ticks, which is 3 ms.
                    Return m_Duration + (DateTime.Now.Ticks - m_StartTicks)
                End If
            End Get
        End Property

        Public ReadOnly Property IsPaused() As Boolean
            Get
                Return (m_StartTicks = 0)
            End Get
        End Property

        Public Sub Pause()
            If IsPaused Then Exit Sub
            ' Duration must be read before m_StartTicks is cleared, or the current run would be
            ' lost.
            m_Duration = Duration
            m_StartTicks = 0

        End Sub

        Public Sub [Resume]()
            If Not IsPaused Then Exit Sub
            m_StartTicks = DateTime.Now.Ticks

        End Sub

        Public Sub [Stop]()
            ' Stop only pauses, so a later Resume keeps adding to the same total instead of
            ' starting again from zero.
            Pause()
            If m_Delegate IsNot Nothing Then
                Me.m_Delegate(Me.DurationMessage)
            End If
        End Sub

        Public ReadOnly Property DurationMessage() As String
            Get
                Dim iTimeTaken As TimeSpan = New TimeSpan(Duration)
                ' Convert.ToInt64 rounds the millisecond value to a whole number, so a duration of
                ' 1.6 ms is reported as 2ms.
                Return String.Format("{0} took {1}ms", Me.m_Tag, System.Convert.ToInt64(iTimeTaken.TotalMilliseconds))
            End Get
        End Property

        Public Shared Sub DisplayMessageBox(ByVal iMessage As String)
            MsgBox(iMessage, MsgBoxStyle.Information, "NorvaTra performace")
        End Sub

        Public Shared Sub DisplayRhinoCommandLine(ByVal iMessage As String)
            RhUtil.RhinoApp().Print(iMessage & vbCrLf)
        End Sub
    End Class
End Namespace
