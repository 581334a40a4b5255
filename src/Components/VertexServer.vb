' Holds a growing list of vertices, each with a model-space XYZ point and a guide-space UVW point.
' Vertices come from Rhino points, point clouds, sampled curves, meshes, point arrays or CSV
' files. Project maps every vertex through the current guide, noise can jitter the projected
' points, and two proximity filters drop near-duplicates. Three bounding boxes are kept in cache
' objects built from this class's compute functions, and DestroyCaches drops them together with
' the projection-valid and sorted flags. Callers should set Guide and Noise before calling
' Project, because changing either one clears IsProjectionValid.
Imports PointConstruct.RhLib
Imports System.Collections.Generic
Imports RMA
Imports RMA.OpenNURBS

Namespace Components
''' <summary>
''' The base collection stores the vertices, and DestroyCaches fulfils the cache interface so
''' outside code can drop every derived value at once.
''' </summary>
Public Class VertexServer : Inherits RhLib.Collections.SmartArray(Of Vertex) : Implements RhLib.Caching.ICacheObjectImplementation

#Region ":: CONSTRUCTORS"
	''' <summary>
	''' Each cache gets the function that builds its box. The guide starts as a NullGuide, so
	''' PromptForInput can mark the projection valid without a separate Project call.
	''' </summary>
	Public Sub New()
		Call MyBase.New()
		cache_XYZBBox = New RhLib.Caching.CacheObject(Of OnBox)(AddressOf ComputeXYZBoundingbox)
		cache_UVWBBox = New RhLib.Caching.CacheObject(Of OnBox)(AddressOf ComputeUVWBoundingbox)
		cache_DISBBox = New RhLib.Caching.CacheObject(Of OnBox)(AddressOf ComputeDisplayBoundingbox)
		Me.m_Guide = New Components.Guides.NullGuide()
	End Sub
	''' <summary>
	''' The point-array constructors build each vertex with Nothing as its second point and an index
	''' of -1. The overridden Add then replaces that index with the vertex's position.
	''' </summary>
	Public Sub New(ByVal pts As On3dPointArray)
		Me.New()
		For Each pt As On3dPoint In pts
			Call Me.Add(New Vertex(pt, Nothing, -1))
		Next
	End Sub
	Public Sub New(ByVal pts As On3fPointArray)
		Me.New()
		For Each pt As On3fPoint In pts
			Call Me.Add(New Vertex(pt, Nothing, -1))
		Next
	End Sub
	Public Sub New(ByVal pts As On3dPoint())
		Me.New()
		For Each pt As On3dPoint In pts
			Call Me.Add(New Vertex(pt, Nothing, -1))
		Next
	End Sub
	Public Sub New(ByVal pts As On3fPoint())
		Me.New()
		For Each pt As On3fPoint In pts
			Call Me.Add(New Vertex(pt, Nothing, -1))
		Next
	End Sub
#End Region

