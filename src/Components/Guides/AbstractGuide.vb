' Maps world xyz points into a guide space and back: Project turns a sample into two parameters
' plus a signed offset (u, v, w), and Unproject rebuilds the xyz point from those three numbers.
' Most guides keep their reference geometry (plane, sphere or surface) in a protected field that
' PromptForSettings fills from interactive Rhino input. Project, Unproject, RenderGuide,
' BakeGuideShape and Boundingbox then read that field, so the geometry must be set before points
' are mapped. Visibility is one flag shared by all guides, and guides sort by Name.
Option Explicit On
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports System.Drawing
Namespace Components.Guides
    ''' <summary>
    ''' Base for all guides; subclasses must supply Name, Description and Project, while the other
    ''' members default to an identity mapping, no drawing, no baked shape and no prompting.
    ''' </summary>
    Public MustInherit Class AbstractGuide
        Implements INamed
        Implements IComparable


        Public MustOverride ReadOnly Property Description() As String Implements INamed.Description

        Public MustOverride ReadOnly Property Name() As String Implements INamed.Name
        ''' <summary>
        ''' Maps a world point to guide coordinates: x and y become the guide's two parameters, and
        ''' z becomes the signed offset from the guide shape that Unproject later reads.
        ''' </summary>
        Public MustOverride Function Project(ByVal iSample As On3dPoint) As On3dPoint
        ''' <summary>
        ''' Shared, so it is one switch for every guide instance and subclass, not a per-guide
        ''' setting.
        ''' </summary>
        Protected Shared m_Visible As Boolean = True
        '''<summary>
        ''' provides for baking the shape assiciated with projection
        '''used for debugging - Result is inserted in the rhino document if possible
        '''</summary>
        Public Overridable Function BakeGuideShape() As RMA.Rhino.MRhinoObject
            Return Nothing
        End Function

        Public Overridable Sub RenderGuide(ByVal iPipeline As RMA.Rhino.MRhinoDisplayPipeline, ByVal iAttributes As RMA.Rhino.MDisplayPipelineAttributes)

        End Sub
        '' <summary>
        '' prompt user for guide components if necessary
        '' the vertex server may be queried
        '' </summary>
        Public Overridable Function PromptForSettings(ByVal VertexServer As VertexServer) As Boolean

            Return True
        End Function
        ''' <summary>
        ''' Reads and writes the shared flag, so hiding one guide hides every guide.
        ''' </summary>
        Public Property IsGuideVisible() As Boolean
            Set(ByVal iVisibility As Boolean)
                m_Visible = iVisibility
            End Set

            Get
                Return m_Visible
            End Get
        End Property
        ''' <summary>
        ''' Shows a command-line option list and returns True only when the user picks one of
        ''' iOptions; iResult then holds that option's English name, which is the same string passed
        ''' in. Any other outcome returns False and leaves iResult unchanged.
        ''' </summary>
        Public Shared Function OptionPrompt(ByVal iPrompt As String, ByVal iOptions() As String, ByRef iResult As String, Optional ByVal iDefault As String = "") As Boolean
            Dim lGetOption As New MRhinoGetOption
            lGetOption.AcceptNothing(True)
            lGetOption.SetCommandPrompt(iPrompt)
            For Each option_item As String In iOptions
                lGetOption.AddCommandOption(New MRhinoCommandOptionName(option_item))
            Next
            ' An empty iDefault means no default string is offered.
            If iDefault.Length > 0 Then lGetOption.SetDefaultString(iDefault)
            Dim lResult As IRhinoGet.result = lGetOption.GetOption()

            If lResult = RMA.Rhino.IRhinoGet.result.option Then
                iResult = lGetOption.Option.m_english_option_name
                Return True
            End If
            Return False
        End Function
        Public Overridable Function Boundingbox() As OnBox
            Return Nothing
        End Function

        ''' <summary>
        ''' Identity inverse for guides whose Project is also identity; it returns a new point so
        ''' callers never share the sample object.
        ''' </summary>
        Public Overridable Function Unproject(ByVal iSample As On3dPoint) As On3dPoint
            Return New On3dPoint(iSample)
        End Function

        ''' <summary>
        ''' Rewrites each mesh vertex in place through the point Unproject, so a mesh built in guide
        ''' coordinates is bent back into world space. Vertices are stored in single precision, so
        ''' results are rounded when written back.
        ''' </summary>
        Public Overridable Sub Unproject(ByVal iMesh As OnMesh)
            For j As Integer = 0 To iMesh.m_V.Count() - 1
                Dim l_pt As New On3dPoint(iMesh.m_V(j).x, iMesh.m_V(j).y, iMesh.m_V(j).z)
                l_pt = Unproject(l_pt)
                iMesh.m_V(j).Set(l_pt.x, l_pt.y, l_pt.z)

            Next

        End Sub




        ''' <summary>
        ''' Orders guides alphabetically by Name. The argument must be an AbstractGuide; a Nothing
        ''' or non-guide argument raises an exception rather than being ordered.
        ''' </summary>
        Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim comp As AbstractGuide = CType(obj, AbstractGuide)

            Return Me.Name.CompareTo(comp.Name)
        End Function
    End Class
    ''' <summary>
    ''' Identity guide: it keeps the inherited XY world plane, so Project and Unproject both leave
    ''' coordinates unchanged. It never prompts and draws nothing.
    ''' </summary>
    Public Class NullGuide
        Inherits WorldPlanarGuide
        Public Sub New()
        End Sub
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "None"
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "1:1 correlation between xyz and uvw"
            End Get
        End Property
        Public Overrides Function PromptForSettings(ByVal VertexServer As VertexServer) As Boolean
            Return True
        End Function
        Public Overrides Sub RenderGuide(ByVal iPipeline As RMA.Rhino.MRhinoDisplayPipeline, ByVal iAttributes As RMA.Rhino.MDisplayPipelineAttributes)
        End Sub
    End Class
    ''' <summary>
    ''' Projects onto an arbitrary plane; u and v are the plane's parameters and w is the signed
    ''' distance along the plane normal.
    ''' </summary>
    Public Class PlanarGuide
        Inherits AbstractGuide
        Protected m_Plane As OnPlane
        ''' <summary>
        ''' The thin and thick grid lines share the same half-transparent black.
        ''' </summary>
        Private Shared thinColor As New OnColor(0, 0, 0, 128)
        Private Shared thickColor As New OnColor(0, 0, 0, 128)
        Private Shared xColor As New OnColor(150, 0, 0)
        Private Shared yColor As New OnColor(0, 150, 0)
        Private Shared zColor As New OnColor(0, 0, 150)


        Public Sub New()
            MyBase.New()
            ' Defaults to the world XY plane at the origin, so an unprompted guide acts as
            ' identity.
            m_Plane = New OnPlane(New On3dPoint(0, 0, 0), New On3dVector(1, 0, 0), New On3dVector(0, 1, 0))
        End Sub
        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Planar projection"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Planar"
            End Get
        End Property
        ''' <summary>
        ''' Example: a plane with origin (0,0,2) and world x and y axes sends the sample (3,4,5) to
        ''' (3,4,3). The offset is signed, so points behind the plane get a negative w.
        ''' </summary>
        Public Overrides Function Project(ByVal iSample As On3dPoint) As On3dPoint
            Dim l_x, l_y As Double
            Call m_Plane.ClosestPointTo(iSample, l_x, l_y)
            Dim l_z As Double = m_Plane.DistanceTo(iSample)
            Return New On3dPoint(l_x, l_y, l_z)
        End Function

        ''' <summary>
        ''' Inverse of Project: origin + x*xaxis + y*yaxis + z*zaxis, so (3,4,3) on the plane above
        ''' gives back (3,4,5).
        ''' </summary>
        Public Overrides Function Unproject(ByVal iSample As On3dPoint) As On3dPoint
            Return m_Plane.PointAt(iSample.x, iSample.y, iSample.z)
        End Function
        Public Overrides Function BakeGuideShape() As MRhinoObject
            Dim l_PlaneSurface As New OnPlaneSurface(m_Plane)

            ' Adds an untrimmed plane surface to the active document and returns the new object.
            Return RhUtil.RhinoApp.ActiveDoc.AddSurfaceObject(l_PlaneSurface)
        End Function
        Public Overrides Function PromptForSettings(ByVal VertexServer As VertexServer) As Boolean
            ' Passes the vertex server's XYZ cloud to the three-point plane picker; if the user
            ' cancels, False is returned and the previous plane is kept.
            Dim l_plane As OnPlane = GUI.RhinoGetters.GetPlane("Origin of projection plane", "X direction of projection plane", "Y direction of projection plane", VertexServer.XYZCloud)
            If l_plane Is Nothing Then Return False
            m_Plane = l_plane
            Return True
        End Function
        Public Overrides Sub RenderGuide(ByVal iPipeline As RMA.Rhino.MRhinoDisplayPipeline, ByVal iAttributes As RMA.Rhino.MDisplayPipelineAttributes)
            If Not IsGuideVisible Then Return
            DrawPlanarGuide(m_Plane, iPipeline)
        End Sub
        ''' <summary>
        ''' Fixed-size box anchored at the plane origin; it does not depend on the plane axes or on
        ''' any sampled points.
        ''' </summary>
        Public Overrides Function Boundingbox() As OnBox
            Return New OnBox(m_Plane.origin, 100, 100, 100)
        End Function
        ''' <summary>
        ''' Grid of 10 lines at spacing 10 with thick-line frequency 0, drawn with depth testing.
        ''' </summary>
        Private Shared Function CreateCPlane(ByVal iPlane As OnPlane) As On3dmConstructionPlane
            Dim l_cplane As New On3dmConstructionPlane()
            l_cplane.m_plane = iPlane
            l_cplane.m_grid_spacing = 10
            l_cplane.m_grid_thick_frequency = 0
            l_cplane.m_bDepthBuffer = True
            l_cplane.m_grid_line_count = 10
            Return l_cplane
        End Function
        Public Overloads Shared Sub DrawPlanarGuide(ByVal iPlane As OnPlane, ByVal iPipeline As RMA.Rhino.MRhinoDisplayPipeline)
            iPipeline.DrawConstructionPlane(CreateCPlane(iPlane), True, True, thinColor, thickColor, xColor, yColor)
        End Sub

        Public Overloads Shared Sub DrawPlanarGuide(ByVal iPlane As OnPlane, ByVal iViewport As RMA.Rhino.MRhinoViewport)

            iViewport.DrawConstructionPlane(CreateCPlane(iPlane), True, True, thinColor, thickColor, xColor, yColor)
        End Sub

    End Class
    ''' <summary>
    ''' Planar guide limited to the three world coordinate planes through the origin. Project uses
    ''' the tag directly, while Unproject, drawing and baking use the m_Plane that CreatePlane
    ''' builds from it.
    ''' </summary>
    Public Class WorldPlanarGuide
        Inherits PlanarGuide
        Enum WorldPlane
            XY
            XZ
            YZ

        End Enum
        Protected m_PlaneTag As WorldPlane = WorldPlane.XY
        ''' <summary>
        ''' The base constructor has already set XY and the tag initializer has run, so CreatePlane
        ''' rebuilds m_Plane from the current tag.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            CreatePlane()
        End Sub

        ''' <summary>
        ''' Uses the three-point plane form (origin, point on x axis, point in plane). Any tag other
        ''' than XY or XZ builds the YZ plane, whose axes are Y and Z and whose normal is +X.
        ''' </summary>
        Protected Sub CreatePlane()
            Select Case m_PlaneTag
                Case WorldPlane.XY
                    m_Plane = New OnPlane(New On3dPoint(0, 0, 0), New On3dPoint(1, 0, 0), New On3dPoint(0, 1, 0))
                Case WorldPlane.XZ
                    ' The second axis is world Z, so the normal is X cross Z, which is -Y.
                    m_Plane = New OnPlane(New On3dPoint(0, 0, 0), New On3dPoint(1, 0, 0), New On3dPoint(0, 0, 1))
                Case Else
                    m_Plane = New OnPlane(New On3dPoint(0, 0, 0), New On3dPoint(0, 1, 0), New On3dPoint(0, 0, 1))

            End Select
        End Sub
        Public Overrides ReadOnly Property Description() As String
            Get
                Return "World planar projection"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "WorldPlanar"
            End Get
        End Property
        ''' <summary>
        ''' Only the coordinate order changes: XZ swaps y and z, and YZ rotates (x,y,z) to (y,z,x).
        ''' The XZ plane's normal is -Y, so its w is -y, as the inherited Unproject reads it.
        ''' </summary>
        Public Overrides Function Project(ByVal iSample As On3dPoint) As On3dPoint
            Select Case m_PlaneTag
                Case WorldPlane.XY
                    Return New On3dPoint(iSample.x, iSample.y, iSample.z)
                Case WorldPlane.XZ
                    Return New On3dPoint(iSample.x, iSample.z, -iSample.y)
                Case Else
                    Return New On3dPoint(iSample.y, iSample.z, iSample.x)

            End Select

        End Function
        Public Overrides Function PromptForSettings(ByVal VertexServer As VertexServer) As Boolean
            Dim current_plane As String = ""
            Select Case m_PlaneTag
                Case WorldPlane.XY : current_plane = "XY"
                Case WorldPlane.XZ : current_plane = "XZ"
                Case Else : current_plane = "YZ"
            End Select
            ' current_plane is both the default and the ByRef result, so it keeps its old value if
            ' the prompt fails.
            Dim option_status = OptionPrompt("World plane projection", New String() {"XY", "XZ", "YZ"}, current_plane, current_plane)
            If option_status Then
                Select Case current_plane
                    Case "XY"
                        m_PlaneTag = WorldPlane.XY
                    Case "XZ"
                        m_PlaneTag = WorldPlane.XZ
                    Case "YZ"
                        m_PlaneTag = WorldPlane.YZ
                    ' Reached only when the returned name matches none of the three options; the
                    ' tag and plane stay unchanged.
                    Case Else
                        Return False
                End Select
            Else
                Return False
            End If
            ' Needed because Unproject, RenderGuide and BakeGuideShape read m_Plane; without it
            ' they would keep using the old plane while Project follows the new tag.
            CreatePlane()
            Return True
        End Function
    End Class


    ''' <summary>
    ''' Maps points to sphere longitude and latitude plus the radial distance from the sphere
    ''' surface.
    ''' </summary>
    Public Class SphericalGuide
        Inherits AbstractGuide
        Protected m_Sphere As New OnSphere
        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Spherical projection"
            End Get
        End Property
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Spherical"
            End Get
        End Property
        ''' <summary>
        ''' w is the distance from the centre minus the radius, so it is positive outside the
        ''' sphere, 0 on it and negative inside.
        ''' </summary>
        Public Overrides Function Project(ByVal iSample As On3dPoint) As On3dPoint
            Dim l_u, l_v As Double
            Call m_Sphere.ClosestPointTo(iSample, l_u, l_v)
            Dim l_w As Double = m_Sphere.Center().DistanceTo(iSample) - m_Sphere.radius

            Return New On3dPoint(l_u, l_v, l_w)
        End Function

        ''' <summary>
        ''' Example: radius 10 at the origin; the point (0,0,15) projects to latitude pi/2 with w =
        ''' 5. Unproject takes the pole (0,0,10) and adds the unit normal scaled by 5, giving
        ''' (0,0,15).
        ''' </summary>
        Public Overrides Function Unproject(ByVal iSample As On3dPoint) As On3dPoint
            Dim location As On3dPoint = m_Sphere.PointAt(iSample.x, iSample.y)
            Dim v As On3dVector = m_Sphere.NormalAt(iSample.x, iSample.y)
            v *= iSample.z
            Return location + v
        End Function


        Public Overrides Function PromptForSettings(ByVal VertexServer As VertexServer) As Boolean
            ' Unlike PlanarGuide, no vertex cloud is passed to the getter. On cancel, False is
            ' returned and the old sphere is kept.
            Dim l_sphere As OnSphere = GUI.RhinoGetters.GetSphere("Origin of spherical guide", "Radius of spherical guide", "Sphere orientation", Nothing)
            If l_sphere Is Nothing Then Return False
            m_Sphere = l_sphere
            Return True
        End Function
        Public Overrides Function BakeGuideShape() As MRhinoObject
            Return RhUtil.RhinoApp.ActiveDoc.AddSurfaceObject(m_Sphere.RevSurfaceForm)
        End Function
        Public Overrides Sub RenderGuide(ByVal iPipeline As RMA.Rhino.MRhinoDisplayPipeline, ByVal iAttributes As RMA.Rhino.MDisplayPipelineAttributes)
            If Not IsGuideVisible Then Return
            iPipeline.DrawBrep(m_Sphere.RevSurfaceForm.BrepForm, New OnColor(0, 0, 0), 4)
        End Sub
        Public Overrides Function Boundingbox() As OnBox
            Return New OnBox(m_Sphere.BoundingBox)
        End Function

    End Class


    ''' <summary>
    ''' Reuses the sphere but flattens its longitude and latitude into a disk in u and v, with the
    ''' south pole at the centre.
    ''' </summary>
    Public Class HyperbolicGuide
        Inherits SphericalGuide
        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Spherical hyperbolic guide"
            End Get
        End Property
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Hyperbolic"
            End Get
        End Property




        ''' <summary>
        ''' w is the same signed radial offset as in SphericalGuide; only the x and y outputs
        ''' differ.
        ''' </summary>
        Public Overrides Function Project(ByVal iSample As On3dPoint) As On3dPoint
            Dim l_x, l_y As Double
            Dim u, v As Double
            Call m_Sphere.ClosestPointTo(iSample, u, v)
            Dim w As Double = m_Sphere.Center().DistanceTo(iSample) - m_Sphere.radius
            ' Latitude runs from -pi/2 to pi/2, so shifting it gives 0 at the south pole and pi at
            ' the north pole. Squaring this makes the disk radius grow from 0 to about 9.87.
            v += Math.PI / 2
            v *= v
            ' Polar layout with longitude measured from the +y axis. Example: an equator point at
            ' longitude 0 gives radius (pi/2)^2 ≈ 2.467 and lands at (0, 2.467).
            l_x = v * Math.Sin(u)
            l_y = v * Math.Cos(u)

            Return New On3dPoint(l_x, l_y, w)
        End Function


        Public Overrides Function Unproject(ByVal iSample As On3dPoint) As On3dPoint
            Dim u, v As Double
            ' Distance from the sample to the z axis, which is the disk radius r = x²+y² in the xy
            ' plane.
            Dim dist As Double = iSample.DistanceTo(New On3dPoint(0, 0, iSample.z))
            ' Undoes the square and the shift: sqrt(2.467) - pi/2 ≈ 0, so the example point
            ' returns to the equator.
            v = Math.Sqrt(dist) - Math.PI / 2
            u = Math.Asin(iSample.x / dist)
            ' Asin only covers -pi/2 to pi/2. When y is negative, acos(y/r) exceeds pi/2, and
            ' mirroring to pi - u restores longitudes on the far half; the range differs from the
            ' 0..2pi of Project, but it gives the same angle.
            If Math.Acos(iSample.y / dist) > Math.PI / 2 Then u = (Math.PI - u)
            Dim norm As On3dVector = m_Sphere.NormalAt(u, v)
            norm *= iSample.z
            Return m_Sphere.PointAt(u, v) + norm

        End Function


        Public Overrides Sub RenderGuide(ByVal iPipeline As RMA.Rhino.MRhinoDisplayPipeline, ByVal iAttributes As RMA.Rhino.MDisplayPipelineAttributes)
            If Not IsGuideVisible Then Return
            iPipeline.DrawBrep(m_Sphere.RevSurfaceForm.BrepForm, New OnColor(0, 0, 0), 1)
            Dim arrow As MRhinoArrowhead = New MRhinoArrowhead
            arrow.m_point = New On3dPoint(0, 0, 0)
            arrow.m_direction = New On3dVector(0, 1, 0)
            ' Arrow placed at the south pole, the point that Project sends to the disk centre, on
            ' a plane whose normal is the sphere's x axis.
            iPipeline.DrawArrow(New OnPlane(m_Sphere.SouthPole, m_Sphere.plane.xaxis), arrow)

        End Sub

    End Class
    ''' <summary>
    ''' Uses a NURBS surface's own u and v parameters; w is the distance to the surface, signed by
    ''' the side of the surface normal the sample lies on.
    ''' </summary>
    Public Class SurfaceGuide
        Inherits AbstractGuide
        Protected m_Surface As IOnSurface
        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Nurbs surface u,v projection"
            End Get
        End Property
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Surface"
            End Get
        End Property
        Public Overrides Function Project(ByVal iSample As On3dPoint) As On3dPoint
            ' Without a selected surface, Project falls back to identity.
            If m_Surface Is Nothing Then Return New On3dPoint(iSample)
            Dim k As New On3dPoint(0, 0, 0)
            Dim u, v As Double
            Call m_Surface.GetClosestPoint(iSample, u, v)
            Dim w As Double = iSample.DistanceTo(m_Surface.PointAt(u, v))
            Dim vec As On3dVector = iSample - m_Surface.PointAt(u, v)
            Dim norm As On3dVector = m_Surface.NormalAt(u, v)
            vec.Unitize()
            ' Both vectors have unit length, so their tips are more than about √2 apart exactly
            ' when the angle between them exceeds 90°, meaning the sample lies behind the normal.
            ' A sample on the surface gives w = 0, so the sign does not matter there.
            If (k + vec).DistanceTo(k + norm) > 1.414 Then w *= -1
            Return New On3dPoint(u, v, w)

        End Function
        ''' <summary>
        ''' Needs m_Surface to be set; there is no fallback to identity here, unlike Project.
        ''' </summary>
        Public Overrides Function Unproject(ByVal iSample As On3dPoint) As On3dPoint
            Dim norm As On3dVector = m_Surface.NormalAt(iSample.x, iSample.y)
            norm *= iSample.z
            Return m_Surface.PointAt(iSample.x, iSample.y) + norm
        End Function
        Public Overrides Function BakeGuideShape() As MRhinoObject
            If (m_Surface Is Nothing) Then Return Nothing
            Return RhUtil.RhinoApp.ActiveDoc.AddSurfaceObject(m_Surface)
        End Function
        '''<summary>         
        ''' in local coordinates
        '''</summary>
        Public Overrides Function Boundingbox() As OnBox
            Return New OnBox(m_Surface.BoundingBox)
        End Function
        Public Overrides Function PromptForSettings(ByVal VertexServer As VertexServer) As Boolean
            Dim iSelect As New MRhinoGetObject
            iSelect.SetCommandPrompt("Select a guide surface")
            iSelect.SetGeometryFilter(RMA.Rhino.IRhinoGetObject.GEOMETRY_TYPE_FILTER.surface_object)
            iSelect.AcceptNothing(True)
            iSelect.EnablePreSelect(False)
            iSelect.EnablePostSelect(True)
            ' Asks for exactly one surface and accepts only selection made after the prompt.
            Dim getres As RMA.Rhino.IRhinoGet.result = iSelect.GetObjects(1, 1)
            If getres = RMA.Rhino.IRhinoGet.result.object Then
                Dim surf As IOnSurface = iSelect.Object(0).Surface
                Dim onsurf As OnSurface = surf.DuplicateSurface
                Dim u, v As Double
                ' Resets the copy's domains to [0, width] and [0, height], so u and v become
                ' roughly lengths; for example, a 20×5 surface gives u in 0..20 and v in 0..5.
                ' Only the duplicate is changed, not the document object.
                Call onsurf.GetSurfaceSize(u, v) 'set the domain to the surface size
                Call onsurf.SetDomain(0, 0, u)
                Call onsurf.SetDomain(1, 0, v)
                m_Surface = onsurf
                ' Clears the selection left over from the pick before returning.
                RhUtil.RhinoApp.ActiveDoc.UnselectAll()
                Return True
            End If
            Return False

        End Function
    End Class
End Namespace
