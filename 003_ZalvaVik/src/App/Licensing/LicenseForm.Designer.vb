Namespace App.Licensing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class LicenseForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cmdClose As System.Windows.Forms.Button
    Public WithEvents tbLicense As System.Windows.Forms.TextBox
    Public WithEvents imgSampleLicenseKey As System.Windows.Forms.PictureBox
    Public WithEvents imgSampleLicenseKey_jp As System.Windows.Forms.PictureBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenseForm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdClose = New System.Windows.Forms.Button
        Me.tbLicense = New System.Windows.Forms.TextBox
        Me.imgSampleLicenseKey = New System.Windows.Forms.PictureBox
        Me.imgSampleLicenseKey_jp = New System.Windows.Forms.PictureBox
        CType(Me.imgSampleLicenseKey, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgSampleLicenseKey_jp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Font = New System.Drawing.Font(StringTable.LoadText167(), 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(415, 283)
        Me.cmdClose.Name = StringTable.DecodeAt4006Len16()
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(74, 24)
        Me.cmdClose.TabIndex = 1
        Me.cmdClose.Text = StringTable.DecodeAt41736Len12()
        Me.cmdClose.UseVisualStyleBackColor = False
        '
        'tbLicense
        '
        Me.tbLicense.AcceptsReturn = True
        Me.tbLicense.BackColor = System.Drawing.Color.White
        Me.tbLicense.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbLicense.Font = New System.Drawing.Font(StringTable.LoadText167(), 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbLicense.ForeColor = System.Drawing.SystemColors.WindowText
        Me.tbLicense.Location = New System.Drawing.Point(4, 4)
        Me.tbLicense.MaxLength = 0
        Me.tbLicense.Multiline = True
        Me.tbLicense.Name = StringTable.LoadText197()
        Me.tbLicense.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tbLicense.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbLicense.Size = New System.Drawing.Size(487, 273)
        Me.tbLicense.TabIndex = 0
        '
        'imgSampleLicenseKey
        '
        Me.imgSampleLicenseKey.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.imgSampleLicenseKey.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgSampleLicenseKey.Image = CType(resources.GetObject(StringTable.LoadText198()), System.Drawing.Image)
        Me.imgSampleLicenseKey.Location = New System.Drawing.Point(8, 280)
        Me.imgSampleLicenseKey.Name = StringTable.LoadText199()
        Me.imgSampleLicenseKey.Size = New System.Drawing.Size(394, 198)
        Me.imgSampleLicenseKey.TabIndex = 2
        Me.imgSampleLicenseKey.TabStop = False
        Me.imgSampleLicenseKey.Visible = False
        '
        'imgSampleLicenseKey_jp
        '
        Me.imgSampleLicenseKey_jp.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.imgSampleLicenseKey_jp.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgSampleLicenseKey_jp.Image = CType(resources.GetObject(StringTable.LoadText200()), System.Drawing.Image)
        Me.imgSampleLicenseKey_jp.Location = New System.Drawing.Point(8, 280)
        Me.imgSampleLicenseKey_jp.Name = StringTable.LoadText201()
        Me.imgSampleLicenseKey_jp.Size = New System.Drawing.Size(394, 198)
        Me.imgSampleLicenseKey_jp.TabIndex = 3
        Me.imgSampleLicenseKey_jp.TabStop = False
        Me.imgSampleLicenseKey_jp.Visible = False
        '
        'LicenseForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(493, 311)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.tbLicense)
        Me.Controls.Add(Me.imgSampleLicenseKey)
        Me.Controls.Add(Me.imgSampleLicenseKey_jp)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font(StringTable.LoadText167(), 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = StringTable.LoadText202()
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = StringTable.LoadText203()
        CType(Me.imgSampleLicenseKey, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgSampleLicenseKey_jp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