#Region ":: BOUNDINGBOXES"
	''' <summary>
	''' Finds the per-axis minimum and maximum of X, Y and Z. An empty server returns Nothing
	''' instead of a box. For example, points (1,5,0) and (3,2,4) give the box (1,2,0)-(3,5,4).
	''' </summary>
	Protected Function ComputeXYZBoundingbox() As OnBox
		If Me.Count = 0 Then Return Nothing
		Dim xBound() As Double = New Double() {Double.MaxValue, Double.MinValue}
		Dim yBound() As Double = New Double() {Double.MaxValue, Double.MinValue}
		Dim zBound() As Double = New Double() {Double.MaxValue, Double.MinValue}
		For whrV As Int32 = 0 To Me.Count - 1
			xBound(0) = System.Math.Min(xBound(0), Me.m_T(whrV).X)
			xBound(1) = System.Math.Max(xBound(1), Me.m_T(whrV).X)
			yBound(0) = System.Math.Min(yBound(0), Me.m_T(whrV).Y)
			yBound(1) = System.Math.Max(yBound(1), Me.m_T(whrV).Y)
			zBound(0) = System.Math.Min(zBound(0), Me.m_T(whrV).Z)
			zBound(1) = System.Math.Max(zBound(1), Me.m_T(whrV).Z)
		Next

		Return New OnBox(New On3dPoint(xBound(0), yBound(0), zBound(0)), New On3dPoint(xBound(1), yBound(1), zBound(1)))
	End Function
	''' <summary>
	''' Starts from a fresh box around the XYZ cloud rather than the cached XYZ box, then grows it
	''' by the guide's own bounding box so the guide geometry is also covered.
	''' </summary>
	Protected Function ComputeDisplayBoundingbox() As OnBox
		If Me.Count = 0 Then Return Nothing
		Dim BBOX As New OnBox(Me.XYZCloud.BoundingBox())
		BBOX.Grow(Me.Guide.Boundingbox())
		Return BBOX
	End Function
	''' <summary>
	''' Uses the same min/max sweep as the XYZ box, but reads U, V and W. The result is only
	''' meaningful after Project has filled those coordinates.
	''' </summary>
	Protected Function ComputeUVWBoundingbox() As OnBox
		If Me.Count = 0 Then Return Nothing
		Dim xBound() As Double = New Double() {Double.MaxValue, Double.MinValue}
		Dim yBound() As Double = New Double() {Double.MaxValue, Double.MinValue}
		Dim zBound() As Double = New Double() {Double.MaxValue, Double.MinValue}
		For whrV As Int32 = 0 To Me.Count - 1
			xBound(0) = System.Math.Min(xBound(0), Me.m_T(whrV).U)
			xBound(1) = System.Math.Max(xBound(1), Me.m_T(whrV).U)
			yBound(0) = System.Math.Min(yBound(0), Me.m_T(whrV).V)
			yBound(1) = System.Math.Max(yBound(1), Me.m_T(whrV).V)
			zBound(0) = System.Math.Min(zBound(0), Me.m_T(whrV).W)
			zBound(1) = System.Math.Max(zBound(1), Me.m_T(whrV).W)
		Next

		Return New OnBox(New On3dPoint(xBound(0), yBound(0), zBound(0)), New On3dPoint(xBound(1), yBound(1), zBound(1)))
	End Function

	''' <summary>
	''' Besides the three boxes, it also clears the projection flag and the sorted flag. Anything
	''' that rewrites coordinates therefore forces a new Project and a new Sort.
	''' </summary>
	Public Sub DestroyCaches() Implements RhLib.Caching.ICacheObjectImplementation.DestroyCaches
		Call ExpireProjection()
		Me.m_Sorted = False
		Me.cache_XYZBBox.DestroyCache()
		Me.cache_UVWBBox.DestroyCache()
		Me.cache_DISBBox.DestroyCache()
	End Sub
	''' <summary>
	''' The base Clear knows nothing of these caches, so they are dropped afterwards to keep stale
	''' boxes from surviving an empty list.
	''' </summary>
	Public Overrides Sub Clear()
		Call MyBase.Clear()
		Call DestroyCaches()
	End Sub

#End Region

#Region ":: GUIDE DEPENDENT CACHES"
	''' <summary>
	''' This is True only after Project, or after PromptForInput while a NullGuide is set. It
	''' becomes False whenever Guide, Noise or DestroyCaches changes things.
	''' </summary>
	Public ReadOnly Property IsProjectionValid() As Boolean
		Get
			Return Me.m_IsProjectionValid : End Get
	End Property : Protected m_IsProjectionValid As Boolean = False
	Protected Sub ExpireProjection()
		Me.m_IsProjectionValid = False
	End Sub
	''' <summary>
	''' Each vertex projects itself through the guide. If an ApplyNoise Add is still open, the
	''' jitter is applied again, so re-projecting in the middle of a solve keeps the noise. Only the
	''' UVW box is dropped, because XYZ coordinates do not change.
	''' </summary>
	Public Sub Project()
		For whrV As Int32 = 0 To Me.Count - 1 : Call Me.m_T(whrV).Project(Me.m_Guide) : Next
		If Me.m_NoiseDepth > 0 Then Call AddNoiseOffsets()
		Me.cache_UVWBBox.DestroyCache()
		Me.m_IsProjectionValid = True
	End Sub
	''' <summary>
	''' The guide's Unproject maps a guide-space point back toward model space. These overloads only
	''' adapt point types.
	''' </summary>
	Public Function UnprojectGeometry(ByVal pt As On3dPoint) As On3dPoint
		Return Me.Guide.Unproject(pt)
	End Function
	''' <summary>
	''' The single-precision point is widened to double for the guide, and the result is narrowed
	''' back with Convert.ToSingle, so precision beyond single is lost.
	''' </summary>
	Public Function UnprojectGeometry(ByVal pt As On3fPoint) As On3fPoint
		Dim tPoint As New On3dPoint(pt.x, pt.y, pt.z)
		tPoint = Me.Guide.Unproject(tPoint)
		Return New OpenNURBS.On3fPoint(Convert.ToSingle(tPoint.x), Convert.ToSingle(tPoint.y), Convert.ToSingle(tPoint.z))
	End Function
	Public Function UnprojectGeometry(ByVal pts As On3dPointArray) As On3dPointArray
		Dim retPts As New On3dPointArray()
		For whrPt As Int32 = 0 To pts.Count - 1 : Call retPts.Append(Me.Guide.Unproject(pts(whrPt))) : Next
		Return retPts
	End Function
	''' <summary>
	''' Works on a copy, so the input mesh is left alone. Only vertex positions are replaced, and
	''' faces and topology are kept. The element type of m_V selects which overload maps each
	''' vertex.
	''' </summary>
	Public Function UnprojectGeometry(ByVal mesh As OnMesh) As OnMesh
		Dim retMesh As New OnMesh(mesh)
		For whrV As Int32 = 0 To retMesh.m_V.Count - 1
			retMesh.m_V(whrV) = Me.UnprojectGeometry(retMesh.m_V(whrV))
		Next
		Return retMesh
	End Function
