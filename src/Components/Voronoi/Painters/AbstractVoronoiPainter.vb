' Colours the cells of a Voronoi diagram and draws them in the Rhino display pipeline. Paint
' passes the construct to a subclass's Paint_Diagram, which stores a colour on each cell, and
' Render later draws each cell boundary using the colours the last Paint call left on the cells.
' The area, circumference and asymmetry painters follow the same pattern. Each computes one number
' per cell and finds the smallest and largest values. It then places four gradient grips across
' that range and solves each cell's colour from the gradient.
Imports PointConstruct.Components
Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Components.Voronoi.Painters
Public MustInherit Class AbstractVoronoiPainter
 Implements IConstructPainter
 Public MustOverride ReadOnly Property Description() As String Implements PointConstruct.Components.IConstructPainter.Description
 Public MustOverride ReadOnly Property Name() As String Implements PointConstruct.Components.IConstructPainter.Name
 ''' <summary>
 ''' Subclasses write each cell's Colour here; Render reads those colours back.
 ''' </summary>
 Protected MustOverride Sub Paint_Diagram(ByVal construct As VoronoiCellServer)

 Public Sub Paint(ByVal construct As IPointConstructAlgorithm, Optional ByVal goo As Object = Nothing) Implements PointConstruct.Components.IConstructPainter.Paint
  ' A null construct leaves the cell colours untouched.
  If (construct Is Nothing) Then Return
  ' The IPointConstructAlgorithm is converted to VoronoiCellServer to match the Paint_Diagram
  ' parameter.
  Paint_Diagram(construct)
 End Sub

 ''' <summary>
 ''' Painters without settings report success without asking the user anything.
 ''' </summary>
 Public Overridable Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean Implements PointConstruct.Components.IConstructPainter.PromptForSettings
  Return True
 End Function

 Public Overridable Sub Render(ByVal dp As MRhinoDisplayPipeline, ByVal att As MDisplayPipelineAttributes, ByVal construct As IPointConstructAlgorithm) Implements PointConstruct.Components.IConstructPainter.Render
  ' DirectCast throws InvalidCastException unless the construct is a VoronoiCellServer.
  Dim vor_construct As VoronoiCellServer = DirectCast(construct, VoronoiCellServer)
  Dim bounds_cache() As OnPolyline = vor_construct.CellBoundaries

  If bounds_cache Is Nothing Then Return
  ' Boundary j is drawn with the colour of cell j, so CellBoundaries must be indexed in the same
  ' order as the cells.
  For j As Integer = 0 To bounds_cache.GetUpperBound(0)
   ' The polygon goes first so the outline drawn next stays visible on top of it.
   dp.DrawPolygon(bounds_cache(j), vor_construct(j).Colour, True)
   dp.DrawPolyline(bounds_cache(j))
  Next
 End Sub
End Class

'Simplest voronoi painter to assign random colours
Public Class RandomPainter
 Inherits AbstractVoronoiPainter

 Public Overrides ReadOnly Property Description() As String
  Get
   Return "Assign random colors to voronoi cells"
  End Get
 End Property

 Public Overrides ReadOnly Property Name() As String
  Get
   Return "Random"
  End Get
 End Property

 Protected Overrides Sub Paint_Diagram(ByVal construct As VoronoiCellServer)
  Dim c As New Random

  For Each cell As VoronoiCell In construct
   ' Random.Next excludes its upper bound, so each channel falls in 0 to 254.
   cell.Colour = New OnColor(c.Next(0, 255), c.Next(0, 255), c.Next(0, 255))
  Next
 End Sub
End Class

'Paint according to cell area
Public Class AreaPainter
 Inherits AbstractVoronoiPainter

 Public Overrides ReadOnly Property Description() As String
  Get
   Return "Colour cells by the squareroot of their area"
  End Get
 End Property

 Public Overrides ReadOnly Property Name() As String
  Get
   Return "Area"
  End Get
 End Property

 Protected Overrides Sub Paint_Diagram(ByVal construct As VoronoiCellServer)
  ' A fresh Random is created on every call, so each repaint gives new colours.
  Dim Area() As Double
  Dim A_max, A_min As Double
  ' The min and max start at opposite extremes so the first cell sets both.
  A_min = Double.MaxValue
  A_max = Double.MinValue

  ReDim Area(0 To construct.Count - 1)
  For i As Integer = 0 To construct.Count - 1
   ' The square root compresses the range, so a few very large cells do not push all the others
   ' into the low end of the gradient.
   Area(i) = Math.Sqrt(construct(i).RMA_Area)
   A_min = Math.Min(A_min, Area(i))
   A_max = Math.Max(A_max, Area(i))
  Next

  ' Add in colour gradient
  Dim colGradient As New RhLib.GUI.OnColorGradient
  ' The grips sit at 0, 0.1, 0.5 and 1 of the range. For example, with a min of 2 and a max of 12
  ' they sit at 2, 3, 7 and 12. A cell at 5 gets t = 0.5 between (200,0,30) and (230,170,0), which
  ' gives (215,85,15).
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(A_min + (0 / 8) * (A_max - A_min), 60, 0, 15))
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(A_min + (0.8 / 8) * (A_max - A_min), 200, 0, 30))
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(A_min + (4 / 8) * (A_max - A_min), 230, 170, 0))
  ' When every cell has the same value, all grips share one value and each cell gets the colour of
  ' the first grip after sorting.
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(A_min + (8 / 8) * (A_max - A_min), 110, 240, 50))

  ' Add in colours
  For i As Integer = 0 To construct.Count - 1
   ' With no cells the gradient is built but never evaluated.
   construct(i).Colour = colGradient.SolveColor(Area(i))
  Next
 End Sub
