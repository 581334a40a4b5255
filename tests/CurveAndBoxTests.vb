Imports RMA.OpenNURBS

Public Class CurveAndBoxTests
    ''' <summary>
    ''' Labels each text dot as "text@point" in document order, which lets the tests compare dot
    ''' texts and positions as strings.
    ''' </summary>
    Private Shared Function Dots() As List(Of String)
        Return Session.Objects().Select(Function(o) TryCast(o.Geometry(), OnTextDot)).Where(Function(d) d IsNot Nothing).Select(Function(d) d.m_text & "@" & d.m_point.ToString()).ToList()
    End Function

    <Fact>
    Public Sub CurveFromControlPointsReplacesTheCurveFromTheFourthPointOn()
        ' Five typed points, then an empty answer to finish the command.
        Dim output As String = Session.Run("CurveFromCP", "0,0,0", "1,2,0", "3,2,0", "4,0,0", "5,1,0", "")
        Assert.Contains("CurveFromCP: success", output)
        Dim curve As OnNurbsCurve = DirectCast(Session.Objects().Single().Geometry(), OnNurbsCurve)
        Assert.Equal("5,1,0", curve.PointAtEnd.ToString())
        ' With the OpenNURBS count of order + point count − 2, seven knots match, for example,
        ' order 4 over all five points.
        Assert.Equal(7, curve.KnotCount)
    End Sub

    <Fact>
    Public Sub KnotAnalysisDotsTheDistinctKnotsAndDiscontinuitiesTheCorners()
        ' Object 1 is the polyline, whose Discontinuities dots mark its two inner corners. Object
        ' 2 is the curve, whose KnotVector dots are numbered 0 to 2 at its distinct knots. The
        ' polyline's dots therefore come first.
        Session.Run("Polyline 0,0,0 5,0,0 5,5,0 0,5,0", "Curve 0,0,0 1,2,0 3,2,0 4,0,0 5,1,0", "CurveKnotAnalysis", "1", "Discontinuities", "CurveKnotAnalysis", "2", "KnotVector")
        Assert.Equal({"0@5,0,0", "1@5,5,0", "0@0,0,0", "1@2.75,1.5,0", "2@5,1,0"}, Dots())
    End Sub

    <Fact>
    Public Sub EqualSegmentsDotsEveryPercentOfTheLength()
        ' A 10-unit line, so the dot numbered i sits at i percent of its length: for i=50, 10 ·
        ' 50/100 = 5.
        Session.Run("Polyline 0,0,0 10,0,0", "CurveKnotAnalysis", "1", "EqualSegments")
        Dim labels As List(Of String) = Dots()
        Assert.True(labels.Count >= 100)
        Assert.Equal("0@0,0,0", labels(0))
        Assert.Equal("50@5,0,0", labels(50))
    End Sub

    <Fact>
    Public Sub AnalysisCancelledAtItsPromptAddsNothing()
        ' The empty answer at the analysis prompt cancels it, and only the polyline stays in the
        ' document.
        Dim output As String = Session.Run("Polyline 0,0,0 10,0,0", "CurveKnotAnalysis", "1", "")
        Assert.Contains("CurveKnotAnalysis: cancel", output)
        Assert.Single(Session.Objects())
    End Sub

    <Fact>
    Public Sub BoundingBoxCornersAreDottedInCornerOrder()
        ' The box spans (0,0,0)-(2,3,1). Corner i takes x from bit 2, y from bit 1 and z from bit
        ' 0; for example 5 = binary 101 gives 2,0,1.
        Session.Run("Polyline 0,0,0 2,0,1 2,3,1", "TestOnBoundingBoxCornerStructure", "1")
        Assert.Equal({"0@0,0,0", "1@0,0,1", "2@0,3,0", "3@0,3,1", "4@2,0,0", "5@2,0,1", "6@2,3,0", "7@2,3,1"}, Dots())
    End Sub

    <Fact>
    Public Sub BrepBoxIsAClosedTenUnitCube()
        Dim output As String = Session.Run("TestOn_BRepBox", "List")
        Assert.Contains("brep faces=6 edges=12 naked=0 box=(0,0,0)-(10,10,10)", output)
    End Sub
End Class
