' Stand-in for the CAD host's SDK (RMA.Rhino): the getters. Each prints its prompt with its
' options and takes the next line of the command line: an empty line is Enter, Esc cancels, an
' option's name picks it, a number is a number, x,y,z is a point, ids or All select objects,
' other text is a string where strings are accepted.
Imports System.Globalization
Imports RMA.OpenNURBS

Namespace Rhino

    ''' <summary>
    ''' Every getter here reads only typed lines through RhinoCommandLine and loops in Ask until a
    ''' line gives an answer. It never takes a mouse pick in a viewport and never draws there,
    ''' unlike the host's getters. Esc arrives as a typed word, not as a key press.
    ''' </summary>
    Public Class IRhinoGet
        Public Enum result
            no_result = 0
            cancel = 1
            [nothing] = 2
            [option] = 3
            number = 4
            color = 5
            undo = 6
            miss = 7
            point = 8
            [object] = 12
            [string] = 13
            timeout = 16
            distance = 17
            exit_rhino = &HFFFFFFF
        End Enum
    End Class

    Public Class IRhinoGetObject
        Public Enum GEOMETRY_TYPE_FILTER
            point_object = 1
            pointset_object = 2
            curve_object = 4
            surface_object = 8
            polysrf_object = 16
            mesh_object = 32
        End Enum
    End Class

    Public Class MRhinoCommandOptionName
        Public m_english_option_name As String
        Public m_local_option_name As String
        Public Sub New(ByVal english As String, Optional ByVal local As String = Nothing)
            m_english_option_name = english
            m_local_option_name = If(local, english)
        End Sub
    End Class

    Public Class MRhinoCommandOptionValue
        Public m_english_option_value As String
        Public Sub New(ByVal english As String)
            m_english_option_value = english
        End Sub
    End Class

    Public Class MRhinoGet
        ''' <summary>
        ''' What a getter's own parsing answers for a line it understood but refused.
        ''' </summary>
        Protected Const Retry As IRhinoGet.result = CType(-1, IRhinoGet.result)

        Protected m_Prompt As String = ""
        Protected m_Options As New List(Of KeyValuePair(Of MRhinoCommandOptionName, String))
        Protected m_AcceptNothing, m_AcceptNumber, m_AcceptString As Boolean
        Protected m_DefaultString As String = ""
        Protected m_DefaultNumber As Double = Double.NaN
        Protected m_Lower As Double = Double.NegativeInfinity
        Protected m_Upper As Double = Double.PositiveInfinity
        Protected m_Number As Double
        Protected m_String As String = ""
        Protected m_Option As MRhinoCommandOptionName
        Protected m_Result As IRhinoGet.result = IRhinoGet.result.no_result

        Public Sub SetCommandPrompt(ByVal prompt As String)
            m_Prompt = prompt
        End Sub
        Public Sub AcceptNothing(Optional ByVal bAccept As Boolean = True)
            m_AcceptNothing = bAccept
        End Sub
        Public Sub AcceptNumber(Optional ByVal bAccept As Boolean = True)
            m_AcceptNumber = bAccept
        End Sub
        Public Sub AcceptString(Optional ByVal bAccept As Boolean = True)
            m_AcceptString = bAccept
        End Sub
        Public Function AddCommandOption(ByVal name As MRhinoCommandOptionName) As Integer
            m_Options.Add(New KeyValuePair(Of MRhinoCommandOptionName, String)(name, Nothing))
            Return m_Options.Count
        End Function
        Public Function AddCommandOption(ByVal name As MRhinoCommandOptionName, ByVal value As MRhinoCommandOptionValue) As Integer
            m_Options.Add(New KeyValuePair(Of MRhinoCommandOptionName, String)(name, value.m_english_option_value))
            Return m_Options.Count
        End Function
        Public Function AddCommandOption(ByVal name As MRhinoCommandOptionName, ByVal number As Double) As Integer
            m_Options.Add(New KeyValuePair(Of MRhinoCommandOptionName, String)(name, number.ToString(CultureInfo.InvariantCulture)))
            Return m_Options.Count
        End Function
        Public Function AddCommandOptionToggle(ByVal name As MRhinoCommandOptionName, ByVal offValue As MRhinoCommandOptionValue, ByVal onValue As MRhinoCommandOptionValue, ByVal current As Boolean) As Integer
            m_Options.Add(New KeyValuePair(Of MRhinoCommandOptionName, String)(name, If(current, onValue, offValue).m_english_option_value))
            Return m_Options.Count
        End Function
        Public Sub ClearCommandOptions()
            m_Options.Clear()
        End Sub
        Public Sub SetDefaultNumber(ByVal number As Double)
            m_DefaultNumber = number
        End Sub
        Public Sub SetDefaultString(ByVal text As String)
            m_DefaultString = text
        End Sub
        Public Sub SetLowerLimit(ByVal limit As Double)
            m_Lower = limit
        End Sub
        Public Sub SetUpperLimit(ByVal limit As Double)
            m_Upper = limit
        End Sub

        Public Function [Option]() As MRhinoCommandOptionName
            Return m_Option
        End Function
        Public Function Number() As Double
            Return m_Number
        End Function
        Public Function [String]() As String
            Return m_String
        End Function
        Public Function GetResult() As IRhinoGet.result
            Return m_Result
        End Function

        Protected Function PromptLine() As String
            Dim text As String = m_Prompt
            If Not Double.IsNaN(m_DefaultNumber) Then
                text &= " <" & m_DefaultNumber.ToString(CultureInfo.InvariantCulture) & ">"
            ElseIf m_DefaultString.Length > 0 Then
                text &= " <" & m_DefaultString & ">"
            End If
            If m_Options.Count > 0 Then
                Dim parts As New List(Of String)
                For Each o As KeyValuePair(Of MRhinoCommandOptionName, String) In m_Options
                    parts.Add(If(o.Value Is Nothing, o.Key.m_english_option_name, o.Key.m_english_option_name & "=" & o.Value))
                Next
                text &= " ( " & String.Join("  ", parts.ToArray()) & " )"
            End If
            Return text & ": "
        End Function

        ''' <summary>
        ''' A number within the limits; outside them the getter says so and asks again.
        ''' </summary>
        Protected Function ParseNumber(ByVal text As String, ByVal answer As IRhinoGet.result) As IRhinoGet.result
            Dim value As Double
            If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return IRhinoGet.result.no_result
            If value < m_Lower Then
                RhinoCommandLine.WriteLine("Number must be at least " & m_Lower.ToString(CultureInfo.InvariantCulture) & ".")
                Return Retry
            ElseIf value > m_Upper Then
                RhinoCommandLine.WriteLine("Number must not be more than " & m_Upper.ToString(CultureInfo.InvariantCulture) & ".")
                Return Retry
            End If
            m_Number = value
            Return answer
        End Function

        ''' <summary>
        ''' Asks until a line gives an answer. parse reads what this kind of getter takes and
        ''' answers no_result for anything else.
        ''' </summary>
        Protected Function Ask(ByVal parse As Func(Of String, IRhinoGet.result)) As IRhinoGet.result
            Do
                RhinoCommandLine.Write(PromptLine())
                Dim line As String = RhinoCommandLine.ReadLine()
                If line Is Nothing Then
                    RhinoCommandLine.WriteLine("")
                    m_Result = IRhinoGet.result.cancel
                    Return m_Result
                End If
                Dim text As String = line.Trim()
                m_Result = Answer(text, parse)
                If m_Result <> Retry Then Return m_Result
            Loop
        End Function
        Private Function Answer(ByVal text As String, ByVal parse As Func(Of String, IRhinoGet.result)) As IRhinoGet.result
            If text.Length = 0 Then
                ' Enter with nothing picked also ends an object selection.
                If m_AcceptNothing OrElse TypeOf Me Is MRhinoGetObject Then Return IRhinoGet.result.[nothing]
                If Not Double.IsNaN(m_DefaultNumber) Then
                    Dim r As IRhinoGet.result = parse(m_DefaultNumber.ToString("R", CultureInfo.InvariantCulture))
                    If r <> IRhinoGet.result.no_result Then Return r
                End If
                Return Retry
            End If
            If String.Equals(text, "Esc", StringComparison.OrdinalIgnoreCase) Then Return IRhinoGet.result.cancel
            For Each o As KeyValuePair(Of MRhinoCommandOptionName, String) In m_Options
                If String.Equals(text, o.Key.m_english_option_name, StringComparison.OrdinalIgnoreCase) Then
                    m_Option = o.Key
                    Return IRhinoGet.result.[option]
                End If
            Next
            Dim parsed As IRhinoGet.result = parse(text)
            If parsed <> IRhinoGet.result.no_result Then Return parsed
            If m_AcceptString Then
                m_String = text
                Return IRhinoGet.result.[string]
            End If
            RhinoCommandLine.WriteLine("Unknown command option """ & text & """.")
            Return Retry
        End Function
        Protected Function NumberIfAccepted(ByVal text As String) As IRhinoGet.result
            If Not m_AcceptNumber Then Return IRhinoGet.result.no_result
            Return ParseNumber(text, IRhinoGet.result.number)
        End Function
    End Class

    Public Class MRhinoGetOption
        Inherits MRhinoGet
        Public Function GetOption() As IRhinoGet.result
            Return Ask(AddressOf NumberIfAccepted)
        End Function
    End Class

    Public Class MRhinoGetNumber
        Inherits MRhinoGet
        Public Function GetNumber() As IRhinoGet.result
            Return Ask(Function(text) ParseNumber(text, IRhinoGet.result.number))
        End Function
    End Class

    Public Class MRhinoGetInteger
        Inherits MRhinoGet
        Public Sub SetDefaultInteger(ByVal value As Integer)
            m_DefaultNumber = value
        End Sub
        Public Function GetInteger() As IRhinoGet.result
            Return Ask(Function(text)
                           Dim value As Integer
                           If Not Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then Return IRhinoGet.result.no_result
                           Return ParseNumber(text, IRhinoGet.result.number)
                       End Function)
        End Function
    End Class

    Public Class MRhinoGetDistance
        Inherits MRhinoGet
        Protected m_Distance As Double
        Public Sub SetDefault(ByVal distance As Double)
            m_DefaultNumber = distance
        End Sub
        ''' <summary>
        ''' A typed number is a number where numbers are accepted, otherwise the distance.
        ''' </summary>
        Public Function GetDistance() As IRhinoGet.result
            Return Ask(Function(text)
                           Dim r As IRhinoGet.result = ParseNumber(text, If(m_AcceptNumber, IRhinoGet.result.number, IRhinoGet.result.distance))
                           If r = IRhinoGet.result.distance Then m_Distance = m_Number
                           Return r
                       End Function)
        End Function
        Public ReadOnly Property Distance() As Double
            Get
                Return m_Distance
            End Get
        End Property
    End Class

    Public Class MRhinoGetString
        Inherits MRhinoGet
        Protected m_WaitSeconds As Double
        Private Shared s_LastWaitPrompt As String

        Public Sub SetWaitDuration(ByVal seconds As Double)
            m_WaitSeconds = seconds
        End Sub
        ''' <summary>
        ''' With a wait duration, the prompt is shown when it changes and the getter answers
        ''' timeout unless Esc is the line waiting within that time.
        ''' </summary>
        Public Function GetString() As IRhinoGet.result
            If m_WaitSeconds > 0 Then
                If m_Prompt <> s_LastWaitPrompt Then RhinoCommandLine.WriteLine(m_Prompt) : s_LastWaitPrompt = m_Prompt
                Dim waiting As String = RhinoCommandLine.Peek(m_WaitSeconds)
                If waiting IsNot Nothing AndAlso String.Equals(waiting.Trim(), "Esc", StringComparison.OrdinalIgnoreCase) Then
                    RhinoCommandLine.ReadLine()
                    m_Result = IRhinoGet.result.cancel
                Else
                    m_Result = IRhinoGet.result.timeout
                End If
                Return m_Result
            End If
            Return Ask(Function(text)
                           m_String = text
                           Return IRhinoGet.result.[string]
                       End Function)
        End Function
    End Class

    Public Class MRhinoGetPoint
        Inherits MRhinoGet
        Protected m_Point As On3dPoint
        Protected m_BasePoint As On3dPoint
        Protected m_Constraint As OnPlane

        Public Sub SetBasePoint(ByVal p As IOn3dPoint)
            m_BasePoint = New On3dPoint(p)
        End Sub
        Public Function BasePoint() As On3dPoint
            Return m_BasePoint
        End Function
        ''' <summary>
        ''' Only the base point is recorded here, and bShowDistance is ignored. Rhino also draws a
        ''' line from this point to the cursor while the user picks.
        ''' </summary>
        Public Sub DrawLineFromPoint(ByVal p As IOn3dPoint, ByVal bShowDistance As Boolean)
            SetBasePoint(p)
        End Sub
        ''' <summary>
        ''' The plane only moves typed points to their closest point on it, since no mouse point
        ''' exists in this stub.
        ''' </summary>
        Public Function Constrain(ByVal plane As OnPlane) As Boolean
            m_Constraint = New OnPlane(plane)
            Return True
        End Function
        Public Function Point() As On3dPoint
            Return m_Point
        End Function

        Public Overridable Sub OnMouseMove(ByVal vp As MRhinoViewport, ByVal nFlags As UInt32, ByVal point As IOn3dPoint, ByVal view_wnd_point As Drawing.Point)
        End Sub
        Public Overridable Sub DynamicDraw(ByVal hdc As IntPtr, ByVal viewport As MRhinoViewport, ByVal pt As IOn3dPoint)
        End Sub

        ''' <summary>
        ''' A typed point is picked as it is: the mouse does not move, so OnMouseMove and
        ''' DynamicDraw are not called.
        ''' </summary>
        Public Function GetPoint() As IRhinoGet.result
            Return Ask(Function(text)
                           Dim p As On3dPoint = ParsePoint(text)
                           If p Is Nothing Then Return NumberIfAccepted(text)
                           If m_Constraint IsNot Nothing Then p = m_Constraint.ClosestPointTo(p)
                           m_Point = p
                           Return IRhinoGet.result.point
                       End Function)
        End Function

        ''' <summary>
        ''' x,y,z or x,y (z = 0); Nothing for anything else.
        ''' </summary>
        Public Shared Function ParsePoint(ByVal text As String) As On3dPoint
            Dim parts() As String = text.Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return Nothing
            Dim c(2) As Double
            For i As Integer = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, c(i)) Then Return Nothing
            Next
            Return New On3dPoint(c(0), c(1), c(2))
        End Function
    End Class

    Public Class MRhinoGetObject
        Inherits MRhinoGet
        Protected m_Filter As Integer
        Protected m_Selected As New List(Of MRhinoObject)

        Public Sub SetGeometryFilter(ByVal filter As IRhinoGetObject.GEOMETRY_TYPE_FILTER)
            m_Filter = filter
        End Sub
        ''' <summary>
        ''' These switches are empty here and change nothing. In Rhino they govern whether
        ''' preselected objects count, whether picking goes on after them, the press-Enter-when-done
        ''' prompt and transparent commands.
        ''' </summary>
        Public Sub EnablePreSelect(ByVal bEnable As Boolean)
        End Sub
        Public Sub EnablePostSelect(ByVal bEnable As Boolean)
        End Sub
        Public Sub EnablePressEnterWhenDonePrompt(ByVal bEnable As Boolean)
        End Sub
        Public Sub EnableTransparentCommands(ByVal bEnable As Boolean)
        End Sub
        Public Function ObjectCount() As Integer
            Return m_Selected.Count
        End Function
        Public Function [Object](ByVal index As Integer) As IRhinoObjRef
            Return New IRhinoObjRef(m_Selected(index))
        End Function

        Private Function Passes(ByVal obj As MRhinoObject) As Boolean
            Return m_Filter = 0 OrElse (CInt(obj.Geometry().ObjectType()) And m_Filter) <> 0
        End Function

        ''' <summary>
        ''' All, or object ids separated by spaces; at least min of them, at most max unless max is 0.
        ''' </summary>
        Public Function GetObjects(ByVal min As Integer, ByVal max As Integer) As IRhinoGet.result
            Return Ask(Function(text)
                           Dim doc As MRhinoDoc = RhUtil.RhinoApp().ActiveDoc()
                           Dim picked As New List(Of MRhinoObject)
                           If String.Equals(text, "All", StringComparison.OrdinalIgnoreCase) Then
                               SyncLock doc.m_Objects
                                   picked = doc.m_Objects.FindAll(AddressOf Passes)
                               End SyncLock
                           Else
                               For Each word As String In text.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                                   Dim id As Integer
                                   If Not Integer.TryParse(word, id) Then Return NumberIfAccepted(text)
                                   Dim obj As MRhinoObject = doc.FindObject(id)
                                   If obj Is Nothing OrElse Not Passes(obj) Then
                                       RhinoCommandLine.WriteLine("Object " & word & " cannot be selected here.")
                                       Return Retry
                                   End If
                                   If Not picked.Contains(obj) Then picked.Add(obj)
                               Next
                           End If
                           If picked.Count < Math.Max(1, min) OrElse (max > 0 AndAlso picked.Count > max) Then
                               RhinoCommandLine.WriteLine(String.Format("{0} object(s) selected; this needs {1}{2}.", picked.Count, Math.Max(1, min), If(max > 0, " to " & max, " or more")))
                               Return Retry
                           End If
                           m_Selected = picked
                           Return IRhinoGet.result.[object]
                       End Function)
        End Function
    End Class

End Namespace
