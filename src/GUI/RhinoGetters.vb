' Builds planes from points and runs Rhino point prompts that let the user pick a plane or a
' sphere with a live preview. GetPlane chains three picks: an origin (or the BestFit option, which
' fits a plane to a supplied point set), an x-direction point through GetPlaneXDir, and a y point
' through GetPlaneYDir, which is constrained perpendicular to that direction. GetSphere takes or
' picks an origin, loops on GetSphereRadius until a point is picked, then reorients the sphere
' with GetSphereOrientation. Each getter writes its result into public fields from OnMouseMove,
' and the callers call OnMouseMove themselves after GetPoint so those fields match the final pick.
' GripDragOnPlane separately turns one axis of an existing plane toward a target.
Imports System
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports System.Drawing
Imports PointConstruct.Components.Guides

Namespace GUI
    Public NotInheritable Class RhinoGetters
        ''' <summary>
        ''' Private constructor: every member is Shared, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub
#Region "conversion between primitives"
        ''' <summary>
        ''' Builds a plane at P1 with its x axis toward P2. The z axis stays world Z from World_xy,
        ''' and y is z cross x. Example: P1=(0,0,0), P2=(1,0,0) gives x=(1,0,0), z=(0,0,1),
        ''' y=(0,1,0). The axes are unitized only after the cross product.
        ''' </summary>
        Public Shared Function OnPlaneThroughPoints(ByVal P1 As On3dPoint, ByVal P2 As On3dPoint) As OnPlane
            Dim iPlane As New OnPlane(OnPlane.World_xy)
            iPlane.origin = P1
            ' Casting P1 to IOn3dPoint selects point-minus-point subtraction, which gives the
            ' vector from P1 to P2.
            iPlane.xaxis = P2 - CType(P1, IOn3dPoint)
            ' Must come after the x assignment, since y is derived from the new x and the
            ' inherited world z.
            iPlane.yaxis = OnUtil.ON_CrossProduct(iPlane.zaxis, iPlane.xaxis)
            iPlane.xaxis.Unitize()
            iPlane.yaxis.Unitize()
            iPlane.zaxis.Unitize()
            Return iPlane
        End Function
        ''' <summary>
        ''' Delegates to CreateFromPoints, with P1 as the origin, P2 setting the x direction and P3
        ''' choosing which plane through that line; GetPlaneYDir uses this for its live result.
        ''' </summary>
        Public Shared Function OnPlaneThroughPoints(ByVal P1 As On3dPoint, ByVal P2 As On3dPoint, ByVal P3 As On3dPoint) As OnPlane
            Dim iPlane As New OnPlane()
            iPlane.CreateFromPoints(P1, P2, P3)
            Return iPlane
        End Function
        Public Shared Function OnPlaneThroughPoints(ByVal P As On3dPointArray) As OnPlane
            Dim iPlane As New OnPlane()
            ' Fits a plane to all points in P and passes in their bounding box; GetPlane's BestFit
            ' option uses this on its base set.
            RMA.Rhino.RhUtil.RhinoFitPlaneToPoints(P, iPlane, P.BoundingBox())
            Return iPlane
        End Function
#End Region

#Region "special rhino grip techniques"
        ''' <summary>
        ''' Selects which axis of the plane GripDragOnPlane turns toward the target.
        ''' </summary>
        Public Enum Axis
            X = 0
            Y = 1
            Z = 2
        End Enum
        Public Shared Sub GripDragOnPlane(ByVal pIn As OnPlane, ByVal nAxisDirection As RMA.OpenNURBS.On3dVector, ByVal nDragAxis As RhinoGetters.Axis, Optional ByVal bProject As Boolean = False)
            ' Turns the direction into a target point one vector-length from the plane origin,
            ' then forwards to the point overload.
            GripDragOnPlane(pIn, pIn.origin + nAxisDirection, nDragAxis, bProject)
        End Sub
        ''' <summary>
        ''' Rotates pIn about its origin so the chosen axis points at nAxisDirection, and assigns
        ''' the new axes to pIn's fields; X and Y also rebuild the other in-plane axis, while Z
        ''' replaces only zaxis.
        ''' </summary>
        Public Shared Sub GripDragOnPlane(ByVal pIn As OnPlane, ByVal nAxisDirection As RMA.OpenNURBS.On3dPoint, ByVal nDragAxis As RhinoGetters.Axis, Optional ByVal bProject As Boolean = False)
            If bProject Then
                ' With bProject the target is first moved onto the plane, so a new X or Y axis
                ' stays within it.
                nAxisDirection = pIn.ClosestPointTo(nAxisDirection)
            End If

            Select Case nDragAxis
                Case Axis.X
                    Dim u As Double, v As Double
                    ' u and v are the target's coordinates in the plane's current x/y frame.
                    pIn.ClosestPointTo(nAxisDirection, _
                                       u, v)
                    ' Turning (u, v) a quarter turn counterclockwise gives (-v, u), a point along
                    ' the new y axis. Example: u=3, v=4 gives (-4, 3); after unitizing, x is
                    ' (3,4)/5 and y is (-4,3)/5 in the old frame, and the two are still
                    ' perpendicular.
                    Dim yAxisPoint As On3dPoint = pIn.PointAt(-v, u)
                    Dim xAxis As On3dVector = nAxisDirection - CType(pIn.origin, IOn3dPoint)
                    Dim yAxis As On3dVector = CType(yAxisPoint, IOn3dPoint) - CType(pIn.origin, IOn3dPoint)
                    xAxis.Unitize()
                    yAxis.Unitize()
                    pIn.xaxis = xAxis
                    pIn.yaxis = yAxis
                    Exit Select
                Case Axis.Y
                    Dim u As Double, v As Double
                    pIn.ClosestPointTo(nAxisDirection, _
                                       u, v)
                    ' Here (u, v) turns a quarter turn clockwise to (v, -u), which gives the new
                    ' x. Example: a target at u=0, v=2 gives the point (2, 0), so x stays along
                    ' the old x and y points at the target.
                    Dim xAxisPoint As On3dPoint = pIn.PointAt(v, -u)
                    Dim yAxis As On3dVector = nAxisDirection - CType(pIn.origin, IOn3dPoint)
                    Dim xAxis As On3dVector = CType(xAxisPoint, IOn3dPoint) - CType(pIn.origin, IOn3dPoint)
                    xAxis.Unitize()
                    yAxis.Unitize()
                    pIn.xaxis = xAxis
                    pIn.yaxis = yAxis
                    Exit Select
                Case Axis.Z
                    ' Only zaxis changes, and it is set to the raw origin-to-target vector without
                    ' unitizing; x and y are left as they were.
                    pIn.zaxis = nAxisDirection - CType(pIn.origin, IOn3dPoint)
                    Exit Select
            End Select


        End Sub
#End Region

#Region "simple functions used to retrieve information from rhino"
        ''' <summary>
        ''' Returns Nothing whenever a prompt ends without a point, so callers must check for it.
        ''' </summary>
        Public Shared Function GetPlane(Optional ByVal iPrompt1 As String = "Origin of plane", _
                                        Optional ByVal iPrompt2 As String = "X direction of plane", _
                                        Optional ByVal iPrompt3 As String = "Y direction of plane", _
                                        Optional ByVal iBaseSet As On3dPointArray = Nothing) As OnPlane
            Dim gOrigin As New MRhinoGetPoint
            gOrigin.SetCommandPrompt(iPrompt1)
            ' Accepting nothing lets Enter end the origin prompt; that result reaches Case Else
            ' and returns Nothing.
            gOrigin.AcceptNothing(True)
            If iBaseSet IsNot Nothing Then
                ' The BestFit option is offered only when there is a point set to fit.
                gOrigin.AddCommandOption(New MRhinoCommandOptionName("BestFit", "BestFit"))
            End If
            Dim rc As IRhinoGet.result = gOrigin.GetPoint()
            Select Case rc
                Case IRhinoGet.result.point
                Case IRhinoGet.result.[option]
                    Select Case gOrigin.Option().m_english_option_name
                        Case "BestFit"
                            ' BestFit skips the direction prompts and returns the fitted plane
                            ' directly.
                            Return OnPlaneThroughPoints(iBaseSet)
                    End Select
                Case IRhinoGet.result.number, IRhinoGet.result.undo, IRhinoGet.result.miss
                    Return Nothing
                Case Else
                    Return Nothing
            End Select

            ' The x-direction prompt uses the picked origin as its base point and previews a plane
            ' with a world-Z normal.
            Dim g_XDir As New GetPlaneXDir(gOrigin.Point(), iPrompt2)
            rc = g_XDir.GetPoint()
            If rc <> IRhinoGet.result.point Then
                Return Nothing
            End If
            ' A typed point moves no mouse, so each result is refreshed from the picked point.
            g_XDir.OnMouseMove(Nothing, 0UI, g_XDir.Point(), System.Drawing.Point.Empty)

            ' The third pick uses the origin and the x point held in g_XDir's refreshed result,
            ' and is constrained to the plane perpendicular to that x direction.
            Dim g_YDir As New GetPlaneYDir(gOrigin.Point(), g_XDir._Result_Point, iPrompt3)
            rc = g_YDir.GetPoint()
            If rc <> IRhinoGet.result.point Then
                Return Nothing
            End If
            g_YDir.OnMouseMove(Nothing, 0UI, g_YDir.Point(), System.Drawing.Point.Empty)
            ' The three-point plane built by GetPlaneYDir from the origin, the x point and the y
            ' point.
            Return g_YDir._Result_Plane
        End Function

        Public Shared Function GetSphere(Optional ByVal iPrompt1 As String = "Origin of sphere", _
                                         Optional ByVal iPrompt2 As String = "Radius of sphere", _
                                         Optional ByVal iPrompt3 As String = "Sphere orientation", _
                                         Optional ByVal iBasePoint As IOn3dPoint = Nothing) As OnSphere
            Dim Origin As New On3dPoint()
            If iBasePoint IsNot Nothing Then
                Origin = New On3dPoint(iBasePoint)
            Else
                Dim rc As RMA.Rhino.IRhinoCommand.result = RMA.Rhino.RhUtil.RhinoGetPoint(iPrompt1, True, Origin)
                If rc <> IRhinoCommand.result.success Then
                    Return Nothing
                End If
            End If

            Dim _Sphere As OnSphere
            ' NaN means no radius has been typed yet, so GetSphereRadius sizes the sphere by the
            ' cursor's distance from the origin.
            Dim _Radius As Double = Double.NaN

            ' Each pass builds a fresh getter that carries the current radius. A typed positive
            ' number sets the radius and prompts again, a picked point ends the loop, and any
            ' other result returns Nothing. Example: typing 5 and then clicking anywhere gives a
            ' radius-5 sphere, while typing -1 prints the message and keeps the previous radius.
            While True
                Dim rGetRadius As New GetSphereRadius(Origin, _Radius)
                rGetRadius.SetCommandPrompt(iPrompt2)
                Dim rc As IRhinoGet.result = rGetRadius.GetPoint()
                Select Case rc
                    Case RMA.Rhino.IRhinoGet.result.point
                        ' A typed point moves no mouse, so the sphere is refreshed from the picked point.
                        rGetRadius.OnMouseMove(Nothing, 0UI, rGetRadius.Point(), System.Drawing.Point.Empty)
                        _Sphere = rGetRadius._Result_Sphere
                        Exit While
                    Case RMA.Rhino.IRhinoGet.result.number
                        If rGetRadius.Number() <= 0.0 Then
                            RMA.Rhino.RhUtil.RhinoApp().Print("Sphere radius must be bigger than zero" & vbCrLf)
                        Else
                            _Radius = rGetRadius.Number()
                        End If
                    Case Else
                        Return Nothing
                End Select
            End While

            ' The radius is recovered as half the bounding box width in x: a radius-5 sphere spans
            ' 10 there, which gives 5. The sphere's plane becomes the orientation getter's base.
            Dim rGetBase As New GetSphereOrientation(_Sphere.plane, 0.5 * (_Sphere.BoundingBox().m_max.x - _Sphere.BoundingBox().m_min.x))
            rGetBase.SetCommandPrompt(iPrompt3)
            Dim ret As RMA.Rhino.IRhinoGet.result = rGetBase.GetPoint()
            ' Only a picked point yields a sphere; any other result returns Nothing.
            If ret = IRhinoGet.result.point Then
                rGetBase.OnMouseMove(Nothing, 0UI, rGetBase.Point(), System.Drawing.Point.Empty)
                Return rGetBase._Result_Sphere
            End If
            Return Nothing
        End Function
