Namespace GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CullerBrowser
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CullerBrowser))
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.btnPreview = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.lstCullerIcon = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlCullerLibrary = New System.Windows.Forms.Panel
        Me.pnlCullerList = New System.Windows.Forms.Panel
        Me.pnlSplit = New System.Windows.Forms.Panel
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.btnRemove = New System.Windows.Forms.Button
        Me.btnImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.btnAdd = New System.Windows.Forms.Button
        Me.Panel1.SuspendLayout()
        Me.pnlSplit.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnPreview)
        Me.Panel1.Controls.Add(Me.btnOK)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 308)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.Panel1.Size = New System.Drawing.Size(480, 32)
        Me.Panel1.TabIndex = 3
        '
        'btnPreview
        '
        Me.btnPreview.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnPreview.Location = New System.Drawing.Point(320, 8)
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(80, 24)
        Me.btnPreview.TabIndex = 1
        Me.btnPreview.Text = "Preview"
        Me.btnPreview.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(400, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 24)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lstCullerIcon
        '
        Me.lstCullerIcon.ImageStream = CType(resources.GetObject("lstCullerIcon.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.lstCullerIcon.TransparentColor = System.Drawing.Color.Fuchsia
        Me.lstCullerIcon.Images.SetKeyName(0, "CullerIcon.bmp")
        '
        'pnlCullerLibrary
        '
        Me.pnlCullerLibrary.AutoScroll = True
        Me.pnlCullerLibrary.BackColor = System.Drawing.SystemColors.Window
        Me.pnlCullerLibrary.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlCullerLibrary.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlCullerLibrary.Location = New System.Drawing.Point(0, 0)
        Me.pnlCullerLibrary.Name = "pnlCullerLibrary"
        Me.pnlCullerLibrary.Size = New System.Drawing.Size(115, 308)
        Me.pnlCullerLibrary.TabIndex = 8
        '
        'pnlCullerList
        '
        Me.pnlCullerList.AllowDrop = True
        Me.pnlCullerList.AutoScroll = True
        Me.pnlCullerList.BackColor = System.Drawing.SystemColors.Control
        Me.pnlCullerList.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlCullerList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCullerList.Location = New System.Drawing.Point(143, 0)
        Me.pnlCullerList.Name = "pnlCullerList"
        Me.pnlCullerList.Padding = New System.Windows.Forms.Padding(5)
        Me.pnlCullerList.Size = New System.Drawing.Size(337, 308)
        Me.pnlCullerList.TabIndex = 9
        '
        'pnlSplit
        '
        Me.pnlSplit.Controls.Add(Me.Panel3)
        Me.pnlSplit.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSplit.Location = New System.Drawing.Point(115, 0)
        Me.pnlSplit.Name = "pnlSplit"
        Me.pnlSplit.Padding = New System.Windows.Forms.Padding(2, 130, 2, 130)
        Me.pnlSplit.Size = New System.Drawing.Size(28, 308)
        Me.pnlSplit.TabIndex = 10
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.btnRemove)
        Me.Panel3.Controls.Add(Me.btnAdd)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(2, 130)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(24, 48)
        Me.Panel3.TabIndex = 0
        '
        'btnRemove
        '
        Me.btnRemove.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnRemove.ImageIndex = 1
        Me.btnRemove.ImageList = Me.btnImageList
        Me.btnRemove.Location = New System.Drawing.Point(0, 24)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(24, 23)
        Me.btnRemove.TabIndex = 1
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'btnImageList
        '
        Me.btnImageList.ImageStream = CType(resources.GetObject("btnImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.btnImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.btnImageList.Images.SetKeyName(0, "AddArrow.png")
        Me.btnImageList.Images.SetKeyName(1, "RemoveArrow.png")
        '
        'btnAdd
        '
        Me.btnAdd.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnAdd.ImageIndex = 0
        Me.btnAdd.ImageList = Me.btnImageList
        Me.btnAdd.Location = New System.Drawing.Point(0, 0)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(24, 24)
        Me.btnAdd.TabIndex = 0
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'CullerBrowser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(480, 340)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlCullerList)
        Me.Controls.Add(Me.pnlSplit)
        Me.Controls.Add(Me.pnlCullerLibrary)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(500, 800)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(200, 150)
        Me.Name = "CullerBrowser"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Culler browser"
        Me.Panel1.ResumeLayout(False)
        Me.pnlSplit.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnPreview As System.Windows.Forms.Button
    Friend WithEvents lstCullerIcon As System.Windows.Forms.ImageList
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents pnlCullerLibrary As System.Windows.Forms.Panel
    Friend WithEvents pnlCullerList As System.Windows.Forms.Panel
    Friend WithEvents pnlSplit As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnImageList As System.Windows.Forms.ImageList
End Class
End Namespace
