' Lets the user build an ordered list of cullers for a Delaunay face server and apply them. On
' load, one instance of every type found deriving from ICuller goes into allCullers and is shown
' as a label in the library panel. Clicking a label highlights it. Dragging it onto the list panel
' or pressing Add passes its name to AppendCuller, which copies the matching prototype into a new
' CullerBar bound to the server given to LoadServer, so LoadServer must run before any culler is
' added or applied. ApplyCullers hands the bars' cullers to the face server and regenerates the
' Rhino document, and bars send select, redraw and recompute requests back to this form.
Imports PointConstruct.RhLib.Collections

Namespace GUI
Partial Public Class CullerBrowser

    Protected m_Server As PointConstruct.Components.VertexServer
    Protected m_FaceServer As Components.Delaunay.FaceServer
    ''' <summary>
    ''' One prototype per discovered culler type, which AppendCuller copies; stays Nothing when no
    ''' types are found.
    ''' </summary>
    Protected allCullers() As Object

    Private Sub CullerBrowser_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Initialize all cullers in library
        Dim types As SimpleArray(Of System.Type) = PointConstruct.Components.VertexServer.FindDerivedTypes(GetType(Components.Delaunay.ICuller), True)
        If types.Count = 0 Then
            MsgBox("No culler types found")
        Else
            ' Holds the last used index, so starting at -1 makes the first ReDim size the array to
            ' one element, and each pass grows it by one.
            Dim iCount As Integer = -1
            For Each thisType As System.Type In types
                iCount = iCount + 1
                ReDim Preserve allCullers(0 To iCount)
                ' Each found type needs a public parameterless constructor for CreateInstance to
                ' succeed.
                allCullers(iCount) = Activator.CreateInstance(thisType)
            Next
        End If
        ' With no types found the array is still Nothing, and the library panel stays empty.
        If allCullers Is Nothing Then Exit Sub
        For Each activeCuller As Components.Delaunay.Cullers.AbstractCuller In allCullers
            Dim newLabel As New Label
            newLabel.Height = 22
            newLabel.Dock = DockStyle.Top
            ' The leading spaces keep the text clear of the icon drawn at the left edge; Trim
            ' strips them again wherever the text is used as the culler name.
            newLabel.Text = "        " & activeCuller.Name
            newLabel.ImageList = lstCullerIcon
            newLabel.ImageIndex = 0
            newLabel.ImageAlign = ContentAlignment.MiddleLeft
            newLabel.TextAlign = ContentAlignment.MiddleLeft
            AddHandler newLabel.MouseDown, AddressOf Label_MouseDown
            AddHandler newLabel.MouseMove, AddressOf Label_MouseMove
            AddHandler newLabel.GiveFeedback, AddressOf Label_GiveFeedback
            ' Labels docked to the top stack in reverse order of Controls, so each new label
            ' appears above the ones added before it.
            Me.pnlCullerLibrary.Controls.Add(newLabel)
        Next

    End Sub

    ''' <summary>
    ''' The highlight colour doubles as the library's selection state, which btnAdd_Click reads
    ''' back; pressing a label clears it from all the others, so at most one label is highlighted.
    ''' </summary>
    Private Sub Label_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        For Each aControl As Control In pnlCullerLibrary.Controls
            If aControl Is sender Then
                aControl.BackColor = SystemColors.Highlight
                aControl.ForeColor = SystemColors.HighlightText
            Else
                aControl.BackColor = pnlCullerLibrary.BackColor
                aControl.ForeColor = pnlCullerLibrary.ForeColor
            End If
        Next

    End Sub

    Private Sub Label_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim askLabel As Label = sender
            ' The drag carries the culler name as text with Copy as the only allowed effect, which
            ' pnlCullerList_DragEnter accepts and pnlCullerList_DragDrop passes to AppendCuller.
            askLabel.DoDragDrop(askLabel.Text.Trim, DragDropEffects.Copy)
        End If

    End Sub

    Private Sub Label_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)

    End Sub

    ''' <summary>
    ''' The bitmap is 20 pixels high and 20 wider than the measured text, so text 80 pixels wide
    ''' gives a 100 by 20 image with the text starting at x = 10, over a 5 pixel yellow-green line
    ''' across the middle.
    ''' </summary>
    Private Function CustomDragCursor(ByVal iText As String) As System.Windows.Forms.Cursor

        Dim drawsize As SizeF = CreateGraphics.MeasureString(iText, Font)
        Dim bm As New Bitmap(Convert.ToInt32(drawsize.Width + 20), 20, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim g As Graphics = Graphics.FromImage(bm)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        g.Clear(Color.White)
        g.DrawLine(New Pen(Color.YellowGreen, 5), 0.0F, 0.5F * bm.Height, CSng(bm.Width), 0.5F * bm.Height)
        g.DrawString(iText, Font, New SolidBrush(ForeColor), 0.5F * (bm.Width - drawsize.Width), 0.5F * (bm.Height - drawsize.Height))
        Return New Cursor(bm.GetHicon())

    End Function

    ''' <summary>
    ''' The triangulation whose faces the chosen cullers tag.
    ''' </summary>
    Sub LoadServer(ByVal iServer As Components.Delaunay.FaceServer)
        m_FaceServer = iServer
        m_Server = iServer.VertexServer
    End Sub

    ''' <summary>
    ''' The cullers of the list, top to bottom, become the face server's cullers and tag its faces;
    ''' the view is then redrawn. Bars docked to the top stand in reverse order of Controls.
    ''' </summary>
    Public Sub ApplyCullers()
        ' The server's list is rebuilt from scratch on every call, so a bar removed from the panel
        ' drops out at the next apply.
        m_FaceServer.CullerServer.Clear()
        For i As Integer = pnlCullerList.Controls.Count - 1 To 0 Step -1
            m_FaceServer.CullerServer.Add(CType(pnlCullerList.Controls(i), CullerBar).Culler)
        Next
        m_FaceServer.SolveCullTags()
        m_FaceServer.DestroyCaches()
        RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().Regen()
    End Sub

    Private Sub btnPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPreview.Click
        ApplyCullers()
    End Sub

    ''' <summary>
    ''' A redraw request only regenerates the view and leaves the cull tags as they are, unlike a
    ''' recompute request, which reruns ApplyCullers for the whole list.
    ''' </summary>
    Private Sub CullerRedrawRequested(ByVal sender As CullerBar)
        RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().Regen()
    End Sub

    Private Sub CullerRecomputeRequested(ByVal sender As CullerBar)
        ApplyCullers()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' Runs the CloseCullServer command through Rhino's script runner; the 0 turns off echoing
        ' of the script.
        RMA.Rhino.RhUtil.RhinoApp().RunScript("CloseCullServer", 0)

    End Sub

    Private Sub CullerSelectRequested(ByVal sender As CullerBar)

        ' The bar that asked becomes the only selected one, which btnRemove_Click relies on.
        For Each c As CullerBar In pnlCullerList.Controls
            If c Is sender Then
                c.IsSelected = True
            Else
                c.IsSelected = False
            End If
        Next

    End Sub

    Private Sub pnlCullerList_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pnlCullerList.DragDrop

        ' Only a copy drop adds a culler; a Move drop gets through DragEnter but is ignored here.
        If e.Effect = System.Windows.Forms.DragDropEffects.Copy Then
            AppendCuller(e.Data.GetData(DataFormats.StringFormat, True))
        End If


    End Sub

    Private Sub pnlCullerList_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pnlCullerList.DragEnter

        ' AllowedEffect must equal Copy or Move exactly; a combination of flags matches neither
        ' case, so Effect stays None and the drop is refused.
        Select Case e.AllowedEffect
            Case DragDropEffects.Copy
                e.Effect = DragDropEffects.Copy
            Case DragDropEffects.Move
                e.Effect = DragDropEffects.Move
        End Select


    End Sub

    Private Sub pnlCullerList_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub pnlCullerList_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)

    End Sub

    Private Sub pnlSplit_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlSplit.SizeChanged

        ' The top padding puts the content 24 pixels above the vertical middle; for example, a
        ' height of 200 gives a top padding of 76.
        pnlSplit.Padding = New Padding(2, Convert.ToInt32(0.5 * pnlSplit.Height - 24), 2, 0)

    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        ' Looks for the label that Label_MouseDown highlighted; if none is highlighted, nothing is
        ' added.
        For Each c As Label In pnlCullerLibrary.Controls
            If c.BackColor = SystemColors.Highlight Then
                AppendCuller(c.Text.Trim)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' typeName is the culler's display Name, as the library labels show it. A copy of that
    ''' library culler, working on the loaded face server, gets its own bar in the list.
    ''' </summary>
    Sub AppendCuller(ByVal typeName As String)
        For Each libraryCuller As Components.Delaunay.Cullers.AbstractCuller In allCullers
            ' Matching is by display name and only the first culler with that name is used; an
            ' unknown name adds nothing.
            If libraryCuller.Name <> typeName Then Continue For
            ' A copy is used rather than the prototype, so several bars can hold cullers of the
            ' same type.
            Dim culler As Components.Delaunay.Cullers.AbstractCuller = libraryCuller.CastCopy()
            ' The copy works on whatever server LoadServer stored, which is Nothing until
            ' LoadServer is called.
            culler.FaceServer = m_FaceServer
            Dim bar As New CullerBar()
            bar.Culler = culler
            AddHandler bar.SelectRequested, AddressOf CullerSelectRequested
            AddHandler bar.RedrawRequested, AddressOf CullerRedrawRequested
            AddHandler bar.RecomputeRequested, AddressOf CullerRecomputeRequested
            pnlCullerList.Controls.Add(bar)
            ' Docked to the top, a control at the front of the z-order is laid out last, so the
            ' new bar goes below the others.
            bar.BringToFront()
            Return
        Next
    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        ' Exit For must follow Remove at once, because changing Controls while enumerating it
        ' would break the For Each; at most the first selected bar is removed.
        For Each bar As CullerBar In pnlCullerList.Controls
            If bar.IsSelected Then
                pnlCullerList.Controls.Remove(bar)
                Exit For
            End If
        Next
    End Sub
End Class
End Namespace