End Class

'Paint according to cell circumference
Public Class CircumferencePainter
 Inherits AbstractVoronoiPainter

 Public Overrides ReadOnly Property Description() As String
  Get
   Return "Colour cells by their circumference length"
  End Get
 End Property

 Public Overrides ReadOnly Property Name() As String
  Get
   Return "Circumference"
  End Get
 End Property

 Protected Overrides Sub Paint_Diagram(ByVal construct As VoronoiCellServer)
  Dim Circumference() As Double
  Dim c_max, c_min As Double
  c_min = Double.MaxValue
  c_max = Double.MinValue

  ReDim Circumference(0 To construct.Count - 1)
  For i As Integer = 0 To construct.Count - 1
   Circumference(i) = construct(i).Circumference
   c_min = Math.Min(c_min, Circumference(i))
   c_max = Math.Max(c_max, Circumference(i))
  Next

  ' Add in colour gradient
  Dim colGradient As New RhLib.GUI.OnColorGradient
  ' The same 0, 0.1, 0.5, 1 grip spacing as AreaPainter, but with a blue-to-cyan ramp and raw
  ' lengths with no square root.
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(c_min + (0 / 8) * (c_max - c_min), 25, 0, 60))
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(c_min + (0.8 / 8) * (c_max - c_min), 65, 0, 200))
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(c_min + (4 / 8) * (c_max - c_min), 0, 150, 230))
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(c_min + (8 / 8) * (c_max - c_min), 120, 255, 220))

  ' Add in colours
  For i As Integer = 0 To construct.Count - 1
   construct(i).Colour = colGradient.SolveColor(Circumference(i))
  Next
 End Sub
End Class

'Paint according to cell asymetry
Public Class AsymmetryPainter
 Inherits AbstractVoronoiPainter

 Public Overrides ReadOnly Property Description() As String
  Get
   Return "Colour cells by their site asymmetry"
  End Get
 End Property

 Public Overrides ReadOnly Property Name() As String
  Get
   Return "Asymmetry"
  End Get
 End Property

 Protected Overrides Sub Paint_Diagram(ByVal construct As VoronoiCellServer)
  Dim Asymmetry() As Double
  Dim a_max, a_min As Double
  a_min = Double.MaxValue
  a_max = Double.MinValue

  ReDim Asymmetry(0 To construct.Count - 1)
  For i As Integer = 0 To construct.Count - 1
   ' The distance from the site to the point given by Projection_P_OntoBoundary.
   Asymmetry(i) = construct(i).Site.DistanceTo(construct(i).Projection_P_OntoBoundary)
   ' Dividing by the bounding-box diagonal makes the measure independent of cell size, so a small
   ' cell and a large cell with the same shape score alike.
   Asymmetry(i) = Asymmetry(i) / construct(i).SimpleBoundary.BoundingBox.Diagonal.Length
   a_min = Math.Min(a_min, Asymmetry(i))
   a_max = Math.Max(a_max, Asymmetry(i))
  Next

  ' Add in colour gradient
  Dim colGradient As New RhLib.GUI.OnColorGradient
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(a_min + (0 / 8) * (a_max - a_min), 0, 50, 0))
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(a_min + (0.8 / 8) * (a_max - a_min), 60, 200, 0))
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(a_min + (4 / 8) * (a_max - a_min), 180, 255, 40))
  colGradient.Add(New RhLib.GUI.OnColorGradientGrip(a_min + (8 / 8) * (a_max - a_min), 255, 230, 40))

  ' Add in colours
  For i As Integer = 0 To construct.Count - 1
   construct(i).Colour = colGradient.SolveColor(Asymmetry(i))
  Next
 End Sub
End Class
End Namespace
