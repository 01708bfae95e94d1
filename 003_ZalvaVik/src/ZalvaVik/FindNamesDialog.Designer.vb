Imports App.Licensing

Namespace ZalvaVik
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FindNamesDialog
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (Me.components Is Nothing) Then
                    Me.components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FindNamesDialog))
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.lblFindNames = New System.Windows.Forms.Label()
        Me.lblDisplayName = New System.Windows.Forms.Label()
        Me.lblLastName = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtDisplayName = New System.Windows.Forms.TextBox()
        Me.txtLastName = New System.Windows.Forms.TextBox()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.txtCompany = New System.Windows.Forms.TextBox()
        Me.txtOffice = New System.Windows.Forms.TextBox()
        Me.txtFirstName = New System.Windows.Forms.TextBox()
        Me.txtAlias = New System.Windows.Forms.TextBox()
        Me.txtDepartment = New System.Windows.Forms.TextBox()
        Me.txtCity = New System.Windows.Forms.TextBox()
        Me.cboFindNamesin = New System.Windows.Forms.ComboBox()
        Me.lvwRecipients = New System.Windows.Forms.ListView()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdFind = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdProperties = New System.Windows.Forms.Button()
        Me.cmdTo = New System.Windows.Forms.Button()
        Me.cmdCC = New System.Windows.Forms.Button()
        Me.BccButton = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lblNoentries = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Button3
        '
        Me.Button3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.Button3.Location = New System.Drawing.Point(641, 175)
        Me.Button3.Name = StringTable.LoadText264()
        Me.Button3.Size = New System.Drawing.Size(147, 29)
        Me.Button3.TabIndex = 7
        Me.Button3.Text = StringTable.LoadText264()
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(640, 227)
        Me.Button4.Name = StringTable.LoadText265()
        Me.Button4.Size = New System.Drawing.Size(90, 26)
        Me.Button4.TabIndex = 8
        Me.Button4.Text = StringTable.LoadText265()
        Me.Button4.UseVisualStyleBackColor = True
        '
        'lblFindNames
        '
        Me.lblFindNames.AutoSize = True
        Me.lblFindNames.Location = New System.Drawing.Point(2, 15)
        Me.lblFindNames.Name = StringTable.LoadText266()
        Me.lblFindNames.Size = New System.Drawing.Size(77, 13)
        Me.lblFindNames.TabIndex = 9
        Me.lblFindNames.Text = StringTable.LoadText267()
        Me.lblFindNames.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblDisplayName
        '
        Me.lblDisplayName.AutoSize = True
        Me.lblDisplayName.Location = New System.Drawing.Point(7, 47)
        Me.lblDisplayName.Name = StringTable.р()
        Me.lblDisplayName.Size = New System.Drawing.Size(72, 13)
        Me.lblDisplayName.TabIndex = 10
        Me.lblDisplayName.Text = StringTable.LoadText268()
        Me.lblDisplayName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblLastName
        '
        Me.lblLastName.AutoSize = True
        Me.lblLastName.Location = New System.Drawing.Point(21, 78)
        Me.lblLastName.Name = StringTable.о()
        Me.lblLastName.Size = New System.Drawing.Size(58, 13)
        Me.lblLastName.TabIndex = 13
        Me.lblLastName.Text = StringTable.LoadText269()
        Me.lblLastName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(52, 106)
        Me.lblTitle.Name = StringTable.ж()
        Me.lblTitle.Size = New System.Drawing.Size(27, 13)
        Me.lblTitle.TabIndex = 14
        Me.lblTitle.Text = StringTable.LoadText270()
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(28, 131)
        Me.Label7.Name = StringTable.LoadText271()
        Me.Label7.Size = New System.Drawing.Size(51, 13)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = StringTable.LoadText272()
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(44, 161)
        Me.Label8.Name = StringTable.LoadText273()
        Me.Label8.Size = New System.Drawing.Size(35, 13)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = StringTable.LoadText274()
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(266, 77)
        Me.Label9.Name = StringTable.LoadText275()
        Me.Label9.Size = New System.Drawing.Size(55, 13)
        Me.Label9.TabIndex = 17
        Me.Label9.Text = StringTable.LoadText276()
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(292, 104)
        Me.Label10.Name = StringTable.LoadText277()
        Me.Label10.Size = New System.Drawing.Size(29, 13)
        Me.Label10.TabIndex = 18
        Me.Label10.Text = StringTable.LoadText278()
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(260, 129)
        Me.Label11.Name = StringTable.LoadText279()
        Me.Label11.Size = New System.Drawing.Size(62, 13)
        Me.Label11.TabIndex = 19
        Me.Label11.Text = StringTable.LoadText280()
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(297, 155)
        Me.Label12.Name = StringTable.LoadText281()
        Me.Label12.Size = New System.Drawing.Size(24, 13)
        Me.Label12.TabIndex = 20
        Me.Label12.Text = StringTable.LoadText282()
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtDisplayName
        '
        Me.txtDisplayName.Location = New System.Drawing.Point(82, 44)
        Me.txtDisplayName.Name = StringTable.Я()
        Me.txtDisplayName.Size = New System.Drawing.Size(406, 20)
        Me.txtDisplayName.TabIndex = 21
        '
        'txtLastName
        '
        Me.txtLastName.Location = New System.Drawing.Point(82, 75)
        Me.txtLastName.Name = StringTable.LoadText283()
        Me.txtLastName.Size = New System.Drawing.Size(166, 20)
        Me.txtLastName.TabIndex = 22
        '
        'txtTitle
        '
        Me.txtTitle.Location = New System.Drawing.Point(82, 102)
        Me.txtTitle.Name = StringTable.Ю()
        Me.txtTitle.Size = New System.Drawing.Size(166, 20)
        Me.txtTitle.TabIndex = 23
        '
        'txtCompany
        '
        Me.txtCompany.Location = New System.Drawing.Point(82, 128)
        Me.txtCompany.Name = StringTable.У()
        Me.txtCompany.Size = New System.Drawing.Size(166, 20)
        Me.txtCompany.TabIndex = 24
        '
        'txtOffice
        '
        Me.txtOffice.Location = New System.Drawing.Point(82, 157)
        Me.txtOffice.Name = StringTable.LoadText284()
        Me.txtOffice.Size = New System.Drawing.Size(166, 20)
        Me.txtOffice.TabIndex = 25
        '
        'txtFirstName
        '
        Me.txtFirstName.Location = New System.Drawing.Point(324, 74)
        Me.txtFirstName.Name = StringTable.б()
        Me.txtFirstName.Size = New System.Drawing.Size(164, 20)
        Me.txtFirstName.TabIndex = 26
        '
        'txtAlias
        '
        Me.txtAlias.Location = New System.Drawing.Point(324, 100)
        Me.txtAlias.Name = StringTable.Ъ()
        Me.txtAlias.Size = New System.Drawing.Size(164, 20)
        Me.txtAlias.TabIndex = 27
        '
        'txtDepartment
        '
        Me.txtDepartment.Location = New System.Drawing.Point(324, 126)
        Me.txtDepartment.Name = StringTable.Э()
        Me.txtDepartment.Size = New System.Drawing.Size(164, 20)
        Me.txtDepartment.TabIndex = 28
        '
        'txtCity
        '
        Me.txtCity.Location = New System.Drawing.Point(324, 152)
        Me.txtCity.Name = StringTable.LoadText285()
        Me.txtCity.Size = New System.Drawing.Size(164, 20)
        Me.txtCity.TabIndex = 29
        '
        'cboFindNamesin
        '
        Me.cboFindNamesin.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFindNamesin.FormattingEnabled = True
        Me.cboFindNamesin.Location = New System.Drawing.Point(82, 12)
        Me.cboFindNamesin.Name = StringTable.LoadText286()
        Me.cboFindNamesin.Size = New System.Drawing.Size(406, 21)
        Me.cboFindNamesin.TabIndex = 30
        '
        'lvwRecipients
        '
        Me.lvwRecipients.Location = New System.Drawing.Point(15, 207)
        Me.lvwRecipients.Name = StringTable.LoadText287()
        Me.lvwRecipients.Size = New System.Drawing.Size(473, 198)
        Me.lvwRecipients.TabIndex = 31
        Me.lvwRecipients.UseCompatibleStateImageBehavior = False
        Me.lvwRecipients.View = System.Windows.Forms.View.Details
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(44, 430)
        Me.Label3.Name = StringTable.LoadText288()
        Me.Label3.Size = New System.Drawing.Size(90, 13)
        Me.Label3.TabIndex = 32
        Me.Label3.Text = StringTable.LoadText289()
        '
        'cmdFind
        '
        Me.cmdFind.Location = New System.Drawing.Point(449, 178)
        Me.cmdFind.Name = StringTable.LoadText290()
        Me.cmdFind.Size = New System.Drawing.Size(39, 23)
        Me.cmdFind.TabIndex = 33
        Me.cmdFind.Text = StringTable.LoadText291()
        Me.cmdFind.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(440, 424)
        Me.cmdClose.Name = StringTable.DecodeAt4006Len16()
        Me.cmdClose.Size = New System.Drawing.Size(48, 23)
        Me.cmdClose.TabIndex = 34
        Me.cmdClose.Text = StringTable.LoadText292()
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdProperties
        '
        Me.cmdProperties.Location = New System.Drawing.Point(359, 425)
        Me.cmdProperties.Name = StringTable.LoadText293()
        Me.cmdProperties.Size = New System.Drawing.Size(75, 23)
        Me.cmdProperties.TabIndex = 35
        Me.cmdProperties.Text = StringTable.LoadText294()
        Me.cmdProperties.UseVisualStyleBackColor = True
        '
        'cmdTo
        '
        Me.cmdTo.Location = New System.Drawing.Point(144, 424)
        Me.cmdTo.Name = StringTable.LoadText295()
        Me.cmdTo.Size = New System.Drawing.Size(48, 23)
        Me.cmdTo.TabIndex = 37
        Me.cmdTo.Text = StringTable.LoadText296()
        Me.cmdTo.UseVisualStyleBackColor = True
        '
        'cmdCC
        '
        Me.cmdCC.Location = New System.Drawing.Point(198, 424)
        Me.cmdCC.Name = StringTable.LoadText297()
        Me.cmdCC.Size = New System.Drawing.Size(48, 23)
        Me.cmdCC.TabIndex = 38
        Me.cmdCC.Text = StringTable.LoadText298()
        Me.cmdCC.UseVisualStyleBackColor = True
        '
        'BccButton
        '
        Me.BccButton.AutoSize = True
        Me.BccButton.Location = New System.Drawing.Point(252, 424)
        Me.BccButton.Name = StringTable.LoadText299()
        Me.BccButton.Size = New System.Drawing.Size(48, 23)
        Me.BccButton.TabIndex = 39
        Me.BccButton.Text = StringTable.LoadText300()
        Me.BccButton.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject(StringTable.LoadText301()), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, StringTable.LoadText234())
        Me.ImageList1.Images.SetKeyName(1, StringTable.LoadText232())
        Me.ImageList1.Images.SetKeyName(2, StringTable.LoadText233())
        '
        'lblNoentries
        '
        Me.lblNoentries.AutoSize = True
        Me.lblNoentries.BackColor = System.Drawing.SystemColors.Window
        Me.lblNoentries.Location = New System.Drawing.Point(195, 280)
        Me.lblNoentries.Name = StringTable.LoadText302()
        Me.lblNoentries.Size = New System.Drawing.Size(114, 13)
        Me.lblNoentries.TabIndex = 41
        Me.lblNoentries.Text = StringTable.LoadText303()
        '
        'FindNamesDialog
        '
        Me.AcceptButton = Me.cmdFind
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(500, 459)
        Me.Controls.Add(Me.lblNoentries)
        Me.Controls.Add(Me.BccButton)
        Me.Controls.Add(Me.cmdCC)
        Me.Controls.Add(Me.cmdTo)
        Me.Controls.Add(Me.cmdProperties)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdFind)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lvwRecipients)
        Me.Controls.Add(Me.cboFindNamesin)
        Me.Controls.Add(Me.txtCity)
        Me.Controls.Add(Me.txtDepartment)
        Me.Controls.Add(Me.txtAlias)
        Me.Controls.Add(Me.txtFirstName)
        Me.Controls.Add(Me.txtOffice)
        Me.Controls.Add(Me.txtCompany)
        Me.Controls.Add(Me.txtTitle)
        Me.Controls.Add(Me.txtLastName)
        Me.Controls.Add(Me.txtDisplayName)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblLastName)
        Me.Controls.Add(Me.lblDisplayName)
        Me.Controls.Add(Me.lblFindNames)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = StringTable.LoadText226()
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = StringTable.LoadText304()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents lblFindNames As System.Windows.Forms.Label
    Friend WithEvents lblDisplayName As System.Windows.Forms.Label
    Friend WithEvents lblLastName As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtDisplayName As System.Windows.Forms.TextBox
    Friend WithEvents txtLastName As System.Windows.Forms.TextBox
    Friend WithEvents txtTitle As System.Windows.Forms.TextBox
    Friend WithEvents txtCompany As System.Windows.Forms.TextBox
    Friend WithEvents txtOffice As System.Windows.Forms.TextBox
    Friend WithEvents txtFirstName As System.Windows.Forms.TextBox
    Friend WithEvents txtAlias As System.Windows.Forms.TextBox
    Friend WithEvents txtDepartment As System.Windows.Forms.TextBox
    Friend WithEvents txtCity As System.Windows.Forms.TextBox
    Friend WithEvents cboFindNamesin As System.Windows.Forms.ComboBox
    Friend WithEvents lvwRecipients As System.Windows.Forms.ListView
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdFind As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdProperties As System.Windows.Forms.Button
    Friend WithEvents cmdTo As System.Windows.Forms.Button
    Friend WithEvents cmdCC As System.Windows.Forms.Button
    Friend WithEvents BccButton As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents lblNoentries As System.Windows.Forms.Label
End Class
End Namespace
