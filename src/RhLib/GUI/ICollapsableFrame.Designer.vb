Namespace RhLib.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ICollapsableFrame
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
  Me.components = New System.ComponentModel.Container()
  Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ICollapsableFrame))
  Me.lstCollapseIcons = New System.Windows.Forms.ImageList(Me.components)
  Me.SuspendLayout()
  '
  'lstCollapseIcons
  '
  Me.lstCollapseIcons.ImageStream = CType(resources.GetObject("lstCollapseIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
  Me.lstCollapseIcons.TransparentColor = System.Drawing.Color.Fuchsia
  Me.lstCollapseIcons.Images.SetKeyName(0, "Minus.png")
  Me.lstCollapseIcons.Images.SetKeyName(1, "Plus.png")
  Me.lstCollapseIcons.Images.SetKeyName(2, "Minus_inactive.png")
  Me.lstCollapseIcons.Images.SetKeyName(3, "Plus_inactive.png")
  '
  'ICollapsableFrame
  '
  Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
  Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
  Me.Name = "ICollapsableFrame"
  Me.Padding = New System.Windows.Forms.Padding(1)
  Me.ResumeLayout(False)

 End Sub
 Friend WithEvents lstCollapseIcons As System.Windows.Forms.ImageList

End Class
End Namespace
