Namespace App.Licensing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ContactDetailsForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ContactDetailsForm))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.txtCompany = New System.Windows.Forms.TextBox()
        Me.lblCompany = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtWebpage = New System.Windows.Forms.TextBox()
        Me.txtTelephone = New System.Windows.Forms.TextBox()
        Me.txtAlias = New System.Windows.Forms.TextBox()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.txtInitials = New System.Windows.Forms.TextBox()
        Me.txtDepartment = New System.Windows.Forms.TextBox()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.txtDisplayName = New System.Windows.Forms.TextBox()
        Me.txtLastNAme = New System.Windows.Forms.TextBox()
        Me.txtFirstName = New System.Windows.Forms.TextBox()
        Me.lblWebpage = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblTelephone = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblDepartment = New System.Windows.Forms.Label()
        Me.lblEmail = New System.Windows.Forms.Label()
        Me.lblAlias = New System.Windows.Forms.Label()
        Me.lblLastName = New System.Windows.Forms.Label()
        Me.lblDisplayName = New System.Windows.Forms.Label()
        Me.lblInitials = New System.Windows.Forms.Label()
        Me.lblFirstName = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(350, 306)
        Me.TableLayoutPanel1.Name = StringTable.Έ()
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = StringTable.Ή()
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = StringTable.Ί()
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = StringTable.Ό()
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = StringTable.Ύ()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(6, 9)
        Me.TabControl1.Multiline = True
        Me.TabControl1.Name = StringTable.Р()
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(487, 291)
        Me.TabControl1.TabIndex = 1
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Window
        Me.TabPage1.Controls.Add(Me.txtCompany)
        Me.TabPage1.Controls.Add(Me.lblCompany)
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        Me.TabPage1.Controls.Add(Me.txtWebpage)
        Me.TabPage1.Controls.Add(Me.txtTelephone)
        Me.TabPage1.Controls.Add(Me.txtAlias)
        Me.TabPage1.Controls.Add(Me.txtEmail)
        Me.TabPage1.Controls.Add(Me.txtInitials)
        Me.TabPage1.Controls.Add(Me.txtDepartment)
        Me.TabPage1.Controls.Add(Me.txtTitle)
        Me.TabPage1.Controls.Add(Me.txtDisplayName)
        Me.TabPage1.Controls.Add(Me.txtLastNAme)
        Me.TabPage1.Controls.Add(Me.txtFirstName)
        Me.TabPage1.Controls.Add(Me.lblWebpage)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.lblTelephone)
        Me.TabPage1.Controls.Add(Me.lblTitle)
        Me.TabPage1.Controls.Add(Me.lblDepartment)
        Me.TabPage1.Controls.Add(Me.lblEmail)
        Me.TabPage1.Controls.Add(Me.lblAlias)
        Me.TabPage1.Controls.Add(Me.lblLastName)
        Me.TabPage1.Controls.Add(Me.lblDisplayName)
        Me.TabPage1.Controls.Add(Me.lblInitials)
        Me.TabPage1.Controls.Add(Me.lblFirstName)
        Me.TabPage1.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = StringTable.С()
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(479, 265)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = StringTable.Т()
        '
        'txtCompany
        '
        Me.txtCompany.BackColor = System.Drawing.SystemColors.Window
        Me.txtCompany.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtCompany.Location = New System.Drawing.Point(108, 127)
        Me.txtCompany.Name = StringTable.У()
        Me.txtCompany.ReadOnly = True
        Me.txtCompany.Size = New System.Drawing.Size(161, 14)
        Me.txtCompany.TabIndex = 31
        Me.txtCompany.Text = StringTable.Ф()
        '
        'lblCompany
        '
        Me.lblCompany.AutoSize = True
        Me.lblCompany.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompany.Location = New System.Drawing.Point(17, 127)
        Me.lblCompany.Name = StringTable.Ч()
        Me.lblCompany.Size = New System.Drawing.Size(63, 13)
        Me.lblCompany.TabIndex = 30
        Me.lblCompany.Text = StringTable.Ц()
        '
        'GroupBox2
        '
        Me.GroupBox2.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(20, 84)
        Me.GroupBox2.Name = StringTable.DecodeAt32302Len18()
        Me.GroupBox2.Size = New System.Drawing.Size(433, 2)
        Me.GroupBox2.TabIndex = 10
        Me.GroupBox2.TabStop = False
        '
        'txtWebpage
        '
        Me.txtWebpage.BackColor = System.Drawing.SystemColors.Window
        Me.txtWebpage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtWebpage.Location = New System.Drawing.Point(110, 237)
        Me.txtWebpage.Name = StringTable.Ш()
        Me.txtWebpage.ReadOnly = True
        Me.txtWebpage.Size = New System.Drawing.Size(115, 14)
        Me.txtWebpage.TabIndex = 29
        Me.txtWebpage.Text = StringTable.Ф()
        '
        'txtTelephone
        '
        Me.txtTelephone.BackColor = System.Drawing.SystemColors.Window
        Me.txtTelephone.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTelephone.Location = New System.Drawing.Point(353, 176)
        Me.txtTelephone.Name = StringTable.Щ()
        Me.txtTelephone.ReadOnly = True
        Me.txtTelephone.Size = New System.Drawing.Size(120, 14)
        Me.txtTelephone.TabIndex = 28
        Me.txtTelephone.Text = StringTable.Ф()
        '
        'txtAlias
        '
        Me.txtAlias.BackColor = System.Drawing.SystemColors.Window
        Me.txtAlias.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAlias.Location = New System.Drawing.Point(108, 175)
        Me.txtAlias.Name = StringTable.Ъ()
        Me.txtAlias.ReadOnly = True
        Me.txtAlias.Size = New System.Drawing.Size(139, 14)
        Me.txtAlias.TabIndex = 27
        Me.txtAlias.Text = StringTable.Ф()
        '
        'txtEmail
        '
        Me.txtEmail.BackColor = System.Drawing.SystemColors.Window
        Me.txtEmail.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtEmail.Location = New System.Drawing.Point(108, 205)
        Me.txtEmail.Name = StringTable.Ы()
        Me.txtEmail.ReadOnly = True
        Me.txtEmail.Size = New System.Drawing.Size(161, 14)
        Me.txtEmail.TabIndex = 26
        Me.txtEmail.Text = StringTable.Ф()
        '
        'txtInitials
        '
        Me.txtInitials.BackColor = System.Drawing.SystemColors.Window
        Me.txtInitials.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtInitials.Location = New System.Drawing.Point(353, 14)
        Me.txtInitials.Name = StringTable.Ь()
        Me.txtInitials.ReadOnly = True
        Me.txtInitials.Size = New System.Drawing.Size(100, 14)
        Me.txtInitials.TabIndex = 25
        Me.txtInitials.Text = StringTable.Ф()
        '
        'txtDepartment
        '
        Me.txtDepartment.BackColor = System.Drawing.SystemColors.Window
        Me.txtDepartment.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDepartment.Location = New System.Drawing.Point(353, 98)
        Me.txtDepartment.Name = StringTable.Э()
        Me.txtDepartment.ReadOnly = True
        Me.txtDepartment.Size = New System.Drawing.Size(115, 14)
        Me.txtDepartment.TabIndex = 24
        Me.txtDepartment.Text = StringTable.Ф()
        '
        'txtTitle
        '
        Me.txtTitle.BackColor = System.Drawing.SystemColors.Window
        Me.txtTitle.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTitle.Location = New System.Drawing.Point(108, 98)
        Me.txtTitle.Name = StringTable.Ю()
        Me.txtTitle.ReadOnly = True
        Me.txtTitle.Size = New System.Drawing.Size(139, 14)
        Me.txtTitle.TabIndex = 23
        Me.txtTitle.Text = StringTable.Ф()
        '
        'txtDisplayName
        '
        Me.txtDisplayName.BackColor = System.Drawing.SystemColors.Window
        Me.txtDisplayName.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDisplayName.Location = New System.Drawing.Point(108, 64)
        Me.txtDisplayName.Name = StringTable.Я()
        Me.txtDisplayName.ReadOnly = True
        Me.txtDisplayName.Size = New System.Drawing.Size(161, 14)
        Me.txtDisplayName.TabIndex = 22
        Me.txtDisplayName.Text = StringTable.Ф()
        '
        'txtLastNAme
        '
        Me.txtLastNAme.BackColor = System.Drawing.SystemColors.Window
        Me.txtLastNAme.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLastNAme.Location = New System.Drawing.Point(108, 37)
        Me.txtLastNAme.Name = StringTable.а()
        Me.txtLastNAme.ReadOnly = True
        Me.txtLastNAme.Size = New System.Drawing.Size(161, 14)
        Me.txtLastNAme.TabIndex = 21
        Me.txtLastNAme.Text = StringTable.Ф()
        '
        'txtFirstName
        '
        Me.txtFirstName.BackColor = System.Drawing.SystemColors.Window
        Me.txtFirstName.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtFirstName.Location = New System.Drawing.Point(108, 12)
        Me.txtFirstName.Name = StringTable.б()
        Me.txtFirstName.ReadOnly = True
        Me.txtFirstName.Size = New System.Drawing.Size(139, 14)
        Me.txtFirstName.TabIndex = 20
        Me.txtFirstName.Text = StringTable.Ф()
        '
        'lblWebpage
        '
        Me.lblWebpage.AutoSize = True
        Me.lblWebpage.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWebpage.Location = New System.Drawing.Point(16, 237)
        Me.lblWebpage.Name = StringTable.в()
        Me.lblWebpage.Size = New System.Drawing.Size(63, 13)
        Me.lblWebpage.TabIndex = 18
        Me.lblWebpage.Text = StringTable.г()
        '
        'GroupBox1
        '
        Me.GroupBox1.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(20, 161)
        Me.GroupBox1.Name = StringTable.Γ()
        Me.GroupBox1.Size = New System.Drawing.Size(433, 2)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        '
        'lblTelephone
        '
        Me.lblTelephone.AutoSize = True
        Me.lblTelephone.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTelephone.Location = New System.Drawing.Point(253, 176)
        Me.lblTelephone.Name = StringTable.д()
        Me.lblTelephone.Size = New System.Drawing.Size(94, 13)
        Me.lblTelephone.TabIndex = 8
        Me.lblTelephone.Text = StringTable.е()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(17, 97)
        Me.lblTitle.Name = StringTable.ж()
        Me.lblTitle.Size = New System.Drawing.Size(35, 13)
        Me.lblTitle.TabIndex = 7
        Me.lblTitle.Text = StringTable.з()
        '
        'lblDepartment
        '
        Me.lblDepartment.AutoSize = True
        Me.lblDepartment.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDepartment.Location = New System.Drawing.Point(253, 97)
        Me.lblDepartment.Name = StringTable.и()
        Me.lblDepartment.Size = New System.Drawing.Size(79, 13)
        Me.lblDepartment.TabIndex = 6
        Me.lblDepartment.Text = StringTable.й()
        '
        'lblEmail
        '
        Me.lblEmail.AutoSize = True
        Me.lblEmail.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEmail.Location = New System.Drawing.Point(16, 206)
        Me.lblEmail.Name = StringTable.к()
        Me.lblEmail.Size = New System.Drawing.Size(45, 13)
        Me.lblEmail.TabIndex = 5
        Me.lblEmail.Text = StringTable.л()
        '
        'lblAlias
        '
        Me.lblAlias.AutoSize = True
        Me.lblAlias.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAlias.Location = New System.Drawing.Point(16, 175)
        Me.lblAlias.Name = StringTable.м()
        Me.lblAlias.Size = New System.Drawing.Size(37, 13)
        Me.lblAlias.TabIndex = 4
        Me.lblAlias.Text = StringTable.н()
        '
        'lblLastName
        '
        Me.lblLastName.AutoSize = True
        Me.lblLastName.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLastName.Location = New System.Drawing.Point(17, 38)
        Me.lblLastName.Name = StringTable.о()
        Me.lblLastName.Size = New System.Drawing.Size(69, 13)
        Me.lblLastName.TabIndex = 3
        Me.lblLastName.Text = StringTable.п()
        '
        'lblDisplayName
        '
        Me.lblDisplayName.AutoSize = True
        Me.lblDisplayName.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDisplayName.Location = New System.Drawing.Point(16, 64)
        Me.lblDisplayName.Name = StringTable.р()
        Me.lblDisplayName.Size = New System.Drawing.Size(86, 13)
        Me.lblDisplayName.TabIndex = 2
        Me.lblDisplayName.Text = StringTable.с()
        '
        'lblInitials
        '
        Me.lblInitials.AutoSize = True
        Me.lblInitials.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInitials.Location = New System.Drawing.Point(253, 13)
        Me.lblInitials.Name = StringTable.т()
        Me.lblInitials.Size = New System.Drawing.Size(49, 13)
        Me.lblInitials.TabIndex = 1
        Me.lblInitials.Text = StringTable.у()
        '
        'lblFirstName
        '
        Me.lblFirstName.AutoSize = True
        Me.lblFirstName.Font = New System.Drawing.Font(StringTable.П(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFirstName.Location = New System.Drawing.Point(16, 13)
        Me.lblFirstName.Name = StringTable.ф()
        Me.lblFirstName.Size = New System.Drawing.Size(70, 13)
        Me.lblFirstName.TabIndex = 0
        Me.lblFirstName.Text = StringTable.ч()
        '
        'ContactDetailsForm
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(499, 334)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject(StringTable.ц()), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = StringTable.DecodeAt960Len32()
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = StringTable.ш()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents lblTelephone As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblDepartment As System.Windows.Forms.Label
    Friend WithEvents lblEmail As System.Windows.Forms.Label
    Friend WithEvents lblAlias As System.Windows.Forms.Label
    Friend WithEvents lblLastName As System.Windows.Forms.Label
    Friend WithEvents lblDisplayName As System.Windows.Forms.Label
    Friend WithEvents lblInitials As System.Windows.Forms.Label
    Friend WithEvents lblFirstName As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblWebpage As System.Windows.Forms.Label
    Friend WithEvents txtInitials As System.Windows.Forms.TextBox
    Friend WithEvents txtDepartment As System.Windows.Forms.TextBox
    Friend WithEvents txtTitle As System.Windows.Forms.TextBox
    Friend WithEvents txtDisplayName As System.Windows.Forms.TextBox
    Friend WithEvents txtLastNAme As System.Windows.Forms.TextBox
    Friend WithEvents txtFirstName As System.Windows.Forms.TextBox
    Friend WithEvents txtWebpage As System.Windows.Forms.TextBox
    Friend WithEvents txtTelephone As System.Windows.Forms.TextBox
    Friend WithEvents txtAlias As System.Windows.Forms.TextBox
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents txtCompany As System.Windows.Forms.TextBox
    Friend WithEvents lblCompany As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox

End Class
End Namespace
