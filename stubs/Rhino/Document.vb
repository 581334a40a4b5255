' Stand-in for the CAD host's SDK (RMA.Rhino): the application, its one document, the objects it
' stores with their ids, attributes and geometry, the group and layer tables, and RhUtil.
Imports RMA.OpenNURBS

Namespace Rhino

    Public Class IRhinoObject
        Protected m_Geometry As OnGeometry
        Public m_Id As Integer
        Public m_Attributes As New MRhinoObjectAttributes()

        Public Function Geometry() As OnGeometry
            Return m_Geometry
        End Function
        Public Function BoundingBox() As OnBoundingBox
            Return m_Geometry.BoundingBox()
        End Function
    End Class

    Public Class MRhinoObject
        Inherits IRhinoObject
        Public Sub New()
        End Sub
        Friend Sub New(ByVal geometry As OnGeometry)
            m_Geometry = geometry
        End Sub
    End Class

    Public Class MRhinoCurveObject
        Inherits MRhinoObject
        Public m_GripsOn As Boolean
        Friend Sub New(ByVal curve As OnCurve)
            MyBase.New(curve)
        End Sub
        Public Function EnableGrips(ByVal bGripsOn As Boolean) As Boolean
            m_GripsOn = bGripsOn
            Return True
        End Function
    End Class

    Public Class MRhinoMeshObject
        Inherits MRhinoObject
        Public Function SetMesh(ByVal mesh As OnMesh) As Boolean
            m_Geometry = mesh
            Return True
        End Function
    End Class

    Public Class MRhinoTextDot
        Inherits MRhinoObject
        Public Sub New()
            MyBase.New(New OnTextDot())
        End Sub
        Public Sub SetPoint(ByVal p As On3dPoint)
            DirectCast(m_Geometry, OnTextDot).SetPoint(p)
        End Sub
        Public Sub SetTextString(ByVal text As String)
            DirectCast(m_Geometry, OnTextDot).SetTextString(text)
        End Sub
        Public Sub SetDot(ByVal dot As OnTextDot)
            m_Geometry = dot
        End Sub
    End Class

    ''' <summary>
    ''' A reference to a document object; each accessor gives its geometry when it is of that kind.
    ''' </summary>
    Public Class IRhinoObjRef
        Protected m_Object As IRhinoObject
        Public Sub New(ByVal obj As IRhinoObject)
            m_Object = obj
        End Sub
        Public Function [Object]() As IRhinoObject
            Return m_Object
        End Function
        Public ReadOnly Property Curve() As IOnCurve
            Get
                Return TryCast(m_Object.Geometry(), IOnCurve)
            End Get
        End Property
        Public ReadOnly Property Surface() As IOnSurface
            Get
                Return TryCast(m_Object.Geometry(), IOnSurface)
            End Get
        End Property
        Public ReadOnly Property Point() As IOnPoint
            Get
                Return TryCast(m_Object.Geometry(), IOnPoint)
            End Get
        End Property
        Public ReadOnly Property PointCloud() As IOnPointCloud
            Get
                Return TryCast(m_Object.Geometry(), IOnPointCloud)
            End Get
        End Property
        Public ReadOnly Property Mesh() As IOnMesh
            Get
                Return TryCast(m_Object.Geometry(), IOnMesh)
            End Get
        End Property
    End Class

    Public Class MRhinoObjRef
        Inherits IRhinoObjRef
        Public Sub New(ByVal obj As MRhinoCurveObject)
            MyBase.New(obj)
        End Sub
    End Class

    Public Class MRhinoObjectAttributes
        Public m_layer_index As Integer
        Public m_wire_density As Integer = 1
        Public m_name As String = ""
        Public m_color As New OnColor()
        Public m_color_source As IOn.object_color_source
        Public m_group_list As New List(Of Integer)

        Public Sub [Default]()
            m_layer_index = 0 : m_wire_density = 1 : m_name = "" : m_color = New OnColor()
            m_color_source = IOn.object_color_source.color_from_layer
            m_group_list.Clear()
        End Sub
        Friend Function Copy() As MRhinoObjectAttributes
            Dim c As MRhinoObjectAttributes = DirectCast(MemberwiseClone(), MRhinoObjectAttributes)
            c.m_color = New OnColor(m_color)
            c.m_group_list = New List(Of Integer)(m_group_list)
            Return c
        End Function
        Public Sub AddToGroup(ByVal groupIndex As Integer)
            If Not m_group_list.Contains(groupIndex) Then m_group_list.Add(groupIndex)
        End Sub
        Public Sub SetColorSource(ByVal source As IOn.object_color_source)
            m_color_source = source
        End Sub
    End Class

    Public Class MRhinoGroupTable
        Public m_Groups As New List(Of OnGroup)
        Public Function AddGroup(ByVal group As OnGroup) As Integer
            m_Groups.Add(group)
            Return m_Groups.Count - 1
        End Function
    End Class

    Public Class MRhinoLayerTable
        Public ReadOnly Property CurrentLayerIndex() As Integer
            Get
                ' Always 0 here; in Rhino this is whichever layer is current, which the user can
                ' change.
                Return 0
            End Get
        End Property
    End Class

    Public Class MRhinoDoc
        Public m_Objects As New List(Of MRhinoObject)
        Public m_group_table As New MRhinoGroupTable()
        Public m_layer_table As New MRhinoLayerTable()
        Public m_UndoRecording As Boolean = True
        Protected m_NextId As Integer = 1

        Friend Function Add(Of T As MRhinoObject)(ByVal obj As T, ByVal attributes As MRhinoObjectAttributes) As T
            SyncLock m_Objects
                obj.m_Id = m_NextId : m_NextId += 1
                If attributes IsNot Nothing Then obj.m_Attributes = attributes.Copy()
                m_Objects.Add(obj)
            End SyncLock
            Return obj
        End Function

        Public Function AddCurveObject(ByVal curve As OnCurve, Optional ByVal attributes As MRhinoObjectAttributes = Nothing) As MRhinoCurveObject
            ' The curve object stores the curve itself, not a copy, so later changes made through
            ' the caller's reference show in the document; the same holds for AddBrepObject and
            ' AddSurfaceObject, while Rhino's add methods store copies of the geometry.
            Return Add(New MRhinoCurveObject(curve), attributes)
        End Function
        Public Function AddCurveObject(ByVal pline As OnPolyline, Optional ByVal attributes As MRhinoObjectAttributes = Nothing) As MRhinoCurveObject
            Return AddCurveObject(New OnPolylineCurve(pline), attributes)
        End Function
        Public Function AddCurveObject(ByVal line As OnLine, Optional ByVal attributes As MRhinoObjectAttributes = Nothing) As MRhinoCurveObject
            Return AddCurveObject(New OnLineCurve(line), attributes)
        End Function
        Public Function AddCurveObject(ByVal circle As OnCircle, Optional ByVal attributes As MRhinoObjectAttributes = Nothing) As MRhinoCurveObject
            Return AddCurveObject(New OnArcCurve(circle), attributes)
        End Function
        Public Function AddBrepObject(ByVal brep As OnBrep, Optional ByVal attributes As MRhinoObjectAttributes = Nothing) As MRhinoObject
            Return Add(New MRhinoObject(brep), attributes)
        End Function
        Public Function AddMeshObject(ByVal mesh As OnMesh, Optional ByVal attributes As MRhinoObjectAttributes = Nothing) As MRhinoMeshObject
            Dim obj As New MRhinoMeshObject()
            obj.SetMesh(New OnMesh(mesh))
            Return Add(obj, attributes)
        End Function
        Public Function AddSurfaceObject(ByVal surface As IOnSurface, Optional ByVal attributes As MRhinoObjectAttributes = Nothing) As MRhinoObject
            Return Add(New MRhinoObject(surface), attributes)
        End Function
        Public Function AddPointCloudObject(ByVal pts As On3dPointArray, Optional ByVal attributes As MRhinoObjectAttributes = Nothing) As MRhinoObject
            Return Add(New MRhinoObject(New OnPointCloud(pts)), attributes)
        End Function
        Public Function AddPointObject(ByVal p As On3dPoint, Optional ByVal attributes As MRhinoObjectAttributes = Nothing) As MRhinoObject
            Return Add(New MRhinoObject(New OnPoint(p)), attributes)
        End Function
        Public Function AddObject(ByVal obj As MRhinoObject, Optional ByVal bReference As Boolean = False, Optional ByVal bInstanceDefinition As Boolean = False) As Boolean
            Add(obj, Nothing)
            Return True
        End Function
        Public Function DeleteObject(ByVal objRef As IRhinoObjRef) As Boolean
            SyncLock m_Objects
                Return m_Objects.Remove(DirectCast(objRef.Object(), MRhinoObject))
            End SyncLock
        End Function

        Public Function FindObject(ByVal id As Integer) As MRhinoObject
            SyncLock m_Objects
                Return m_Objects.Find(Function(o) o.m_Id = id)
            End SyncLock
        End Function
        Public Function GroupName(ByVal obj As IRhinoObject) As String
            If obj.m_Attributes.m_group_list.Count = 0 Then Return ""
            Return m_group_table.m_Groups(obj.m_Attributes.m_group_list(0)).m_group_name
        End Function

        ''' <summary>
        ''' Runs every enabled conduit and prints what the display pipeline was asked to draw.
        ''' </summary>
        Public Sub Regen()
            MRhinoDisplayConduit.DrawAll()
        End Sub
        ''' <summary>
        ''' Does nothing here; in Rhino it clears the selection of every object in the document.
        ''' </summary>
        Public Sub UnselectAll()
        End Sub
        Public Function AbsoluteTolerance() As Double
            ' A fixed value here; in Rhino this is the document's tolerance setting.
            Return 0.001
        End Function
        Public Sub EnableUndoRecording(ByVal bEnable As Boolean)
            ' Only stores the flag, since this document keeps no undo records at all.
            m_UndoRecording = bEnable
        End Sub
    End Class

    Public Class MRhinoApp
        Protected m_Doc As New MRhinoDoc()

        Public Function ActiveDoc() As MRhinoDoc
            Return m_Doc
        End Function
        Public Sub NewDocument()
            m_Doc = New MRhinoDoc()
        End Sub
        Public Sub SetCommandPrompt(ByVal prompt As String)
            ' Prints the prompt as a new line of output each time; Rhino instead shows it as the
            ' prompt on its command line.
            RhinoCommandLine.WriteLine(prompt)
        End Sub
        Public Sub Wait(ByVal milliseconds As UInt32)
            Threading.Thread.Sleep(CInt(milliseconds))
        End Sub
        Public Sub Print(ByVal text As String)
            RhinoCommandLine.Write(text)
        End Sub
        ''' <summary>
        ''' The stand-in host has no main window: dialogs open without an owner.
        ''' </summary>
        Public Function MainWnd() As Windows.Forms.IWin32Window
            Return Nothing
        End Function
        ''' <summary>
        ''' Hands the text to the command line as if typed.
        ''' </summary>
        Public Function RunScript(ByVal script As String, Optional ByVal echo As Integer = 1) As Boolean
            RhinoCommandLine.Insert(script)
            Return True
        End Function
    End Class

End Namespace
