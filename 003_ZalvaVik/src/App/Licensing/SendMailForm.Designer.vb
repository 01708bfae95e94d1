Namespace App.Licensing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SendMailForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SendMailForm))
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox
        Me.ServerLabel = New System.Windows.Forms.Label
        Me.FromLabel = New System.Windows.Forms.Label
        Me.SubjectLabel = New System.Windows.Forms.Label
        Me.txtEmailSubject = New System.Windows.Forms.TextBox
        Me.txtFromAddress = New System.Windows.Forms.TextBox
        Me.txtToAddress = New System.Windows.Forms.RichTextBox
        Me.txtSMTPServerName = New System.Windows.Forms.TextBox
        Me.txtEmailBodyText = New System.Windows.Forms.RichTextBox
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmdSend = New System.Windows.Forms.Button
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.CheckNameButton = New System.Windows.Forms.ToolStripButton
        Me.Sep1 = New System.Windows.Forms.GroupBox
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CheckNamesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.cmdAddressBook = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PicPelveraLogo = New System.Windows.Forms.PictureBox
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.PicPelveraLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Location = New System.Drawing.Point(779, 610)
        Me.RichTextBox1.Name = StringTable.LoadText356()
        Me.RichTextBox1.Size = New System.Drawing.Size(563, 25)
        Me.RichTextBox1.TabIndex = 2
        Me.RichTextBox1.Text = ""
        '
        'ServerLabel
        '
        Me.ServerLabel.AutoSize = True
        Me.ServerLabel.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ServerLabel.Location = New System.Drawing.Point(52, 66)
        Me.ServerLabel.Name = StringTable.LoadText357()
        Me.ServerLabel.Size = New System.Drawing.Size(72, 13)
        Me.ServerLabel.TabIndex = 2
        Me.ServerLabel.Text = StringTable.LoadText358()
        '
        'FromLabel
        '
        Me.FromLabel.AutoSize = True
        Me.FromLabel.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FromLabel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.FromLabel.Location = New System.Drawing.Point(77, 93)
        Me.FromLabel.Name = StringTable.LoadText359()
        Me.FromLabel.Size = New System.Drawing.Size(47, 13)
        Me.FromLabel.TabIndex = 4
        Me.FromLabel.Text = StringTable.LoadText360()
        Me.FromLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SubjectLabel
        '
        Me.SubjectLabel.AutoSize = True
        Me.SubjectLabel.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SubjectLabel.Location = New System.Drawing.Point(77, 154)
        Me.SubjectLabel.Name = StringTable.LoadText361()
        Me.SubjectLabel.Size = New System.Drawing.Size(47, 13)
        Me.SubjectLabel.TabIndex = 8
        Me.SubjectLabel.Text = StringTable.LoadText362()
        '
        'txtEmailSubject
        '
        Me.txtEmailSubject.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEmailSubject.Location = New System.Drawing.Point(130, 151)
        Me.txtEmailSubject.Name = StringTable.LoadText363()
        Me.txtEmailSubject.Size = New System.Drawing.Size(469, 21)
        Me.txtEmailSubject.TabIndex = 9
        '
        'txtFromAddress
        '
        Me.txtFromAddress.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFromAddress.Location = New System.Drawing.Point(130, 90)
        Me.txtFromAddress.Name = StringTable.LoadText364()
        Me.txtFromAddress.Size = New System.Drawing.Size(469, 21)
        Me.txtFromAddress.TabIndex = 5
        '
        'txtToAddress
        '
        Me.txtToAddress.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtToAddress.Location = New System.Drawing.Point(130, 119)
        Me.txtToAddress.Name = StringTable.LoadText365()
        Me.txtToAddress.Size = New System.Drawing.Size(432, 22)
        Me.txtToAddress.TabIndex = 7
        Me.txtToAddress.Text = ""
        '
        'txtSMTPServerName
        '
        Me.txtSMTPServerName.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSMTPServerName.Location = New System.Drawing.Point(130, 63)
        Me.txtSMTPServerName.Name = StringTable.LoadText366()
        Me.txtSMTPServerName.Size = New System.Drawing.Size(470, 21)
        Me.txtSMTPServerName.TabIndex = 3
        '
        'txtEmailBodyText
        '
        Me.txtEmailBodyText.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEmailBodyText.Location = New System.Drawing.Point(7, 181)
        Me.txtEmailBodyText.Name = StringTable.LoadText367()
        Me.txtEmailBodyText.Size = New System.Drawing.Size(599, 216)
        Me.txtEmailBodyText.TabIndex = 13
        Me.txtEmailBodyText.Text = ""
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject(StringTable.LoadText301()), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, StringTable.LoadText368())
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel1.Controls.Add(Me.PictureBox2)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = StringTable.LoadText369()
        Me.Panel1.Size = New System.Drawing.Size(605, 56)
        Me.Panel1.TabIndex = 0
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox2.Image = CType(resources.GetObject(StringTable.LoadText370()), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(15, 5)
        Me.PictureBox2.Name = StringTable.LoadText371()
        Me.PictureBox2.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox2.TabIndex = 24
        Me.PictureBox2.TabStop = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(81, 9)
        Me.Label1.Name = StringTable.LoadText372()
        Me.Label1.Size = New System.Drawing.Size(528, 40)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = StringTable.LoadText373()
        '
        'cmdSend
        '
        Me.cmdSend.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSend.Image = CType(resources.GetObject(StringTable.LoadText374()), System.Drawing.Image)
        Me.cmdSend.Location = New System.Drawing.Point(7, 90)
        Me.cmdSend.Name = StringTable.LoadText375()
        Me.cmdSend.Size = New System.Drawing.Size(48, 82)
        Me.cmdSend.TabIndex = 14
        Me.cmdSend.Text = StringTable.LoadText376()
        Me.cmdSend.UseVisualStyleBackColor = True
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckNameButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(565, 110)
        Me.ToolStrip1.Name = StringTable.ToolStripName()
        Me.ToolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.ToolStrip1.Size = New System.Drawing.Size(78, 38)
        Me.ToolStrip1.TabIndex = 15
        Me.ToolStrip1.Text = StringTable.ToolStripName()
        '
        'CheckNameButton
        '
        Me.CheckNameButton.Image = CType(resources.GetObject(StringTable.LoadText377()), System.Drawing.Image)
        Me.CheckNameButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CheckNameButton.Name = StringTable.LoadText378()
        Me.CheckNameButton.Size = New System.Drawing.Size(44, 35)
        Me.CheckNameButton.Text = StringTable.CheckNameText()
        Me.CheckNameButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'Sep1
        '
        Me.Sep1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Sep1.Location = New System.Drawing.Point(0, 56)
        Me.Sep1.Name = StringTable.LoadText379()
        Me.Sep1.Size = New System.Drawing.Size(605, 2)
        Me.Sep1.TabIndex = 1
        Me.Sep1.TabStop = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(212, 401)
        Me.MenuStrip1.Name = StringTable.LoadText380()
        Me.MenuStrip1.Size = New System.Drawing.Size(56, 24)
        Me.MenuStrip1.TabIndex = 23
        Me.MenuStrip1.Text = StringTable.LoadText380()
        Me.MenuStrip1.Visible = False
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CheckNamesToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = StringTable.LoadText381()
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(48, 20)
        Me.ToolsToolStripMenuItem.Text = StringTable.LoadText382()
        '
        'CheckNamesToolStripMenuItem
        '
        Me.CheckNamesToolStripMenuItem.Name = StringTable.LoadText383()
        Me.CheckNamesToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.K), System.Windows.Forms.Keys)
        Me.CheckNamesToolStripMenuItem.Size = New System.Drawing.Size(188, 22)
        Me.CheckNamesToolStripMenuItem.Text = StringTable.LoadText384()
        '
        'cmdAddressBook
        '
        Me.cmdAddressBook.Image = CType(resources.GetObject(StringTable.LoadText385()), System.Drawing.Image)
        Me.cmdAddressBook.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAddressBook.Location = New System.Drawing.Point(63, 118)
        Me.cmdAddressBook.Name = StringTable.LoadText386()
        Me.cmdAddressBook.Size = New System.Drawing.Size(61, 23)
        Me.cmdAddressBook.TabIndex = 6
        Me.cmdAddressBook.Text = StringTable.LoadText387()
        Me.cmdAddressBook.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdAddressBook.UseVisualStyleBackColor = False
        '
        'PicPelveraLogo
        '
        Me.PicPelveraLogo.Image = CType(resources.GetObject(StringTable.LoadText388()), System.Drawing.Image)
        Me.PicPelveraLogo.Location = New System.Drawing.Point(0, 59)
        Me.PicPelveraLogo.Name = StringTable.LoadText389()
        Me.PicPelveraLogo.Size = New System.Drawing.Size(100, 50)
        Me.PicPelveraLogo.TabIndex = 24
        Me.PicPelveraLogo.TabStop = False
        Me.PicPelveraLogo.Visible = False
        '
        'SendMailForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(605, 399)
        Me.Controls.Add(Me.cmdAddressBook)
        Me.Controls.Add(Me.Sep1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.cmdSend)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.txtEmailBodyText)
        Me.Controls.Add(Me.txtSMTPServerName)
        Me.Controls.Add(Me.txtToAddress)
        Me.Controls.Add(Me.txtFromAddress)
        Me.Controls.Add(Me.txtEmailSubject)
        Me.Controls.Add(Me.SubjectLabel)
        Me.Controls.Add(Me.FromLabel)
        Me.Controls.Add(Me.ServerLabel)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.PicPelveraLogo)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Font = New System.Drawing.Font(StringTable.FormFontName(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject(StringTable.IconResourceKey()), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = StringTable.LoadText390()
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = StringTable.LoadText341()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.PicPelveraLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents ServerLabel As System.Windows.Forms.Label
    Friend WithEvents FromLabel As System.Windows.Forms.Label
    Friend WithEvents SubjectLabel As System.Windows.Forms.Label
    Friend WithEvents txtEmailSubject As System.Windows.Forms.TextBox
    Friend WithEvents txtFromAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtToAddress As System.Windows.Forms.RichTextBox
    Friend WithEvents txtSMTPServerName As System.Windows.Forms.TextBox
    Friend WithEvents txtEmailBodyText As System.Windows.Forms.RichTextBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdSend As System.Windows.Forms.Button
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents CheckNameButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents Sep1 As System.Windows.Forms.GroupBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckNamesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents cmdAddressBook As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents PicPelveraLogo As System.Windows.Forms.PictureBox
End Class
End Namespace
