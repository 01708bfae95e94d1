Namespace ZalvaVik
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRegister
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.lblProductBanner = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.ActionPanel = New System.Windows.Forms.Panel
        Me.btnCancel = New System.Windows.Forms.Button
        Me.cmdSubmit = New System.Windows.Forms.Button
        Me.BottomSeparator = New System.Windows.Forms.GroupBox
        Me.lblTransaction = New System.Windows.Forms.Label
        Me.txtTransaction = New System.Windows.Forms.TextBox
        Me.lblContactName = New System.Windows.Forms.Label
        Me.txtContactName = New System.Windows.Forms.TextBox
        Me.lblEmailID = New System.Windows.Forms.Label
        Me.txtEmail = New System.Windows.Forms.TextBox
        Me.lblCompanyName = New System.Windows.Forms.Label
        Me.txtCompanyName = New System.Windows.Forms.TextBox
        Me.lblLicenseType = New System.Windows.Forms.Label
        Me.txtLicenseType = New System.Windows.Forms.TextBox
        Me.lblExample = New System.Windows.Forms.Label
        Me.lblPhone = New System.Windows.Forms.Label
        Me.txtCountryCode = New System.Windows.Forms.TextBox
        Me.lblPhoneExample = New System.Windows.Forms.Label
        Me.txtAreaCode = New System.Windows.Forms.TextBox
        Me.txtPhoneNumber = New System.Windows.Forms.TextBox
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblOptional = New System.Windows.Forms.Label
        Me.lblFullComputerName = New System.Windows.Forms.Label
        Me.txtFullComputerName = New System.Windows.Forms.TextBox
        Me.ActionPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblProductBanner
        '
        Me.lblProductBanner.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProductBanner.Location = New System.Drawing.Point(0, 3)
        Me.lblProductBanner.Name = "lblProductBanner"
        Me.lblProductBanner.Size = New System.Drawing.Size(390, 44)
        Me.lblProductBanner.TabIndex = 1
        Me.lblProductBanner.Text = "Fill in your product information to register online at: "
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(-15, 40)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(419, 3)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "GroupBox1"
        '
        'ActionPanel
        '
        Me.ActionPanel.Controls.Add(Me.btnCancel)
        Me.ActionPanel.Controls.Add(Me.cmdSubmit)
        Me.ActionPanel.Controls.Add(Me.BottomSeparator)
        Me.ActionPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ActionPanel.Location = New System.Drawing.Point(0, 328)
        Me.ActionPanel.Name = "ActionPanel"
        Me.ActionPanel.Size = New System.Drawing.Size(395, 36)
        Me.ActionPanel.TabIndex = 4
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(315, 9)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 24
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'cmdSubmit
        '
        Me.cmdSubmit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSubmit.Location = New System.Drawing.Point(237, 9)
        Me.cmdSubmit.Name = "cmdSubmit"
        Me.cmdSubmit.Size = New System.Drawing.Size(75, 23)
        Me.cmdSubmit.TabIndex = 23
        Me.cmdSubmit.Text = "Submit"
        '
        'BottomSeparator
        '
        Me.BottomSeparator.Dock = System.Windows.Forms.DockStyle.Top
        Me.BottomSeparator.Location = New System.Drawing.Point(0, 0)
        Me.BottomSeparator.Name = "BottomSeparator"
        Me.BottomSeparator.Size = New System.Drawing.Size(395, 3)
        Me.BottomSeparator.TabIndex = 20
        Me.BottomSeparator.TabStop = False
        Me.BottomSeparator.Text = "GroupBox1"
        '
        'lblTransaction
        '
        Me.lblTransaction.AutoSize = True
        Me.lblTransaction.Location = New System.Drawing.Point(7, 220)
        Me.lblTransaction.Name = "lblTransaction"
        Me.lblTransaction.Size = New System.Drawing.Size(57, 13)
        Me.lblTransaction.TabIndex = 15
        Me.lblTransaction.Text = "Invoice #:"
        '
        'txtTransaction
        '
        Me.txtTransaction.Location = New System.Drawing.Point(122, 220)
        Me.txtTransaction.Name = "txtTransaction"
        Me.txtTransaction.Size = New System.Drawing.Size(196, 20)
        Me.txtTransaction.TabIndex = 16
        '
        'lblContactName
        '
        Me.lblContactName.AutoSize = True
        Me.lblContactName.Location = New System.Drawing.Point(7, 56)
        Me.lblContactName.Name = "lblContactName"
        Me.lblContactName.Size = New System.Drawing.Size(88, 13)
        Me.lblContactName.TabIndex = 4
        Me.lblContactName.Text = "Name / Contact"
        '
        'txtContactName
        '
        Me.txtContactName.Location = New System.Drawing.Point(122, 53)
        Me.txtContactName.Name = "txtContactName"
        Me.txtContactName.Size = New System.Drawing.Size(196, 20)
        Me.txtContactName.TabIndex = 5
        '
        'lblEmailID
        '
        Me.lblEmailID.AutoSize = True
        Me.lblEmailID.Location = New System.Drawing.Point(7, 127)
        Me.lblEmailID.Name = "lblEmailID"
        Me.lblEmailID.Size = New System.Drawing.Size(45, 13)
        Me.lblEmailID.TabIndex = 8
        Me.lblEmailID.Text = "E-Mail:"
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(122, 124)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(196, 20)
        Me.txtEmail.TabIndex = 9
        '
        'lblCompanyName
        '
        Me.lblCompanyName.AutoSize = True
        Me.lblCompanyName.Location = New System.Drawing.Point(7, 89)
        Me.lblCompanyName.Name = "lblCompanyName"
        Me.lblCompanyName.Size = New System.Drawing.Size(61, 13)
        Me.lblCompanyName.TabIndex = 6
        Me.lblCompanyName.Text = "Company:"
        '
        'txtCompanyName
        '
        Me.txtCompanyName.Location = New System.Drawing.Point(122, 86)
        Me.txtCompanyName.Name = "txtCompanyName"
        Me.txtCompanyName.Size = New System.Drawing.Size(196, 20)
        Me.txtCompanyName.TabIndex = 7
        '
        'lblLicenseType
        '
        Me.lblLicenseType.AutoSize = True
        Me.lblLicenseType.Location = New System.Drawing.Point(7, 279)
        Me.lblLicenseType.Name = "lblLicenseType"
        Me.lblLicenseType.Size = New System.Drawing.Size(74, 13)
        Me.lblLicenseType.TabIndex = 19
        Me.lblLicenseType.Text = "License Type:"
        '
        'txtLicenseType
        '
        Me.txtLicenseType.Location = New System.Drawing.Point(122, 275)
        Me.txtLicenseType.Name = "txtLicenseType"
        Me.txtLicenseType.Size = New System.Drawing.Size(196, 20)
        Me.txtLicenseType.TabIndex = 20
        '
        'lblExample
        '
        Me.lblExample.AutoSize = True
        Me.lblExample.Location = New System.Drawing.Point(122, 304)
        Me.lblExample.Name = "lblExample"
        Me.lblExample.Size = New System.Drawing.Size(164, 13)
        Me.lblExample.TabIndex = 21
        Me.lblExample.Text = "Example: 1 User/2 Users/Unlimited"
        '
        'lblPhone
        '
        Me.lblPhone.AutoSize = True
        Me.lblPhone.Location = New System.Drawing.Point(7, 164)
        Me.lblPhone.Name = "lblPhone"
        Me.lblPhone.Size = New System.Drawing.Size(48, 13)
        Me.lblPhone.TabIndex = 10
        Me.lblPhone.Text = "Phone #:"
        '
        'txtCountryCode
        '
        Me.txtCountryCode.Location = New System.Drawing.Point(122, 161)
        Me.txtCountryCode.Name = "txtCountryCode"
        Me.txtCountryCode.Size = New System.Drawing.Size(53, 20)
        Me.txtCountryCode.TabIndex = 11
        '
        'lblPhoneExample
        '
        Me.lblPhoneExample.AutoSize = True
        Me.lblPhoneExample.Location = New System.Drawing.Point(119, 192)
        Me.lblPhoneExample.Name = "lblPhoneExample"
        Me.lblPhoneExample.Size = New System.Drawing.Size(190, 13)
        Me.lblPhoneExample.TabIndex = 14
        Me.lblPhoneExample.Text = "Country   -    Area Code    -   Phone #"
        '
        'txtAreaCode
        '
        Me.txtAreaCode.Location = New System.Drawing.Point(181, 161)
        Me.txtAreaCode.Name = "txtAreaCode"
        Me.txtAreaCode.Size = New System.Drawing.Size(53, 20)
        Me.txtAreaCode.TabIndex = 12
        '
        'txtPhoneNumber
        '
        Me.txtPhoneNumber.Location = New System.Drawing.Point(240, 161)
        Me.txtPhoneNumber.Name = "txtPhoneNumber"
        Me.txtPhoneNumber.Size = New System.Drawing.Size(122, 20)
        Me.txtPhoneNumber.TabIndex = 13
        '
        'lblOptional
        '
        Me.lblOptional.AutoSize = True
        Me.lblOptional.Location = New System.Drawing.Point(321, 279)
        Me.lblOptional.Name = "lblOptional"
        Me.lblOptional.Size = New System.Drawing.Size(52, 13)
        Me.lblOptional.TabIndex = 22
        Me.lblOptional.Text = "(Optional)"
        '
        'lblFullComputerName
        '
        Me.lblFullComputerName.AutoSize = True
        Me.lblFullComputerName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFullComputerName.Location = New System.Drawing.Point(7, 249)
        Me.lblFullComputerName.Name = "lblFullComputerName"
        Me.lblFullComputerName.Size = New System.Drawing.Size(112, 13)
        Me.lblFullComputerName.TabIndex = 17
        Me.lblFullComputerName.Text = "Computer Name:"
        '
        'txtFullComputerName
        '
        Me.txtFullComputerName.Location = New System.Drawing.Point(122, 246)
        Me.txtFullComputerName.Name = "txtFullComputerName"
        Me.txtFullComputerName.Size = New System.Drawing.Size(240, 20)
        Me.txtFullComputerName.TabIndex = 18
        '
        'frmRegister
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(395, 364)
        Me.Controls.Add(Me.txtFullComputerName)
        Me.Controls.Add(Me.lblFullComputerName)
        Me.Controls.Add(Me.lblOptional)
        Me.Controls.Add(Me.txtPhoneNumber)
        Me.Controls.Add(Me.txtAreaCode)
        Me.Controls.Add(Me.lblPhoneExample)
        Me.Controls.Add(Me.txtCountryCode)
        Me.Controls.Add(Me.lblPhone)
        Me.Controls.Add(Me.lblExample)
        Me.Controls.Add(Me.txtLicenseType)
        Me.Controls.Add(Me.lblLicenseType)
        Me.Controls.Add(Me.txtCompanyName)
        Me.Controls.Add(Me.lblCompanyName)
        Me.Controls.Add(Me.txtEmail)
        Me.Controls.Add(Me.lblEmailID)
        Me.Controls.Add(Me.txtContactName)
        Me.Controls.Add(Me.lblContactName)
        Me.Controls.Add(Me.txtTransaction)
        Me.Controls.Add(Me.lblTransaction)
        Me.Controls.Add(Me.ActionPanel)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblProductBanner)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRegister"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Online Register"
        Me.ActionPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblProductBanner As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ActionPanel As System.Windows.Forms.Panel
    Friend WithEvents cmdSubmit As System.Windows.Forms.Button
    Friend WithEvents BottomSeparator As System.Windows.Forms.GroupBox
    Friend WithEvents lblTransaction As System.Windows.Forms.Label
    Friend WithEvents txtTransaction As System.Windows.Forms.TextBox
    Friend WithEvents lblContactName As System.Windows.Forms.Label
    Friend WithEvents txtContactName As System.Windows.Forms.TextBox
    Friend WithEvents lblEmailID As System.Windows.Forms.Label
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents lblCompanyName As System.Windows.Forms.Label
    Friend WithEvents txtCompanyName As System.Windows.Forms.TextBox
    Friend WithEvents lblLicenseType As System.Windows.Forms.Label
    Friend WithEvents txtLicenseType As System.Windows.Forms.TextBox
    Friend WithEvents lblExample As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblPhone As System.Windows.Forms.Label
    Friend WithEvents txtCountryCode As System.Windows.Forms.TextBox
    Friend WithEvents lblPhoneExample As System.Windows.Forms.Label
    Friend WithEvents txtAreaCode As System.Windows.Forms.TextBox
    Friend WithEvents txtPhoneNumber As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents lblOptional As System.Windows.Forms.Label
    Friend WithEvents lblFullComputerName As System.Windows.Forms.Label
    Friend WithEvents txtFullComputerName As System.Windows.Forms.TextBox
End Class
End Namespace