#End Region

#Region ":: PROMPTS"
	''' <summary>
	''' Searches only the assembly that declares the base type.
	''' </summary>
	Public Shared Function FindDerivedTypes(ByVal BaseType As Type, Optional ByVal bIgnoreGenericTypes As Boolean = True) As RhLib.Collections.SimpleArray(Of Type)
		Return FindDerivedTypes(BaseType.Assembly, BaseType, bIgnoreGenericTypes)
	End Function
	''' <summary>
	''' Keeps only concrete classes, and skips generic ones unless the flag is False. An interface
	''' matches by its simple name through GetInterface. A class matches through IsSubclassOf, which
	''' excludes the base type itself. If GetTypes returns Nothing, the result is an empty list.
	''' </summary>
	Public Shared Function FindDerivedTypes(ByVal Assembly As System.Reflection.Assembly, ByVal BaseType As Type, Optional ByVal bIgnoreGenericTypes As Boolean = True) As RhLib.Collections.SimpleArray(Of Type)
		'setup some locals
		Dim retList As New RhLib.Collections.SimpleArray(Of Type)
		Dim tTypes() As Type = Assembly.GetTypes
		If tTypes Is Nothing Then Return retList

		'check from the members whether they are matching our requirements
		For Each tType As Type In tTypes
			If tType.IsClass = True AndAlso (tType.IsAbstract = False) Then
				If (tType.IsGenericType = False) OrElse (bIgnoreGenericTypes = False) Then
					If BaseType.IsInterface Then
						'if the basetype is an interface, check whether the type implements it
						If tType.GetInterface(BaseType.Name) IsNot Nothing Then retList.Add(tType)
					ElseIf BaseType.IsClass Then
						'if the basetype is a class, let the code itself check for derivedness
						If tType.IsSubclassOf(BaseType) Then retList.Add(tType)
					End If
				End If
			End If
		Next

		'give back what we found
		retList.Shrink()
		Return retList
	End Function

	''' <summary>
	''' A typed number sets Noise directly. Each option scales the active document's absolute
	''' tolerance instead; with a tolerance of 0.01, HalfTolerance gives 0.005. Any other result
	''' returns False and leaves Noise as it was. Each successful assignment goes through the
	''' property, which expires the projection.
	''' </summary>
	Public Function PromptForNoise() As Boolean
		Dim getter As New Rhino.MRhinoGetNumber()
		getter.SetCommandPrompt("Specify the amount of noise in document-units")
		getter.AcceptNothing(True)
		getter.AddCommandOption(New Rhino.MRhinoCommandOptionName("NoNoise", "NoNoise"))
		getter.AddCommandOption(New Rhino.MRhinoCommandOptionName("QuarterTolerance", "QuarterTolerance"))
		getter.AddCommandOption(New Rhino.MRhinoCommandOptionName("HalfTolerance", "HalfTolerance"))
		getter.AddCommandOption(New Rhino.MRhinoCommandOptionName("Tolerance", "Tolerance"))
		getter.AddCommandOption(New Rhino.MRhinoCommandOptionName("DoubleTolerance", "DoubleTolerance"))
		getter.SetDefaultNumber(Me.Noise)
		getter.SetLowerLimit(0.0)
		Select Case getter.GetNumber()
			Case Rhino.IRhinoGet.result.number : Me.Noise = getter.Number()
			Case Rhino.IRhinoGet.result.option
				Dim tolerance As Double = Rhino.RhUtil.RhinoApp().ActiveDoc().AbsoluteTolerance()
				Select Case getter.Option().m_english_option_name
					Case "NoNoise" : Me.Noise = 0.0
					Case "QuarterTolerance" : Me.Noise = 0.25 * tolerance
					Case "HalfTolerance" : Me.Noise = 0.5 * tolerance
					Case "Tolerance" : Me.Noise = tolerance
					Case "DoubleTolerance" : Me.Noise = 2.0 * tolerance
				End Select
			Case Else : Return False
		End Select
		Return True
	End Function
	''' <summary>
	''' The loop asks again until objects are picked. Before each GetObjects it clears the command
	''' options and calls the preprocess delegate, so that delegate can add them again. Option,
	''' number, string and timeout results go to the response delegate, which either allows another
	''' try or aborts with False. GetObjects(1, 0) requires at least one object and sets no upper
	''' limit.
	''' </summary>
	Public Function PromptForInput(ByVal GetterPreprocess As MRhinoGetPreProcess, ByVal GetterResponse As MRhinoGetResponse, Optional ByVal prompt As String = "Select input geometry") As Boolean
		Dim nbPts As Int32 = 0
		Dim getter As New Rhino.MRhinoGetObject()
		While (True)
			getter.SetCommandPrompt(prompt)
			getter.SetGeometryFilter(Rhino.IRhinoGetObject.GEOMETRY_TYPE_FILTER.point_object Or Rhino.IRhinoGetObject.GEOMETRY_TYPE_FILTER.pointset_object _
				Or Rhino.IRhinoGetObject.GEOMETRY_TYPE_FILTER.curve_object Or Rhino.IRhinoGetObject.GEOMETRY_TYPE_FILTER.mesh_object)
			getter.EnablePressEnterWhenDonePrompt(True)
			getter.EnableTransparentCommands(True)
			getter.EnablePreSelect(True)
			getter.EnablePostSelect(True)
			getter.ClearCommandOptions()
			Call GetterPreprocess(getter)
			getter.GetObjects(1, 0)
			Rhino.RhUtil.RhinoApp().ActiveDoc().UnselectAll()
			Select Case getter.GetResult()
				Case Rhino.IRhinoGet.result.cancel : Return False
				Case Rhino.IRhinoGet.result.option, Rhino.IRhinoGet.result.number, Rhino.IRhinoGet.result.[string], Rhino.IRhinoGet.result.timeout
					If Not GetterResponse(getter) Then Return False
					Continue While
				Case Rhino.IRhinoGet.result.[object] : Exit While
				Case Else : Return False
			End Select
		End While

        ' NaN marks that no sample interval has been asked for yet.
        Dim sampleInterval As Double = Double.NaN : Dim idxObject As Int32
		For idxObject = 0 To getter.ObjectCount() - 1
			Dim tObj As Rhino.IRhinoObject = getter.Object(idxObject).Object()
            Select Case tObj.Geometry().ObjectType()
                Case OpenNURBS.IOn.object_type.point_object : nbPts += Me.AppendRhinoPointObject(getter.Object(idxObject))
                Case OpenNURBS.IOn.object_type.pointset_object : nbPts += Me.AppendRhinoPointCloudObject(getter.Object(idxObject))
                Case OpenNURBS.IOn.object_type.curve_object
                    ' The interval is asked for lazily, once, and only if a curve is selected,
                    ' then reused for every curve. Cancelling returns False, but vertices from
                    ' earlier objects stay appended, with the caches dropped.
                    If Double.IsNaN(sampleInterval) Then
                        sampleInterval = PromptForSampleInterval()
                        If Double.IsNaN(sampleInterval) Then DestroyCaches() : Return False
                    End If : nbPts += Me.AppendRhinoCurveObject(getter.Object(idxObject), sampleInterval)
                Case OpenNURBS.IOn.object_type.mesh_object : nbPts += Me.AppendRhinoMeshObject(getter.Object(idxObject))
            End Select
        Next
        ' Appended vertices make every cached box stale. The projection counts as valid only under
        ' a NullGuide; any real guide needs a call to Project first.
        Call DestroyCaches()
        Me.m_IsProjectionValid = (TypeOf Guide Is Components.Guides.NullGuide)
		Return True
	End Function
    ''' <summary>
    ''' Always returns True, so with this delegate any non-object result simply shows the prompt
    ''' again.
    ''' </summary>
    Private Function GetterProcessDummy(ByVal iGetter As Rhino.MRhinoGet) As Boolean
        Return True
    End Function
    Public Function PromptForInput(Optional ByVal prompt As String = "Select input geometry") As Boolean
        Return Me.PromptForInput(AddressOf GetterProcessDummy, AddressOf GetterProcessDummy, prompt)
    End Function
	''' <summary>
	''' Both getters default to 1.0. Any result other than a distance or a number returns NaN, which
	''' PromptForInput treats as a cancel.
	''' </summary>
	Private Function PromptForSampleInterval() As Double
		Dim getter As New Rhino.MRhinoGetDistance()
		getter.SetCommandPrompt("Please specify the sample interval to be used for curves")
		getter.AcceptNothing(True)
		getter.AcceptNumber(True)
		getter.SetDefaultNumber(1.0)
		getter.SetDefault(1.0)
		Select Case getter.GetDistance()
			' A picked distance and a typed number are both clamped to at least 0.01.
			Case Rhino.IRhinoGet.result.distance : Return System.Math.Max(0.01, getter.Distance)
			Case Rhino.IRhinoGet.result.number : Return System.Math.Max(0.01, getter.Number)
			Case Else : Return Double.NaN
		End Select
	End Function
	''' <summary>
	''' Creates one instance of each derived type through Activator.CreateInstance, which requires a
	''' public parameterless constructor. The user then picks one of these instances by name. An
	''' empty type list returns Nothing.
	''' </summary>
	Public Function PromptForInstanceObject(ByVal tBase As Type, ByVal optPrompt As String, ByVal optDefault As String) As Object
		'get the base list of objects which are derived from the given base-type.
		Dim baselist As RhLib.Collections.SimpleArray(Of Type) = VertexServer.FindDerivedTypes(tBase)
		If (baselist.Count = 0) Then Return Nothing
		Dim tObjects(baselist.Count - 1) As Object
		For whr As Int32 = 0 To baselist.Count - 1 : tObjects(whr) = Activator.CreateInstance(baselist(whr)) : Next
		Return PromptForInstanceObject(tObjects, optPrompt, optDefault)
	End Function
    ''' <summary>
    ''' Only objects that implement INamed become options. The chosen option is matched back to an
    ''' object through its English option name. Any result other than an option returns Nothing.
    ''' </summary>
    Private Function PromptForInstanceObject(ByVal iObjects() As Object, ByVal optPrompt As String, ByVal optDefault As String) As Object
        If iObjects Is Nothing Then Return Nothing

        Dim getter As New Rhino.MRhinoGetOption()
        getter.AcceptNothing(True)
        getter.SetCommandPrompt(optPrompt)
        If optDefault.Length > 0 Then getter.SetDefaultString(optDefault)
        For Each tObject As Object In iObjects
            If TypeOf tObject Is INamed Then getter.AddCommandOption(New Rhino.MRhinoCommandOptionName(CType(tObject, INamed).Name))
        Next
        Select Case getter.GetOption()
            Case Rhino.IRhinoGet.result.option
                For Each tObject As Object In iObjects
                    If CType(tObject, INamed).Name = getter.Option().m_english_option_name Then
                        Return tObject
                    End If
                Next
            Case Else : Return Nothing
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The current guide's name is the default option. The new guide receives this server in
    ''' PromptForSettings, and it replaces the current guide only if its settings are accepted.
    ''' DestroyCaches then drops the display box, which depends on the guide.
    ''' </summary>
    Public Function PromptForGuide() As Boolean
        Dim newGuide As Components.Guides.AbstractGuide = PromptForInstanceObject(GetType(Components.Guides.AbstractGuide), "Select a projection guide", Me.Guide.Name)
        If newGuide Is Nothing Then Return False
        If newGuide.PromptForSettings(Me) = False Then Return False
        Me.Guide = newGuide
        Call Me.DestroyCaches()
        Return True
    End Function
#End Region

#Region ":: VERTICES"
    ''' <summary>
    ''' Passes the same point as both vertex points. The index of -1 is replaced by the overridden
    ''' Add.
    ''' </summary>
    Public Overloads Sub Add(ByVal pt As OpenNURBS.IOn3dPoint)
        Me.Add(New Vertex(pt, pt, -1))
    End Sub
	Public Overloads Sub Add(ByVal pt As OpenNURBS.IOn3fPoint)
		Me.Add(New Vertex(pt, pt, -1))
	End Sub
	Public Overloads Sub Add(ByVal x As Double, ByVal y As Double, Optional ByVal z As Double = 0.0)
		Me.Add(New Vertex(x, y, z, x, y, z, Vertex.VertexType.Regular, -1))
	End Sub


	''' <summary>
	''' The setter expires the projection, because Project is where noise is applied.
	''' </summary>
	Public Property Noise() As Double
		Get
			Return Me.m_Noise : End Get
		Set(ByVal value As Double)
			Me.m_Noise = value : Call ExpireProjection() : End Set
	End Property
	Protected m_Noise As Double = 0.0

