Imports RMA.OpenNURBS

Public Class HullAndCircleTests
    <Fact>
    Public Sub ConvexHullIsClosedThroughTheOuterPoints()
        ' The six points are objects 1 to 6, and the hull is object 7. The point 2,1 lies inside,
        ' and 2,0 lies on the bottom edge, so neither may appear in the hull.
        Dim output As String = Session.Run("Point 0,0,0", "Point 4,0,0", "Point 4,3,0", "Point 0,3,0", "Point 2,1,0", "Point 2,0,0", "ConvexHull", "All")
        Assert.Contains("ConvexHull: success", output)
        Dim hull As OnPolylineCurve = Session.Geometry(Of OnPolylineCurve)(7)
        ' The hull starts at 4,0,0 and repeats it at the end to close.
        Assert.Equal({"4,0,0", "4,3,0", "0,3,0", "0,0,0", "4,0,0"}, Session.Points(hull))
    End Sub

    <Fact>
    Public Sub SpanningCircleIsTheSmallestAroundThePoints()
        Session.Run("Point 0,0,0", "Point 4,0,0", "Point 4,3,0", "Point 0,3,0", "Point 2,1,0", "SpanningCircle", "All")
        Dim circle As OnArcCurve = Session.Geometry(Of OnArcCurve)(6)
        ' The circle through a 4 by 3 rectangle's corners has its centre at the middle of the
        ' diagonal, (2, 1.5).
        Assert.Equal("2,1.5,0", circle.m_circle.Center.ToString())
        ' The radius is half the diagonal, √(4² + 3²)/2 = 2.5, compared to nine decimals.
        Assert.Equal(2.5, circle.m_circle.radius, 9)
    End Sub

    <Fact>
    Public Sub SpanningCircleOfAnObtuseTriangleSpansItsLongestSide()
        Session.Run("PointCloud 0,0,0 10,0,0 5,1,0 4,-1,0", "SpanningCircle", "1")
        Dim circle As OnArcCurve = Session.Geometry(Of OnArcCurve)(2)
        ' The points 5,1 and 4,−1 lie within 5 of (5,0), so the circle on the longest side holds
        ' them all.
        Assert.Equal("5,0,0", circle.m_circle.Center.ToString())
        Assert.Equal(5.0, circle.m_circle.radius, 9)
        ' Two points, an obtuse triple and a hull whose circles pass through obtuse triples.
        Session.Run("PointCloud 0,0,0 4,0,0", "SpanningCircle", "1")
        ' For two points the circle is centred on their midpoint.
        Assert.Equal("2,0,0", Session.Geometry(Of OnArcCurve)(2).m_circle.Center.ToString())
        Session.Run("PointCloud 0,0,0 10,0,0 5,1,0", "SpanningCircle", "1")
        ' For an obtuse triple the circle is centred on the middle of the longest side, not on the
        ' circumcentre.
        Assert.Equal("5,0,0", Session.Geometry(Of OnArcCurve)(2).m_circle.Center.ToString())
        Session.Run("PointCloud 1.7,3.5,0 6.9,4,0 1.6,9.5,0 0.9,9.7,0 4.9,6.4,0 0.5,1.2,0 2.1,0.9,0", "SpanningCircle", "1")
        Assert.Equal(4.61666706, Session.Geometry(Of OnArcCurve)(2).m_circle.radius, 6)
    End Sub
End Class
