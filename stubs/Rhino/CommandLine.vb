' Stand-in for the CAD host (RMA.Rhino): its command line. Lines are read on a background thread
' into a queue, so a getter can wait for the next line, look at it without taking it, or find
' a line that RunScript put in front. Windows Forms messages are pumped while a getter waits.
Namespace Rhino

    Public NotInheritable Class RhinoCommandLine
        Private Shared ReadOnly s_Lines As New LinkedList(Of String)
        Private Shared s_Ended As Boolean = True
        Private Shared s_Generation As Integer
        Private Shared s_Output As IO.TextWriter = Console.Out
        ''' <summary>
        ''' Writes each line taken after its prompt, for input that is not typed at a terminal.
        ''' </summary>
        Public Shared Echo As Boolean

        Private Sub New()
        End Sub

        Public Shared Sub Start(ByVal input As IO.TextReader, ByVal output As IO.TextWriter, ByVal bEcho As Boolean)
            Dim generation As Integer
            SyncLock s_Lines
                s_Lines.Clear() : s_Ended = False
                s_Generation += 1 : generation = s_Generation
            End SyncLock
            s_Output = output : Echo = bEcho
            Dim reader As New Threading.Thread(Sub() ReadAll(input, generation))
            reader.IsBackground = True
            reader.Start()
        End Sub
        Private Shared Sub ReadAll(ByVal input As IO.TextReader, ByVal generation As Integer)
            Dim line As String
            Do
                line = input.ReadLine()
                SyncLock s_Lines
                    If generation <> s_Generation Then Return
                    If line Is Nothing Then s_Ended = True Else s_Lines.AddLast(line)
                    Threading.Monitor.PulseAll(s_Lines)
                End SyncLock
            Loop Until line Is Nothing
        End Sub

        ''' <summary>
        ''' Puts text in front of the waiting lines, as if typed next.
        ''' </summary>
        Public Shared Sub Insert(ByVal text As String)
            SyncLock s_Lines
                s_Lines.AddFirst(text)
                Threading.Monitor.PulseAll(s_Lines)
            End SyncLock
        End Sub

        ''' <summary>
        ''' The next line, waiting for it as long as it takes; Nothing at the end of input.
        ''' </summary>
        Public Shared Function ReadLine() As String
            Dim line As String = Peek(Double.PositiveInfinity)
            SyncLock s_Lines
                If s_Lines.Count > 0 Then s_Lines.RemoveFirst()
            End SyncLock
            If line IsNot Nothing AndAlso Echo Then WriteLine(line)
            Return line
        End Function

        ''' <summary>
        ''' The next line without taking it, or Nothing when none comes within the time.
        ''' </summary>
        Public Shared Function Peek(ByVal seconds As Double) As String
            Dim deadline As DateTime = If(Double.IsInfinity(seconds), DateTime.MaxValue, DateTime.Now.AddSeconds(seconds))
            Do
                SyncLock s_Lines
                    If s_Lines.Count > 0 Then Return s_Lines.First.Value
                    If s_Ended OrElse DateTime.Now >= deadline Then Return Nothing
                    Threading.Monitor.Wait(s_Lines, 20)
                End SyncLock
                If Windows.Forms.Application.OpenForms.Count > 0 Then Windows.Forms.Application.DoEvents()
            Loop
        End Function

        Public Shared Sub Write(ByVal text As String)
            SyncLock s_Output
                s_Output.Write(text)
                s_Output.Flush()
            End SyncLock
        End Sub
        Public Shared Sub WriteLine(ByVal text As String)
            Write(text & Environment.NewLine)
        End Sub
    End Class

End Namespace