#End Region

#Region ":: FILE READERS"
	''' <summary>
	''' Each reader returns how many vertices it appended, and 0 when the reference does not hold
	''' that geometry type.
	''' </summary>
	Protected Function AppendRhinoPointObject(ByVal obj As Rhino.IRhinoObjRef) As Int32
		Dim tObj As OpenNURBS.IOnPoint = obj.Point
		If tObj Is Nothing Then Return 0
		Call Me.Add(tObj.point)
		Return 1
	End Function
	Protected Function AppendRhinoPointCloudObject(ByVal obj As Rhino.IRhinoObjRef) As Int32
		Dim tObj As OpenNURBS.IOnPointCloud = obj.PointCloud
		If tObj Is Nothing Then Return 0
		For whr As Int32 = 0 To tObj.PointCount() - 1 : Call Me.Add(tObj.m_P(whr)) : Next
		Return tObj.PointCount
	End Function
	''' <summary>
	''' Samples the curve at even arc-length fractions. The step is SampleInterval divided by the
	''' curve length; a 10-unit curve with interval 1 gives step 0.1 and the fractions 0, 0.1 and so
	''' on up to 1.0. If the interval is longer than the curve, only fraction 0 is produced. Kink
	''' points come first in a temporary server. An open curve also gets its end point added. Points
	''' closer than twice the document tolerance are then merged before the result is appended.
	''' </summary>
	Protected Function AppendRhinoCurveObject(ByVal obj As Rhino.IRhinoObjRef, ByVal SampleInterval As Double) As Int32
		Dim tObj As OpenNURBS.IOnCurve = obj.Curve
		If tObj Is Nothing Then Return 0
		Dim tLength As Double : tObj.GetLength(tLength)

		'CALCULATE INTERVAL
		'CONSTRUCT PROGRESSING PARAMETERS
		Dim tInterval() As Double = Nothing
		Dim parameters() As Double = Nothing
		Dim setInterval As Double = 1.0 / (tLength / SampleInterval)
		Dim parameterCount As Int32 = -1
		For idxParameter As Double = 0.0 To 1.0 Step setInterval
			parameterCount += 1
			ReDim Preserve tInterval(0 To parameterCount)
			tInterval(parameterCount) = idxParameter
		Next : If tObj.GetNormalizedArcLengthPoints(tInterval, parameters) = False Then Return 0

		Dim tVertices As New VertexServer() : Call tVertices.PopulateServerWithDiscontinuities(tObj)
		For idx As Int32 = 0 To parameters.GetUpperBound(0) : Call tVertices.Add(tObj.PointAt(parameters(idx))) : Next
		If tObj.IsClosed = False Then Call tVertices.Add(tObj.PointAtEnd)
		Call tVertices.RemoveVerticesByProximity(2 * Rhino.RhUtil.RhinoApp().ActiveDoc().AbsoluteTolerance())
		Me.Add(tVertices)
		Return tVertices.Count	 'Return amount of generated vertices
	End Function
	''' <summary>
	''' Walks the curve's C1 discontinuities from the start of its domain to the end. Each call
	''' continues from the previous hit, and the point at every discontinuity is added. It returns
	''' how many points were added.
	''' </summary>
	Protected Function PopulateServerWithDiscontinuities(ByVal iCrv As OpenNURBS.IOnCurve) As Int32
		Dim cdomain As OpenNURBS.OnInterval = iCrv.Domain
		Dim whrParameter As Double = cdomain.Min
		Dim visitedParams As Int32 = 0
		While iCrv.GetNextDiscontinuity(OpenNURBS.IOn.continuity.C1_continuous, whrParameter, cdomain.Max, whrParameter)
			Call Me.Add(iCrv.PointAt(whrParameter)) : visitedParams += 1
		End While
		Return visitedParams
	End Function
	''' <summary>
	''' Mesh vertices are copied as they are; faces are ignored.
	''' </summary>
	Protected Function AppendRhinoMeshObject(ByVal obj As Rhino.IRhinoObjRef) As Int32
		Dim tObj As OpenNURBS.IOnMesh = obj.Mesh
		If tObj Is Nothing Then Return 0
		For whr As Int32 = 0 To tObj.m_V.Count - 1 : Call Me.Add(tObj.m_V(whr)) : Next
		Return tObj.m_V.Count
	End Function

	''' <summary>
	''' Each vertex's Index is set to its position in the list at the moment it is appended.
	''' </summary>
	Public Overrides Sub Add(ByVal nObject As Vertex)
		nObject.Index = Me.Count
		MyBase.Add(nObject)
	End Sub
	''' <summary>
	''' An array gets consecutive indices that start at the current count, before the whole array is
	''' appended.
	''' </summary>
	Public Overrides Sub Add(ByVal nObjects() As Vertex)
		Dim Index As Int32 = Me.Count
		For whr As Int32 = 0 To nObjects.GetUpperBound(0)
			nObjects(whr).Index = Index + whr
		Next : MyBase.Add(nObjects)
	End Sub
