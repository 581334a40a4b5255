' A panel with a rounded border, a title and a fold button that shrinks it to the title row or
' expands it to the height a subclass asks for. Every change of state, size, radius or title goes
' through ComputeUI, which places the button, sets the height, rebuilds the border path and
' repaints. The Paint handler draws the border, title and button icon, then calls the subclass's
' PaintGuts. Painting and DesiredHeight both use m_Graphics, which is created once in the Load
' handler.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace RhLib.GUI
Public MustInherit Class ICollapsableFrame

 Protected m_Title As String
 Protected m_DrawTitle As Boolean = True
 Protected m_Radius As Integer = 4
 ''' <summary>
 ''' Frames start folded.
 ''' </summary>
 Protected m_Collapsed As Boolean = True

 ''' <summary>
 ''' The hit area for the fold button, used by both mouse handlers.
 ''' </summary>
 Protected m_ButtonRec As Rectangle
 Protected m_BorderPath As GraphicsPath
 ''' <summary>
 ''' Created in Load and reused for all drawing and text measuring instead of the Graphics passed in
 ''' PaintEventArgs.
 ''' </summary>
 Protected m_Graphics As Graphics

 Public Sub New()
  InitializeComponent()
 End Sub

 Protected MustOverride Sub PaintGuts()
 ''' <summary>
 ''' ComputeUI only calls this when the frame is unfolded and m_Graphics exists, so overrides may
 ''' measure with m_Graphics.
 ''' </summary>
 Protected MustOverride Function DesiredHeight() As Integer

 Private Sub CollapsableFrame_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
  m_Graphics = CreateGraphics()
  ComputeUI()
 End Sub

 Public Enum FoldUnfoldFlag As Integer
  Fold = 0
  Unfold = 1
  Toggle = 2
 End Enum
 ''' <summary>
 ''' Fold/Unfold the object
 ''' </summary>
 ''' <param name="flag"></param>
 ''' <remarks>When folded, only the Title is visible</remarks>
 Public Overloads Sub FoldUnfold(Optional ByVal flag As FoldUnfoldFlag = FoldUnfoldFlag.Toggle)

  ' Fold and Unfold do nothing when the frame is already in that state; Toggle always flips it.
  Select Case flag
   Case FoldUnfoldFlag.Fold
    If m_Collapsed Then Return
   Case FoldUnfoldFlag.Unfold
    If Not m_Collapsed Then Return
  End Select

  m_Collapsed = Not m_Collapsed
  ComputeUI()
 End Sub

 ''' <summary>
 ''' Places the fold button, sets the height for the fold state and rebuilds the rounded border,
 ''' then repaints. Before Load there is no Graphics to measure with, so an unfolded frame keeps its
 ''' height until Load calls this again.
 ''' </summary>
 Protected Sub ComputeUI()
  ' The button sits just right of the top-left corner arc.
  m_ButtonRec = New Rectangle(New Point(m_Radius + 2, 0), lstCollapseIcons.ImageSize)
  If m_Collapsed Then
   Height = CollapsedHeight
  ElseIf m_Graphics IsNot Nothing Then
   Height = DesiredHeight()
  End If

  ' With a title the border starts half a button lower, so the button and title sit on its top line.
  Dim top As Integer = If(m_DrawTitle, m_ButtonRec.Height \ 2, 0)
  ' The width and height are kept at d + 1 or more so the four arcs fit even in a tiny control.
  ' For example, with a radius of 4, a 100 x 60 control and a 16-pixel button, d = 8, top = 8, w =
  ' 99 and h = 51.
  Dim d As Integer = 2 * m_Radius
  Dim w As Integer = System.Math.Max(Width - 1, d + 1)
  Dim h As Integer = System.Math.Max(Height - 1 - top, d + 1)
  m_BorderPath = New GraphicsPath()
  ' A zero or negative radius falls back to a plain rectangle.
  If d > 0 Then
   m_BorderPath.AddArc(0, top, d, d, 180, 90)
   m_BorderPath.AddArc(w - d, top, d, d, 270, 90)
   m_BorderPath.AddArc(w - d, top + h - d, d, d, 0, 90)
   m_BorderPath.AddArc(0, top + h - d, d, d, 90, 90)
   m_BorderPath.CloseFigure()
  Else
   m_BorderPath.AddRectangle(New Rectangle(0, top, w, h))
  End If
  Invalidate()
 End Sub

 Protected ReadOnly Property CollapsedHeight() As Integer
  Get
   ' For example, a radius of 4 gives a folded height of 18.
   Return 10 + 2 * m_Radius
  End Get
 End Property

 'Graphics
 Private Sub CollapseContainer_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
  m_Graphics.Clear(BackColor)

  ' Draw the border...
  Dim pen As Pen
  If Enabled Then
   pen = New Pen(ForeColor)
   m_Graphics.DrawPath(pen, m_BorderPath)
   pen.Dispose()
  Else
   ' This matrix moves everything 1 pixel right and down. A light copy of the border is drawn
   ' offset, then a dark copy on top at the normal position, which gives the disabled frame an
   ' etched look.
   m_Graphics.Transform = New Drawing2D.Matrix(New Rectangle(0, 0, 10, 10), New Point() {New Point(1, 1), New Point(10 + 1, 1), New Point(1, 10 + 1)})

   pen = New Pen(SystemColors.ControlLightLight)
   m_Graphics.DrawPath(pen, m_BorderPath)
   pen.Dispose()
   m_Graphics.ResetTransform()

   pen = New Pen(SystemColors.ControlDark)
   m_Graphics.DrawPath(pen, m_BorderPath)
   pen.Dispose()
  End If

  '' Draw the Title
  If m_DrawTitle AndAlso Not ((m_Title Is Nothing) OrElse (m_Title.Length = 0)) Then 'Draw a label
   Dim s As SizeF = m_Graphics.MeasureString(m_Title, Font)
   ' Blanks the strip behind the title so the top border line does not run through the text.
   m_Graphics.FillRectangle(New SolidBrush(BackColor), m_ButtonRec.Right + 3, 0, s.Width + 2, 8)
   If Enabled Then
    m_Graphics.DrawString(m_Title, Font, New SolidBrush(ForeColor), m_ButtonRec.Right + 4, -1)
   Else
    m_Graphics.Transform = New Drawing2D.Matrix(New Rectangle(0, 0, 10, 10), New Point() {New Point(1, 1), New Point(10 + 1, 1), New Point(1, 10 + 1)})
    m_Graphics.DrawString(m_Title, Font, New SolidBrush(SystemColors.ControlLightLight), m_ButtonRec.Right + 4, -1)
    m_Graphics.ResetTransform()
    m_Graphics.DrawString(m_Title, Font, New SolidBrush(SystemColors.ControlDark), m_ButtonRec.Right + 4, -1)
   End If
  End If

  ' Draw the Buttons
  Dim i_icon As Integer
  ' The image list order is: 0 enabled and open, 1 enabled and folded, 2 disabled and open, 3
  ' disabled and folded.
  If Enabled Then
   If m_Collapsed Then
    i_icon = 1
   Else
    i_icon = 0
   End If
  Else
   If m_Collapsed Then
    i_icon = 3
   Else
    i_icon = 2
   End If
  End If
  m_Graphics.DrawImage(lstCollapseIcons.Images(i_icon), m_ButtonRec.Location)

  ' Runs last so subclass drawing lands over the frame.
  PaintGuts()
 End Sub

 Public Property Collapsed() As Boolean
  Get
   Return m_Collapsed
  End Get
  Set(ByVal value As Boolean)
   ' An unchanged value skips the relayout.
   If value = m_Collapsed Then Return
   m_Collapsed = value
   ComputeUI()
  End Set
 End Property
 Public Property CornerRadius() As Integer
  Get
   Return m_Radius
  End Get
  Set(ByVal value As Integer)
   ' Each of these setters calls ComputeUI so the border and height stay in step with the new
   ' value.
   m_Radius = value
   ComputeUI()
  End Set
 End Property
 Public Property Title() As String
  Get
   Return m_Title
  End Get
  Set(ByVal value As String)
   m_Title = value
   ComputeUI()
  End Set
 End Property
 Public Property DisplayTitle() As Boolean
  Get
   Return m_DrawTitle
  End Get
  Set(ByVal value As Boolean)
   m_DrawTitle = value
   ComputeUI()
  End Set
 End Property

 Private Sub CollapseContainer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
  If m_ButtonRec.Contains(e.X, e.Y) Then FoldUnfold(FoldUnfoldFlag.Toggle)
 End Sub

 Private Sub CollapseContainer_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
  Dim mouse_global, mouse_local As Point
  mouse_global = Cursor.Position
  mouse_local = PointToClient(mouse_global)

  ' A double-click on the button already toggled twice through MouseDown, so it is ignored here. A
  ' double-click elsewhere on the frame toggles once.
  If m_ButtonRec.Contains(mouse_local.X, mouse_local.Y) Then Return

  FoldUnfold(FoldUnfoldFlag.Toggle)
 End Sub

 Private Sub CollapseContainer_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
  ' The border path depends on Width and Height, so it is rebuilt on every resize.
  ComputeUI()
 End Sub
