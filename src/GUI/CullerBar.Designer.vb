Namespace GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CullerBar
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
        Me.components = New System.ComponentModel.Container
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.frmOptions = New PointConstruct.RhLib.GUI.CollapseContainer
        Me.SuspendLayout()
        '
        'ToolTip
        '
        Me.ToolTip.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'frmOptions
        '
        Me.frmOptions.Collapsed = True
        Me.frmOptions.Content = Nothing
        Me.frmOptions.CornerRadius = 4
        Me.frmOptions.DisplayTitle = True
        Me.frmOptions.Dock = System.Windows.Forms.DockStyle.Top
        Me.frmOptions.Location = New System.Drawing.Point(0, 20)
        Me.frmOptions.Name = "frmOptions"
        Me.frmOptions.Padding = New System.Windows.Forms.Padding(1)
        Me.frmOptions.Size = New System.Drawing.Size(201, 18)
        Me.frmOptions.TabIndex = 0
        Me.frmOptions.Title = "Culler options"
        '
        'CullerBar
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.frmOptions)
        Me.Name = "CullerBar"
        Me.Padding = New System.Windows.Forms.Padding(0, 20, 0, 0)
        Me.Size = New System.Drawing.Size(201, 49)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents frmOptions As PointConstruct.RhLib.GUI.CollapseContainer
End Class
End Namespace
