Imports System.Windows.Forms
Imports RMA.OpenNURBS

Public Class Voronoi3DTests
    Private Const Sites As String = "PointCloud 0,0,0 4,0,1 0,4,2 4,4,0 2,2,4 1,3,1"

    ''' <summary>
    ''' Answers the next file dialog as a user types a path into it and presses its button, and
    ''' the next message box with OK.
    ''' </summary>
    Private Shared Function AnswerDialogs(ByVal path As String) As Timer
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       Dim buttons = AllControls(form).OfType(Of Button)().ToList()
                                       ' A file dialog is recognised by a combo box still showing
                                       ' the default name; once the path is typed in, the text no
                                       ' longer matches, so later ticks leave that dialog alone.
                                       Dim name = AllControls(form).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.Text = "3DVoronoiSolution")
                                       If name IsNot Nothing Then
                                           name.Text = path
                                           ' Clicked after the tick, so the tick can answer an overwrite prompt.
                                           form.BeginInvoke(New MethodInvoker(AddressOf buttons.First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick))
                                       ElseIf buttons.Any(Function(b) b.Text = "OK") AndAlso Not TypeOf form Is PointConstruct.GUI.CullerBrowser Then
                                           buttons.First(Function(b) b.Text = "OK").PerformClick()
                                       End If
                                   Next
                               End Sub
        ' Ticks run on the UI thread's message loop, and a modal dialog keeps that loop pumping,
        ' so dialogs opened during a blocking Session.Run are still answered; the caller stops the
        ' timer by disposing it.
        timer.Start()
        Return timer
    End Function
    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        ' Flattens the control tree depth first, with each control followed by all of its
        ' descendants, so buttons and combo boxes nested in panels are found.
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Private Shared Function CellMeshes() As List(Of OnMesh)
        ' Every mesh in the session counts as a cell, and objects with other geometry are dropped.
        Return Session.Objects().Select(Function(o) TryCast(o.Geometry(), OnMesh)).Where(Function(m) m IsNot Nothing).ToList()
    End Function
    ''' <summary>
    ''' Widens the float mesh vertex to a double point so that the vector arithmetic below is done
    ''' in doubles.
    ''' </summary>
    Private Shared Function P(ByVal v As On3fPoint) As On3dPoint
        Return New On3dPoint(v.x, v.y, v.z)
    End Function
    ''' <summary>
    ''' Inside a convex cell means on the same side of every face plane as the cell's centre.
    ''' </summary>
    Private Shared Function Inside(ByVal mesh As OnMesh, ByVal site As On3dPoint) As Boolean
        ' The centre is the plain average of the vertices, which lies inside a convex cell.
        Dim centre As New On3dPoint(0, 0, 0)
        For i As Integer = 0 To mesh.m_V.Count - 1
            centre.Set(centre.x + mesh.m_V(i).x / mesh.m_V.Count, centre.y + mesh.m_V(i).y / mesh.m_V.Count, centre.z + mesh.m_V(i).z / mesh.m_V.Count)
        Next
        For Each f As OnMeshFace In mesh.m_F
            ' Each face's plane comes from its first three vertices, and n is that plane's normal.
            Dim a = P(mesh.m_V(f.vi(0))), b = P(mesh.m_V(f.vi(1))), c = P(mesh.m_V(f.vi(2)))
            Dim n As On3dVector = OnUtil.ON_CrossProduct(b - a, c - a)
            ' The product is negative only when the site and the centre lie on opposite sides of
            ' the plane; the small tolerance lets a site lying on a face plane, where one factor
            ' is near zero, still count as inside.
            If OnUtil.ON_DotProduct(n, site - a) * OnUtil.ON_DotProduct(n, centre - a) < -0.000001 Then Return False
        Next
        Return True
    End Function
    Private Shared Function Volume(ByVal mesh As OnMesh) As Double
        ' Sums the signed volumes of the tetrahedra spanned by the origin and each face, which
        ' adds up to the enclosed volume for a closed mesh; Abs removes the sign set by the face
        ' orientation.
        Dim v As Double = 0
        For Each f As OnMeshFace In mesh.m_F
            Dim a = P(mesh.m_V(f.vi(0))) - New On3dPoint(0, 0, 0), b = P(mesh.m_V(f.vi(1))) - New On3dPoint(0, 0, 0), c = P(mesh.m_V(f.vi(2))) - New On3dPoint(0, 0, 0)
            v += OnUtil.ON_DotProduct(a, OnUtil.ON_CrossProduct(b, c)) / 6
        Next
        Return Math.Abs(v)
    End Function

    <Fact>
    Public Sub CellsAreClosedEachHoldsOneSiteAndTheyFillTheBox()
        ' The same sites are built twice, as meshes and then as polysurfaces, and the List output
        ' is kept to check the polysurfaces.
        Dim output As String = Session.Run(Sites, "3DVoronoi", "1", "", "Meshes", "3DVoronoi", "1", "", "Polysurfaces", "List")
        ' Skip(1) drops the PointCloud keyword, which leaves the six site coordinates.
        Dim sitePoints = Sites.Split(" "c).Skip(1).Select(Function(s) RMA.Rhino.MRhinoGetPoint.ParsePoint(s)).ToList()
        Dim cells As List(Of OnMesh) = CellMeshes()
        Assert.Equal(sitePoints.Count, cells.Count)
        For Each cell As OnMesh In cells
            Assert.Equal(1, sitePoints.Where(Function(s) Inside(cell, s)).Count())
        Next
        ' The box is the union of all cell bounding boxes, starting from the first cell's box.
        Dim box As New PointConstruct.Components.OnBox(cells(0).BoundingBox())
        For Each cell As OnMesh In cells : box.Grow(cell.BoundingBox()) : Next
        ' The volumes match the box volume to three decimals only if the cells fill it with no
        ' gaps or overlaps.
        Assert.Equal(box.Volume, cells.Sum(Function(c) Volume(c)), 3)
        ' naked=0 means no open edges, so this requires all six polysurfaces to be closed.
        Assert.Equal(6, System.Text.RegularExpressions.Regex.Matches(output, "brep faces=\d+ edges=\d+ naked=0 ").Count)
    End Sub

    <Fact>
    Public Sub PointsThatDifferOnlyInHeightGetCellsOfTheirOwn()
        ' The eight corners form pairs that share x and y and differ only in z, and the ninth site
        ' sits at the centre; nine brep entries show that each site got its own cell.
        Dim output As String = Session.Run("PointCloud -1,-1,-1 1,-1,-1 -1,1,-1 1,1,-1 -1,-1,1 1,-1,1 -1,1,1 1,1,1 0,0,0", "3DVoronoi", "1", "", "Polysurfaces", "List")
        Assert.Equal(9, System.Text.RegularExpressions.Regex.Matches(output, "brep faces=").Count)
        Assert.Contains("brep faces=14 edges=36 naked=0 ", output)
    End Sub

    <Fact>
    Public Sub SavedSolutionImportsItsCellsInAGroupAndIsSavedOver()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "PointConstructTest.3dv")
        ' The file is removed first, so its existence afterwards proves that this run wrote it.
        IO.File.Delete(path)
        Dim output As String
        Using AnswerDialogs(path)
            ' The second 3DVoronoi run saves again to the same path, and the timer answers the
            ' overwrite prompt with OK.
            output = Session.Run(Sites, "3DVoronoi", "1", "", "File", "Import3DVoronoiSolution", "SubSet", "2", "4", "Boundaries", "3DVoronoi", "1", "", "File")
        End Using
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(output, "3DVoronoi: success").Count)
        Assert.True(New IO.FileInfo(path).Length > 4)
        Assert.True(IO.File.Exists(path))
        ' Six sites produce six bubbles in the saved file.
        Assert.Contains("6 voronoi bubbles were read from file.", output)
        Assert.Contains("Import3DVoronoiSolution: success", output)
        ' Every object after the first must be a polyline curve in a group named with the
        ' "3DVoronoi solution " prefix.
        Dim imported = Session.Objects().Skip(1).ToList()
        Assert.NotEmpty(imported)
        Assert.True(imported.All(Function(o) TypeOf o.Geometry() Is OnPolylineCurve AndAlso RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().GroupName(o).StartsWith("3DVoronoi solution ")))
    End Sub

    <Fact>
    Public Sub UnreadableFileFailsTheImport()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "PointConstructBroken.3dv")
        ' Two bytes are written, too few for any solution data, so the read must fail.
        IO.File.WriteAllBytes(path, {1, 2})
        Dim output As String
        Using AnswerDialogs(path)
            output = Session.Run("Import3DVoronoiSolution")
        End Using
        Assert.Contains("Import3DVoronoiSolution: failure", output)
        ' A failed import leaves the session with no objects at all.
        Assert.Empty(Session.Objects())
    End Sub
End Class