#End Region

#Region ":: CLOUD PROPERTIES : CACHES"
	''' <summary>
	''' The display box covers both the XYZ points and the guide.
	''' </summary>
	Protected cache_DISBBox As Caching.CacheObject(Of OnBox)
	Public ReadOnly Property DisplayBoundingbox() As OnBox
		Get
			Return Me.cache_DISBBox.Cache : End Get
	End Property
	Protected cache_XYZBBox As Caching.CacheObject(Of OnBox)
	Public ReadOnly Property XYZBoundingBox() As OnBox
		Get
			Return Me.cache_XYZBBox.Cache : End Get
	End Property
	Protected cache_UVWBBox As Caching.CacheObject(Of OnBox)
	Public ReadOnly Property UVWBoundingBox() As OnBox
		Get
			Return Me.cache_UVWBBox.Cache : End Get
	End Property

	''' <summary>
	''' Builds a new array on every call; this cloud is not cached.
	''' </summary>
	Public ReadOnly Property UVWCloud() As On3dPointArray
		Get
			Dim retCloud As New On3dPointArray(Me.Count)
			For whrV As Int32 = 0 To Me.Count - 1 : Call retCloud.Append(Me.m_T(whrV).UVWPoint) : Next
			Return retCloud
		End Get
	End Property
	Public ReadOnly Property XYZCloud() As On3dPointArray
		Get
			Dim retCloud As New On3dPointArray(Me.Count)
			For whrV As Int32 = 0 To Me.Count - 1 : Call retCloud.Append(Me.m_T(whrV).XYZPoint) : Next
			Return retCloud
		End Get
	End Property

	''' <summary>
	''' The setter only expires the projection. PromptForGuide also calls DestroyCaches so that the
	''' display box follows the new guide.
	''' </summary>
	Public Property Guide() As Components.Guides.AbstractGuide
		Get
			Return Me.m_Guide : End Get
		Set(ByVal value As Components.Guides.AbstractGuide)
			Me.m_Guide = value
			Call Me.ExpireProjection()
		End Set
	End Property : Protected m_Guide As Components.Guides.AbstractGuide
