' Implements a docked header bar that shows one culler's name and colour swatch above that
' culler's options control. The rightmost 20 pixels act as the swatch. A click to the left of the
' swatch raises SelectRequested, and a double-click on the swatch opens a colour picker and raises
' RedrawRequested. Dragging with the left button starts a move drag that carries the bar itself.
' The bar's height follows the bottom of the options frame.
Namespace GUI

  Public Class CullerBar

#Region " Data Members "

    Protected m_Culler As Components.Delaunay.Cullers.AbstractCuller

    Protected m_Selected As Boolean = False
    Protected m_Dragging As Boolean = False

#End Region

#Region " Events "

    Sub New()
      MyBase.New()
      Me.InitializeComponent()
    End Sub

    Private Sub CullerBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
      ' The bar is sized to end 5 pixels below the options frame. frmOptions_SizeChanged keeps
      ' this in step when the frame resizes.
      Me.Dock = DockStyle.Top
      Me.Height = Me.frmOptions.Bottom + 5
    End Sub

    Public Event SelectRequested(ByVal sender As CullerBar)
    Public Event RecomputeRequested(ByVal sender As CullerBar)
    Public Event RedrawRequested(ByVal sender As CullerBar)

#End Region

#Region " Display "

    Public Property Culler() As Components.Delaunay.Cullers.AbstractCuller
      Get
        Return Me.m_Culler
      End Get
      Set(ByVal Value As Components.Delaunay.Cullers.AbstractCuller)
        ' When the culler has no front end, the options frame is shown disabled with a placeholder
        ' title instead of holding content.
        Me.m_Culler = Value
        Me.ToolTip.ToolTipTitle = Value.Description
        Dim f As Control = Me.m_Culler.FrontEnd
        If f Is Nothing Then
          Me.frmOptions.Title = "No options available"
          Me.frmOptions.Enabled = False
          Me.Refresh()
        Else
          Me.frmOptions.Content = f
        End If
      End Set
    End Property

    Public Property IsSelected() As Boolean
      Get
        Return Me.m_Selected
      End Get
      Set(ByVal Value As Boolean)
        ' Assigning the same value again does not trigger a repaint.
        If Me.m_Selected = Value Then Exit Property
        Me.m_Selected = Value
        Me.Refresh()
      End Set
    End Property

    Private Sub CullerBar_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
      ' Clicks inside the 20-pixel swatch strip on the right are ignored here and are handled by
      ' the double-click handler.
      If e.X < Me.Width - 20 Then RaiseEvent SelectRequested(Me)
    End Sub

    Private Sub CullerBar_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
      If (Not e.X < Me.Width - 20) Then
        Dim c As New RMA.OpenNURBS.OnColor(Me.Culler.Colour)
        If RMA.Rhino.RhUtil.RhinoColorDialog(Me.ParentForm, c, True) Then
          Me.Culler.Colour = c
          Me.Refresh()
          RaiseEvent RedrawRequested(Me)
        End If
      End If
    End Sub

    Private Sub CullerBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
      Select Case e.Button
        Case Windows.Forms.MouseButtons.None
          ' The tooltip is only shown while no mouse button is held. It is hidden during drags and
          ' other button presses.
          Me.ToolTip.Active = True
          Me.ToolTip.SetToolTip(Me, Me.Culler.InstanceDescription)
        Case Windows.Forms.MouseButtons.Left
          Me.ToolTip.Active = False
          ' The flag is set for the first move while the button is held, so later moves do not
          ' start another drag. The drag takes the button's release, so the flag is cleared when
          ' DoDragDrop returns.
          If Me.m_Dragging Then Exit Sub
          Me.m_Dragging = True
          Me.DoDragDrop(Me, DragDropEffects.Move)
          Me.m_Dragging = False
        Case Else
          Me.ToolTip.Active = False
      End Select
    End Sub

    Private Sub CullerBar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
      ' This clears the flag if the button is released without a drag having started.
      Me.m_Dragging = False
    End Sub

    Private Sub CullerBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
      Dim bg, fg As Color
      Dim fnt As Font
      If Me.IsSelected Then
        bg = SystemColors.Highlight
        fg = SystemColors.HighlightText
        fnt = New Font(Me.Font, FontStyle.Bold)
      Else
        bg = Me.BackColor
        fg = Me.ForeColor
        fnt = Me.Font
      End If

      If Me.Culler Is Nothing Then
        ' With no culler, the 20-pixel header strip is drawn as a hatched placeholder instead of
        ' the name and swatch.
        e.Graphics.FillRectangle(New System.Drawing.Drawing2D.HatchBrush(Drawing2D.HatchStyle.Percent50, bg, fg), New Rectangle(0, 0, Me.Width, 20))
      Else
        e.Graphics.FillRectangle(New SolidBrush(bg), New Rectangle(0, 0, Me.Width, 20))

        Dim sz As SizeF = e.Graphics.MeasureString(Me.m_Culler.Name, fnt)
        ' The text is centred on the strip's midline at y=10. For example, a measured height of 14
        ' gives y = 3.
        e.Graphics.DrawString(Me.Culler.Name, fnt, New SolidBrush(fg), 2, Convert.ToInt32(10 - sz.Height * 0.5))

        Dim margin As Integer = 3
        ' The swatch keeps its left edge at Width-20 and is shrunk by 3 pixels per side to 14 by
        ' 14 at y=3. A 1-pixel white inner border is then drawn at 12 by 12.
        Dim rect As New Rectangle(Me.Width - 20, 0, 20, 20)
        rect.Y += margin
        rect.Width -= (2 * margin)
        rect.Height -= (2 * margin)

        e.Graphics.FillRectangle(New SolidBrush(Color.FromArgb(Me.Culler.Colour.Red, Me.Culler.Colour.Green, Me.Culler.Colour.Blue)), rect)
        e.Graphics.DrawRectangle(Pens.Black, rect)
        rect.X += 1 : rect.Y += 1
        rect.Width -= 2 : rect.Height -= 2
        e.Graphics.DrawRectangle(Pens.White, rect)

        Dim gp As System.Drawing.Drawing2D.GraphicsPath
        gp = New System.Drawing.Drawing2D.GraphicsPath
        ' The filled triangle in the swatch's lower-right corner, 4 pixels on each side, marks the
        ' swatch as clickable.
        gp.AddLines(New Point() {New Point(rect.Right - 4, rect.Bottom), New Point(rect.Right, rect.Bottom - 4), New Point(rect.Right, rect.Bottom)})
        gp.CloseAllFigures()
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.FillPath(Brushes.White, gp)
      End If

      ' The dark and light translucent lines across the bottom two rows give the bar an etched
      ' separator.
      e.Graphics.DrawLine(New Pen(Color.FromArgb(80, 0, 0, 0)), 0, Me.Height - 2, Me.Right, Me.Height - 2)
      e.Graphics.DrawLine(New Pen(Color.FromArgb(128, 255, 255, 255)), 0, Me.Height - 1, Me.Right, Me.Height - 1)

    End Sub

    Private Sub frmOptions_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles frmOptions.SizeChanged
      Me.Height = Me.frmOptions.Bottom + 5
    End Sub

#End Region

  End Class


End Namespace
