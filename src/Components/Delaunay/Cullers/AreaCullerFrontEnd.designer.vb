Namespace Components.Delaunay.Cullers
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AreaCullerFrontEnd
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tabGrid = New System.Windows.Forms.TableLayoutPanel
        Me.splitFilter = New System.Windows.Forms.SplitContainer
        Me.lblFilter = New System.Windows.Forms.Label
        Me.boxFilter = New System.Windows.Forms.ComboBox
        Me.AreaHistogram = New PointConstruct.GUI.SimpleHistogram
        Me.chkIterative = New System.Windows.Forms.CheckBox
        Me.splitThreshold = New System.Windows.Forms.SplitContainer
        Me.lblArea = New System.Windows.Forms.Label
        Me.numThreshold = New System.Windows.Forms.NumericUpDown
        Me.tabGrid.SuspendLayout()
        Me.splitFilter.Panel1.SuspendLayout()
        Me.splitFilter.Panel2.SuspendLayout()
        Me.splitFilter.SuspendLayout()
        Me.splitThreshold.Panel1.SuspendLayout()
        Me.splitThreshold.Panel2.SuspendLayout()
        Me.splitThreshold.SuspendLayout()
        CType(Me.numThreshold, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tabGrid
        '
        Me.tabGrid.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tabGrid.ColumnCount = 1
        Me.tabGrid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tabGrid.Controls.Add(Me.splitFilter, 0, 3)
        Me.tabGrid.Controls.Add(Me.AreaHistogram, 0, 2)
        Me.tabGrid.Controls.Add(Me.chkIterative, 0, 0)
        Me.tabGrid.Controls.Add(Me.splitThreshold, 0, 1)
        Me.tabGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabGrid.Location = New System.Drawing.Point(0, 0)
        Me.tabGrid.Name = "tabGrid"
        Me.tabGrid.RowCount = 4
        Me.tabGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tabGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tabGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tabGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tabGrid.Size = New System.Drawing.Size(211, 167)
        Me.tabGrid.TabIndex = 5
        '
        'splitFilter
        '
        Me.splitFilter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitFilter.Location = New System.Drawing.Point(2, 143)
        Me.splitFilter.Margin = New System.Windows.Forms.Padding(0)
        Me.splitFilter.Name = "splitFilter"
        '
        'splitFilter.Panel1
        '
        Me.splitFilter.Panel1.Controls.Add(Me.lblFilter)
        '
        'splitFilter.Panel2
        '
        Me.splitFilter.Panel2.Controls.Add(Me.boxFilter)
        Me.splitFilter.Size = New System.Drawing.Size(207, 22)
        Me.splitFilter.SplitterDistance = 101
        Me.splitFilter.TabIndex = 6
        '
        'lblFilter
        '
        Me.lblFilter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFilter.Location = New System.Drawing.Point(0, 0)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(101, 22)
        Me.lblFilter.TabIndex = 1
        Me.lblFilter.Text = "Filter"
        Me.lblFilter.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'boxFilter
        '
        Me.boxFilter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.boxFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.boxFilter.FormattingEnabled = True
        Me.boxFilter.Items.AddRange(New Object() {"None", "Naked", "Extrovert", "Exposed"})
        Me.boxFilter.Location = New System.Drawing.Point(0, 0)
        Me.boxFilter.MaxDropDownItems = 20
        Me.boxFilter.Name = "boxFilter"
        Me.boxFilter.Size = New System.Drawing.Size(102, 21)
        Me.boxFilter.TabIndex = 0
        '
        'AreaHistogram
        '
        Me.AreaHistogram.BackColor = System.Drawing.SystemColors.Window
        Me.AreaHistogram.BarColour = System.Drawing.Color.GreenYellow
        Me.AreaHistogram.BarCount = 10
        Me.AreaHistogram.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.AreaHistogram.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AreaHistogram.Domain_A = 0
        Me.AreaHistogram.Domain_B = 20
        Me.AreaHistogram.DomainColour = System.Drawing.Color.DeepPink
        Me.AreaHistogram.Location = New System.Drawing.Point(4, 52)
        Me.AreaHistogram.Margin = New System.Windows.Forms.Padding(2)
        Me.AreaHistogram.Name = "AreaHistogram"
        Me.AreaHistogram.Size = New System.Drawing.Size(203, 87)
        Me.AreaHistogram.TabIndex = 5
        '
        'chkIterative
        '
        Me.chkIterative.AutoSize = True
        Me.chkIterative.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkIterative.Location = New System.Drawing.Point(5, 5)
        Me.chkIterative.Name = "chkIterative"
        Me.chkIterative.Size = New System.Drawing.Size(201, 16)
        Me.chkIterative.TabIndex = 2
        Me.chkIterative.Text = "Iterative"
        Me.chkIterative.UseVisualStyleBackColor = True
        '
        'splitThreshold
        '
        Me.splitThreshold.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitThreshold.Location = New System.Drawing.Point(2, 27)
        Me.splitThreshold.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
        Me.splitThreshold.Name = "splitThreshold"
        '
        'splitThreshold.Panel1
        '
        Me.splitThreshold.Panel1.Controls.Add(Me.lblArea)
        '
        'splitThreshold.Panel2
        '
        Me.splitThreshold.Panel2.Controls.Add(Me.numThreshold)
        Me.splitThreshold.Size = New System.Drawing.Size(207, 20)
        Me.splitThreshold.SplitterDistance = 101
        Me.splitThreshold.TabIndex = 3
        '
        'lblArea
        '
        Me.lblArea.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblArea.Location = New System.Drawing.Point(0, 0)
        Me.lblArea.Name = "lblArea"
        Me.lblArea.Size = New System.Drawing.Size(101, 20)
        Me.lblArea.TabIndex = 2
        Me.lblArea.Text = "Area threshold"
        Me.lblArea.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'numThreshold
        '
        Me.numThreshold.DecimalPlaces = 2
        Me.numThreshold.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numThreshold.Location = New System.Drawing.Point(0, 0)
        Me.numThreshold.Name = "numThreshold"
        Me.numThreshold.Size = New System.Drawing.Size(102, 20)
        Me.numThreshold.TabIndex = 3
        Me.numThreshold.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'AreaCullerFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tabGrid)
        Me.Name = "AreaCullerFrontEnd"
        Me.Size = New System.Drawing.Size(211, 167)
        Me.tabGrid.ResumeLayout(False)
        Me.tabGrid.PerformLayout()
        Me.splitFilter.Panel1.ResumeLayout(False)
        Me.splitFilter.Panel2.ResumeLayout(False)
        Me.splitFilter.ResumeLayout(False)
        Me.splitThreshold.Panel1.ResumeLayout(False)
        Me.splitThreshold.Panel2.ResumeLayout(False)
        Me.splitThreshold.ResumeLayout(False)
        CType(Me.numThreshold, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tabGrid As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents chkIterative As System.Windows.Forms.CheckBox
    Friend WithEvents splitThreshold As System.Windows.Forms.SplitContainer
    Friend WithEvents AreaHistogram As PointConstruct.GUI.SimpleHistogram
    Friend WithEvents splitFilter As System.Windows.Forms.SplitContainer
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents boxFilter As System.Windows.Forms.ComboBox
    Friend WithEvents lblArea As System.Windows.Forms.Label
    Friend WithEvents numThreshold As System.Windows.Forms.NumericUpDown

End Class
End Namespace