#End Region

#Region ":: CLOUD ROUTINES : NOISE, CLEANUP"
    Public Enum NoiseAlgorithm As Int32 : Add : Remove : End Enum
    ''' <summary>
    ''' The preprocess delegate runs on the object getter before each GetObjects. The response
    ''' delegate handles non-object results, and returning False aborts PromptForInput.
    ''' </summary>
    Public Delegate Function MRhinoGetPreProcess(ByVal iGetter As Rhino.MRhinoGet) As Boolean
    Public Delegate Function MRhinoGetResponse(ByVal iGetter As Rhino.MRhinoGet) As Boolean
    ''' <summary>
    ''' Add and Remove pair up and may nest: only the outermost Add jitters the points, and the
    ''' matching outermost Remove restores them by projecting XYZ again. While noise is on, Project
    ''' jitters what it projects, so a projection during the solve keeps the noise.
    ''' </summary>
    Public Sub ApplyNoise(ByVal Algorithm As NoiseAlgorithm)
        ' With zero noise, neither call changes the depth counter. The sorted flag is cleared
        ' because jitter moves coordinates.
        If Me.m_Noise = 0.0 Then Return
        Me.m_Sorted = False
        Select Case Algorithm
            Case NoiseAlgorithm.Add
                Me.m_NoiseDepth += 1
                If Me.m_NoiseDepth = 1 Then Call AddNoiseOffsets()
            Case NoiseAlgorithm.Remove
                ' A Remove with no open Add is ignored, so the depth never goes below zero.
                If Me.m_NoiseDepth = 0 Then Return
                Me.m_NoiseDepth -= 1
                If Me.m_NoiseDepth = 0 Then Call Project()
        End Select
    End Sub
    Protected m_NoiseDepth As Int32 = 0
    ''' <summary>
    ''' Shifts U and V of each vertex by a uniform offset in [-Noise/2, Noise/2), and leaves W
    ''' unchanged. With Noise 0.2 and a draw of 0.75, the shift is +0.05. A new Random is created on
    ''' each call.
    ''' </summary>
    Private Sub AddNoiseOffsets()
        'CREATE UNIFORM BOUNDING BOX SHAPED NOISE
        Dim tRandom As New Random()
        For whr As Int32 = 0 To Me.Count - 1
            Me.m_T(whr).UVWPoint += New On3dVector(Me.m_Noise * (tRandom.NextDouble - 0.5), _
                                                  Me.m_Noise * (tRandom.NextDouble - 0.5), 0.0)
        Next
        Me.cache_UVWBBox.DestroyCache()
    End Sub
    ''' <summary>
    ''' Tagged vertices are set to Nothing first and then compacted in one RemoveNulls pass, so
    ''' indices do not shift during the sweep.
    ''' </summary>
    Public Sub RemoveVerticesByType(ByVal iType As Vertex.VertexType)
        'FLAG ROUTINE FOR MARKED VERTICES'
        For whrV As Int32 = 0 To Me.Count - 1 : If Me.m_T(whrV).IsTag(iType) Then Me.m_T(whrV) = Nothing
        Next : Call Me.RemoveNulls()
    End Sub
    ''' <summary>
    ''' Removes each vertex of this server that lies within proxy, in UVW space, of any master
    ''' vertex. Squared distances are compared so no square root is needed. The binary search needs
    ''' the master's U values in ascending order.
    ''' </summary>
    Public Sub RemoveVerticesByProximity(ByVal proxy As Double, ByVal Master As VertexServer)
        If Me.Sorted = False Then Call Me.Sort()
        If Master.Sorted = False Then Call Master.Sort()
        Dim proxy2 As Double = proxy ^ 2.0

        'CONSTRUCT U-PARAMETER LOOKUP ARRAY
        Dim tUParams(Master.Count - 1) As Double
        For whrU As Int32 = 0 To Master.Count - 1 : tUParams(whrU) = Master(whrU).U : Next

        'CONSTRUCT TEST-FOR-LOOP
        Dim firstprox As Int32
        For whrV As Int32 = 0 To Me.Count - 1
            ' BinarySearch returns the bitwise complement of the insertion point on a miss, and
            ' Abs turns that into the insertion point plus one. For U values {1,3,5}, searching 4
            ' gives 3, which is clamped to 2.
            firstprox = System.Math.Abs(Array.BinarySearch(tUParams, Me(whrV).U))
            If (firstprox < 0) Then firstprox = 0
            If (firstprox > Master.Count - 1) Then firstprox = Master.Count - 1

            'SCAN BACKWARDS
            For whrU As Int32 = firstprox To 0 Step -1 : If Master(whrU).Distance_uvw2(Me(whrV)) <= proxy2 Then Call Me.SetNull(whrV) : GoTo TAGGED
                If (System.Math.Abs(Master(whrU).U - Me(whrV).U) > proxy) Then Exit For
            Next
            'SCAN FORWORDS
            For whrU As Int32 = firstprox + 1 To Master.Count - 1 : If Master(whrU).Distance_uvw2(Me(whrV)) <= proxy2 Then Call Me.SetNull(whrV) : Exit For
                If (System.Math.Abs(Master(whrU).U - Me(whrV).U) > proxy) Then Exit For
            Next
TAGGED:
        Next : Call RemoveNulls()
    End Sub
    ''' <summary>
    ''' Removes near-duplicates inside this server using XYZ distance. The sweep's early exit needs
    ''' the sort to leave X ascending. Here the test is a strict less-than, while the master variant
    ''' uses less-or-equal.
    ''' </summary>
    Public Sub RemoveVerticesByProximity(ByVal proxy As Double)
        'ENSURE SORTED VECTOR ARRAY
        If Me.Sorted = False Then Call Me.Sort()
        If Me.Count < 2 Then Return

        'FLAG ROUTINE FOR PROXIMITY VERTICES
        '1. SORT VECTOR ARRAY BY PARAMETER 0
        '2. RUN FIRST CHECK FOR PROXIMITY
        '3. WHILE ABS(Vector[x] - Vector[y]) <= PROXIMITY => DISCARD
        For whrV As Int32 = 0 To Me.Count - 2
            If Me.m_T(whrV) Is Nothing Then Continue For
            For whrS As Int32 = whrV + 1 To Me.Count - 1
                If (Me.m_T(whrS) Is Nothing) Then Continue For
                ' Once a later vertex's X is more than proxy past this one, every vertex after it
                ' is too, so the inner scan stops.
                If Me.m_T(whrS).X > Me.m_T(whrV).X + proxy Then Exit For
                If Me.m_T(whrS).Distance_xyz2(Me.m_T(whrV)) < proxy * proxy Then Me.m_T(whrS) = Nothing : Exit For
            Next
        Next : Call RemoveNulls()
    End Sub

    ''' <summary>
    ''' If a file already exists it is deleted first, and False is returned if it cannot be removed.
    ''' Each vertex becomes one line of X;Y;Z in invariant culture with one or two decimals, so
    ''' 1.2345 is written as 1.23 and 2 as 2.0.
    ''' </summary>
    Public Function SaveCSVFile(ByVal iPath As String) As Boolean
        'DELETE FILE IF EXISTING
        If System.IO.File.Exists(iPath) Then : System.IO.File.Delete(iPath)
            If System.IO.File.Exists(iPath) Then Return False
        End If : Dim tWriter As New System.IO.StreamWriter(iPath)
        For Each tVertex As Vertex In Me
            Dim tFull As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.0#};{1:0.0#};{2:0.0#}", tVertex.X, tVertex.Y, tVertex.Z)
            Call tWriter.WriteLine(tFull)
        Next : Call tWriter.Close()
        Return True
    End Function
    ''' <summary>
    ''' Appends to the existing vertices and does not clear them. Lines with fewer than three
    ''' semicolon fields are skipped. Val reads the leading number with a period as decimal
    ''' separator and ignores trailing text, so "1.5abc" gives 1.5 and non-numeric text gives 0.
    ''' </summary>
    Public Function LoadCSVFile(ByVal iPath As String) As Boolean
        If System.IO.File.Exists(iPath) = False Then Return False
        Dim tReader As New System.IO.StreamReader(iPath)
        Dim tLine, tSubs() As String
        Do : tLine = tReader.ReadLine
            If tLine Is Nothing Then Exit Do
            tSubs = tLine.Split(";"c)
            If (tSubs IsNot Nothing) AndAlso (tSubs.Length >= 3) Then
                Call Me.Add(New Vertex(New On3dPoint(Val(tSubs(0)), Val(tSubs(1)), Val(tSubs(2))), Nothing, -1))
            End If
        Loop
        Call tReader.Close()
        Call DestroyCaches()
        Return True
    End Function
#End Region
End Class
End Namespace