#End Region

#Region "private classes for processing"
        ''' <summary>
        ''' Results are refreshed on each mouse move, and by the callers from the picked point after
        ''' GetPoint returns a point.
        ''' </summary>
        Public Class GetPlaneXDir
            Inherits RMA.Rhino.MRhinoGetPoint
            ''' <summary>
            ''' The last cursor or picked point; GetPlane reads it as the x-direction point.
            ''' </summary>
            Public _Result_Point As On3dPoint
            ''' <summary>
            ''' Plane at the base point with x aimed at _Result_Point and a world-Z normal.
            ''' </summary>
            Public _Result_Plane As OnPlane

            Public Sub New(ByVal Origin As On3dPoint, ByVal iPrompt As String)
                ' The origin is stored as the base point, which OnMouseMove and DynamicDraw read
                ' back through BasePoint.
                MyBase.SetBasePoint(Origin)
                MyBase.AcceptNothing(True)
                MyBase.SetCommandPrompt(iPrompt)
            End Sub

            Public Overrides Sub OnMouseMove(ByVal vp As MRhinoViewport, ByVal nFlags As UInt32, ByVal point As RMA.OpenNURBS.IOn3dPoint, ByVal view_wnd_point As System.Drawing.Point)
                _Result_Point = New On3dPoint(point)
                _Result_Plane = OnPlaneThroughPoints(MyBase.BasePoint(), _Result_Point)
            End Sub

            ''' <summary>
            ''' Draws from the fields set by the latest OnMouseMove: the plane guide, a dotted line
            ''' from the origin to the cursor, and both points.
            ''' </summary>
            Public Overloads Overrides Sub DynamicDraw(ByVal hdc As IntPtr, ByVal viewport As MRhinoViewport, ByVal pt As RMA.OpenNURBS.IOn3dPoint)
                PlanarGuide.DrawPlanarGuide(_Result_Plane, viewport)
                viewport.DrawDottedLine(MyBase.BasePoint(), _Result_Point)
                viewport.DrawPoint(MyBase.BasePoint())
                viewport.DrawActivePoint(_Result_Point)
            End Sub
        End Class
        ''' <summary>
        ''' Third step of GetPlane: picks the y point and previews the plane through the origin, the
        ''' x point and the cursor.
        ''' </summary>
        Public Class GetPlaneYDir
            Inherits RMA.Rhino.MRhinoGetPoint
            ''' <summary>
            ''' The x-direction point chosen in the previous step.
            ''' </summary>
            Private _m_XAxis As On3dPoint
            Public _Result_Point As On3dPoint
            Public _Result_Plane As OnPlane

            Public Sub New(ByVal Origin As On3dPoint, ByVal iXAxis As On3dPoint, ByVal iPrompt As String)
                MyBase.SetBasePoint(Origin)
                Me._m_XAxis = iXAxis
                MyBase.AcceptNothing(True)
                MyBase.SetCommandPrompt(iPrompt)
                ' Plane through the origin whose normal runs toward the x point; constraining
                ' picks to it keeps each one perpendicular to the x direction.
                Dim iPlane As New OnPlane(Origin, iXAxis - CType(Origin, IOn3dPoint))
                MyBase.Constrain(iPlane)
            End Sub

            Public Overrides Sub OnMouseMove(ByVal vp As MRhinoViewport, ByVal nFlags As UInt32, ByVal point As RMA.OpenNURBS.IOn3dPoint, ByVal view_wnd_point As System.Drawing.Point)
                _Result_Point = New On3dPoint(point)
                _Result_Plane = OnPlaneThroughPoints(MyBase.BasePoint(), _m_XAxis, _Result_Point)
            End Sub

            Public Overloads Overrides Sub DynamicDraw(ByVal hdc As IntPtr, ByVal viewport As MRhinoViewport, ByVal pt As RMA.OpenNURBS.IOn3dPoint)
                PlanarGuide.DrawPlanarGuide(_Result_Plane, viewport)
                viewport.DrawDottedLine(MyBase.BasePoint(), _Result_Point)
                viewport.DrawPoint(MyBase.BasePoint())
                viewport.DrawActivePoint(_Result_Point)
            End Sub
        End Class
        ''' <summary>
        ''' Radius step of GetSphere: previews a sphere at the fixed origin, sized either by the
        ''' cursor or by a typed radius.
        ''' </summary>
        Public Class GetSphereRadius
            Inherits RMA.Rhino.MRhinoGetPoint
            Private iOrigin As On3dPoint
            ''' <summary>
            ''' NaN means follow the cursor; any other value is a radius typed earlier.
            ''' </summary>
            Private iRadius As Double
            Public _Result_Point As On3dPoint
            Public _Result_Sphere As OnSphere

            Public Sub New(ByVal nOrigin As On3dPoint, Optional ByVal nRadius As Double = Double.NaN)
                iOrigin = nOrigin
                iRadius = nRadius
                MyBase.SetBasePoint(iOrigin)
                ' Typed numbers come back to GetSphere as a number result instead of a point.
                MyBase.AcceptNumber(True)
            End Sub

            Public Overloads Overrides Sub DynamicDraw(ByVal hdc As IntPtr, ByVal viewport As MRhinoViewport, ByVal pt As RMA.OpenNURBS.IOn3dPoint)
                viewport.DrawSphere(_Result_Sphere)
                viewport.DrawPoint(MyBase.BasePoint())
                viewport.DrawActivePoint(_Result_Point)
                viewport.DrawDottedLine(MyBase.BasePoint(), _Result_Point)
            End Sub

            Public Overrides Sub OnMouseMove(ByVal vp As MRhinoViewport, ByVal nFlags As UInt32, ByVal point As RMA.OpenNURBS.IOn3dPoint, ByVal view_wnd_point As System.Drawing.Point)
                _Result_Point = New On3dPoint(point)
                ' Example: origin (0,0,0), cursor (3,4,0) and a NaN radius give radius 5; with
                ' iRadius 2 the sphere stays at radius 2 wherever the cursor is.
                If Double.IsNaN(iRadius) Then
                    _Result_Sphere = New OnSphere(iOrigin, iOrigin.DistanceTo(_Result_Point))
                Else
                    _Result_Sphere = New OnSphere(iOrigin, iRadius)
                End If
            End Sub
        End Class
        ''' <summary>
        ''' Orientation step of GetSphere: keeps the centre and radius and turns the sphere's plane
        ''' so its z axis points at the cursor.
        ''' </summary>
        Public Class GetSphereOrientation
            Inherits RMA.Rhino.MRhinoGetPoint
            Private iBasePlane As OnPlane
            Private iRadius As Double
            Public _Result_Point As On3dPoint
            Public _Result_Sphere As OnSphere

            Public Sub New(ByVal nBasePlane As OnPlane, ByVal nRadius As Double)
                iBasePlane = nBasePlane
                iRadius = nRadius
                MyBase.SetBasePoint(nBasePlane.origin)
            End Sub

            Public Overloads Overrides Sub DynamicDraw(ByVal hdc As IntPtr, ByVal viewport As MRhinoViewport, ByVal pt As RMA.OpenNURBS.IOn3dPoint)
                viewport.DrawSphere(_Result_Sphere)
                viewport.DrawPoint(MyBase.BasePoint())
                viewport.DrawActivePoint(_Result_Point)
                viewport.DrawDottedLine(MyBase.BasePoint(), _Result_Point)
            End Sub

            Public Overrides Sub OnMouseMove(ByVal vp As MRhinoViewport, ByVal nFlags As UInt32, ByVal point As RMA.OpenNURBS.IOn3dPoint, ByVal view_wnd_point As System.Drawing.Point)
                _Result_Point = New On3dPoint(point)
                ' Plane at the centre with its normal running from the centre to the cursor; its
                ' zaxis is unitized on the next line.
                Dim remapPlane As New OnPlane(iBasePlane.origin, _Result_Point - CType(iBasePlane.origin, IOn3dPoint))
                remapPlane.zaxis.Unitize()
                _Result_Sphere = New OnSphere(iBasePlane.origin, iRadius)
                ' Replacing the plane after construction keeps the centre and radius but changes
                ' the sphere's orientation.
                _Result_Sphere.plane = remapPlane
            End Sub
        End Class
#End Region

    End Class
End Namespace
