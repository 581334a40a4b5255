Imports RMA.OpenNURBS
Imports PointConstruct.Components

Public Class VoronoiTests
    Private Const Sites As String = "0.3,0.2,0 7.1,1.3,0 3.2,5.1,0 9.4,6.2,0 1.1,8.3,0 5.2,3.4,0 8.3,9.1,0 2.2,2.6,0 6.1,7.4,0 4.3,9.2,0 9.1,0.4,0 0.2,5.3,0"

    Private Shared Function Contains(ByVal pl As OnPolyline, ByVal p As On3dPoint) As Boolean
        Dim inside As Boolean = False
        ' Even-odd ray test: each edge that crosses the horizontal line through p to the right of
        ' p flips the result; the polyline must end on its start point, since only consecutive
        ' pairs are used.
        For i As Integer = 0 To pl.Count - 2
            Dim a = pl(i), b = pl(i + 1)
            If (a.y > p.y) <> (b.y > p.y) AndAlso p.x < a.x + (p.y - a.y) * (b.x - a.x) / (b.y - a.y) Then inside = Not inside
        Next
        Return inside
    End Function
    Private Shared Function Area(ByVal pl As OnPolyline) As Double
        Dim sum As Double = 0
        ' Shoelace formula; for example, the closed square 0,0 1,0 1,1 0,1 0,0 sums to 2, giving
        ' an area of 1.
        For i As Integer = 0 To pl.Count - 2 : sum += pl(i).x * pl(i + 1).y - pl(i + 1).x * pl(i).y : Next
        Return Math.Abs(sum) / 2
    End Function

    <Fact>
    Public Sub CellsPartitionTheBoxWithOneSiteEach()
        Dim output As String = Session.Run("PointCloud " & Sites, "Voronoi", "1", "0.001", "Complete")
        Assert.Contains("Voronoi: success", output)
        ' These sites carry no PointCloud prefix, so all twelve are parsed.
        Dim sitePoints = Sites.Split(" "c).Select(Function(s) RMA.Rhino.MRhinoGetPoint.ParsePoint(s)).ToList()
        ' Every object after the first is cast to a polyline curve, so the first object must be
        ' the only one that is not a cell.
        Dim cells = Session.Objects().Skip(1).Select(Function(o) DirectCast(o.Geometry(), OnPolylineCurve).m_pline).ToList()
        Assert.Equal(sitePoints.Count, cells.Count)
        For Each cell In cells
            Assert.Equal(1, sitePoints.Where(Function(p) Contains(cell, p)).Count())
        Next
        ' The cells tile the sites' box grown by 10 % about its centre (the noise moves it slightly).
        Assert.Equal(9.2 * 1.1 * 9.0 * 1.1, cells.Sum(Function(c) Area(c)), 1)
    End Sub

    <Fact>
    Public Sub AreaShaderColoursTheSmallestAndLargestCellAtTheGradientEnds()
        Dim vs As New VertexServer()
        For Each s In Sites.Split(" "c) : vs.Add(RMA.Rhino.MRhinoGetPoint.ParsePoint(s)) : Next
        Dim fs As New Delaunay.FaceServer(vs)
        fs.ComputeSolution()
        Dim cells As New Voronoi.VoronoiCellServer(fs)
        cells.ComputeSolution()
        Dim painter As New Voronoi.Painters.AreaPainter()
        painter.Paint(cells)
        ' Cell indexes are sorted by ascending area, so the first and last index give the smallest
        ' and the largest cell.
        Dim byArea = Enumerable.Range(0, cells.Count).OrderBy(Function(i) cells(i).RMA_Area).ToList()
        Assert.Equal("60,0,15", cells(byArea.First()).Colour.ToString())
        Assert.Equal("110,240,50", cells(byArea.Last()).Colour.ToString())
    End Sub
End Class
