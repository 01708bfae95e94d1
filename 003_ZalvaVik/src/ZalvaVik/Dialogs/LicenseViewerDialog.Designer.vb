Namespace ZalvaVik.Dialogs
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenseViewerDialog
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not components Is Nothing Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  Friend WithEvents cmdClose As System.Windows.Forms.Button
  Friend WithEvents txtContent As System.Windows.Forms.TextBox

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.cmdClose = New System.Windows.Forms.Button
    Me.txtContent = New System.Windows.Forms.TextBox
    Me.SuspendLayout()
    '
    'cmdClose
    '
    Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.cmdClose.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.cmdClose.Location = New System.Drawing.Point(411, 280)
    Me.cmdClose.Name = "cmdClose"
    Me.cmdClose.Size = New System.Drawing.Size(75, 23)
    Me.cmdClose.TabIndex = 3
    Me.cmdClose.Text = "&Close"
    '
    'txtContent
    '
    Me.txtContent.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtContent.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtContent.Location = New System.Drawing.Point(5, 5)
    Me.txtContent.Multiline = True
    Me.txtContent.Name = "txtContent"
    Me.txtContent.ReadOnly = True
    Me.txtContent.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.txtContent.Size = New System.Drawing.Size(481, 269)
    Me.txtContent.TabIndex = 2
    '
    'LicenseViewerDialog
    '
    Me.AcceptButton = Me.cmdClose
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.CancelButton = Me.cmdClose
    Me.ClientSize = New System.Drawing.Size(491, 309)
    Me.Controls.Add(Me.cmdClose)
    Me.Controls.Add(Me.txtContent)
    Me.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "LicenseViewerDialog"
    Me.Padding = New System.Windows.Forms.Padding(5, 5, 5, 35)
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "LicenseViewerDialog"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class
End Namespace