End Class

Public Class CollapseContainer
 Inherits ICollapsableFrame

 Protected Overrides Function DesiredHeight() As Integer
  Dim child As Control = Me.Content
  ' Without content the frame unfolds only to its folded height.
  If child Is Nothing Then Return CollapsedHeight
  Return child.Height + Me.Padding.Top + Me.Padding.Bottom
 End Function
 Protected Overrides Sub PaintGuts()
 End Sub

 Public Property Content() As Control
  Get
   If Controls.Count = 0 Then Return Nothing
   Return Controls(0)
  End Get
  Set(ByVal value As Control)
   ' The frame holds a single child: setting Content removes any existing controls, and Nothing
   ' leaves it empty.
   Controls.Clear()
   If value Is Nothing Then Return
   ' The 18-pixel top padding keeps the docked child below the title row.
   Me.Padding = New Padding(8, 18, 8, 8)
   Controls.Add(value)
   value.Dock = DockStyle.Top
   ComputeUI()
  End Set
 End Property
End Class

Public Class CollapseTextBlock
 Inherits ICollapsableFrame

 Private m_Text As String = "<content>"

 Protected Overrides Function DesiredHeight() As Integer
  ' Text is measured at the frame width minus the border, with an effectively unbounded height, so
  ' the result is the wrapped text height plus the top padding.
  Return CInt(m_Graphics.MeasureString(m_Text, Font, New SizeF(Width - (2 + 2 * CornerRadius), 100000)).Height) + Padding.Top
 End Function
 Protected Overrides Sub PaintGuts()
  If m_Collapsed Then Return
  ' Text starts 12 pixels down, below the title row, and is not drawn while folded.
  m_Graphics.DrawString(m_Text, Font, New SolidBrush(ForeColor), New RectangleF(5, 12, Width - 10, Height - 12))
 End Sub

 Public Property Message() As String
  Get
   Return m_Text
  End Get
  Set(ByVal value As String)
   m_Text = value
   ComputeUI()
  End Set
 End Property
End Class
End Namespace
