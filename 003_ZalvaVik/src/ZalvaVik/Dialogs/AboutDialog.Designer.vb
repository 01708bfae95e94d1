Namespace ZalvaVik.Dialogs
    Partial Public Class AboutDialog
        Inherits System.Windows.Forms.Form

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me._components = New System.ComponentModel.Container
            Me.lblCopyRight = New System.Windows.Forms.Label
            Me.GroupBox1 = New System.Windows.Forms.GroupBox
            Me.lblProductBanner = New System.Windows.Forms.Label
            Me.cmdRegister = New System.Windows.Forms.Button
            Me.cmdClose = New System.Windows.Forms.Button
            Me.lblPurchaseLink = New System.Windows.Forms.LinkLabel
            Me.linkAgreement = New System.Windows.Forms.LinkLabel
            Me.cmdLicenseAgreement = New System.Windows.Forms.Button
            Me.btnGetLicense = New System.Windows.Forms.Button
            Me.Label1 = New System.Windows.Forms.Label
            Me.Label2 = New System.Windows.Forms.Label
            Me.ProgramFilesBox = New System.Windows.Forms.TextBox
            Me.ProgramDataTextBox = New System.Windows.Forms.TextBox
            Me.cmdChangeAppDataFolder = New System.Windows.Forms.Button
            Me.AppDataFolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
            Me.AppDataChangeFolderBaloonTip = New System.Windows.Forms.ToolTip(Me._components)
            Me.lblModules = New System.Windows.Forms.Label
            Me.tabModules = New System.Windows.Forms.TabControl
            Me.TabPage1 = New System.Windows.Forms.TabPage
            Me.pnlExpiration = New System.Windows.Forms.Panel
            Me.txtLicenseInfo = New System.Windows.Forms.RichTextBox
            Me.PnlLicenseDetails = New System.Windows.Forms.Panel
            Me.txtMaintenanceStatus = New System.Windows.Forms.TextBox
            Me.txtDescription = New System.Windows.Forms.TextBox
            Me.txtExpiresOn = New System.Windows.Forms.TextBox
            Me.lblExpiresOn = New System.Windows.Forms.Label
            Me.txtRemainingDays = New System.Windows.Forms.TextBox
            Me.lblRemainingDays = New System.Windows.Forms.Label
            Me.txtValidTo = New System.Windows.Forms.TextBox
            Me.lblValidTo = New System.Windows.Forms.Label
            Me.txtValidFrom = New System.Windows.Forms.TextBox
            Me.lblValidFrom = New System.Windows.Forms.Label
            Me.rdoNo = New System.Windows.Forms.RadioButton
            Me.rdoYes = New System.Windows.Forms.RadioButton
            Me.lblSubscriptionOrMaintenance = New System.Windows.Forms.Label
            Me.lblDescription = New System.Windows.Forms.Label
            Me.txtLicenseType = New System.Windows.Forms.TextBox
            Me.lblLicenseType = New System.Windows.Forms.Label
            Me.txtLicensedto = New System.Windows.Forms.TextBox
            Me.lblLicensedto = New System.Windows.Forms.Label
            Me.PnlNFRConsultingLicenseDetails = New System.Windows.Forms.Panel
            Me.PnlNFRValidDetails = New System.Windows.Forms.Panel
            Me.lblNFRCRemainingDays = New System.Windows.Forms.Label
            Me.txtNFRCRemainingDays = New System.Windows.Forms.TextBox
            Me.lblNFRCValidTo = New System.Windows.Forms.Label
            Me.txtNFRCValidTo = New System.Windows.Forms.TextBox
            Me.lblNFRCValidFrom = New System.Windows.Forms.Label
            Me.txtNFRCValidFrom = New System.Windows.Forms.TextBox
            Me.lblNFRCLicenseto = New System.Windows.Forms.Label
            Me.txtNFRCLicenseto = New System.Windows.Forms.TextBox
            Me.lblNFRCLicenseType = New System.Windows.Forms.Label
            Me.txtNFRCLicenseType = New System.Windows.Forms.TextBox
            Me.txtNFRCExpiresOn = New System.Windows.Forms.TextBox
            Me.lblNFRCExpiresOn = New System.Windows.Forms.Label
            Me.txtNFRCDescription = New System.Windows.Forms.TextBox
            Me.lblNFRCDescription = New System.Windows.Forms.Label
            Me.pnlEvaluation = New System.Windows.Forms.Panel
            Me.txtEvalDescription = New System.Windows.Forms.TextBox
            Me.txtCurrentDay = New System.Windows.Forms.TextBox
            Me.lblCurrentDay = New System.Windows.Forms.Label
            Me.txtEvalDuration = New System.Windows.Forms.TextBox
            Me.lblEvalDuration = New System.Windows.Forms.Label
            Me.txtEvalRemainingDays = New System.Windows.Forms.TextBox
            Me.lblEvalRemainingDays = New System.Windows.Forms.Label
            Me.lblEvalDescription = New System.Windows.Forms.Label
            Me.txtEvalLicenseType = New System.Windows.Forms.TextBox
            Me.lblEvalLicenseType = New System.Windows.Forms.Label
            Me.TabPage2 = New System.Windows.Forms.TabPage
            Me.pnlModules = New System.Windows.Forms.Panel
            Me.pnlNonModules = New System.Windows.Forms.Panel
            Me.grpSingle = New System.Windows.Forms.GroupBox
            Me.PnlSingleLicenseDetails = New System.Windows.Forms.Panel
            Me.txtSingleMaintanenceStatus = New System.Windows.Forms.TextBox
            Me.lblSingleMaintanenceStatus = New System.Windows.Forms.Label
            Me.txtSingleDescription = New System.Windows.Forms.TextBox
            Me.txtSingleExpiresOn = New System.Windows.Forms.TextBox
            Me.lblSingleExpiresOn = New System.Windows.Forms.Label
            Me.txtSingleRemainingDays = New System.Windows.Forms.TextBox
            Me.lblSingleRemainingDays = New System.Windows.Forms.Label
            Me.txtSingleValidTo = New System.Windows.Forms.TextBox
            Me.lblSingleValidTo = New System.Windows.Forms.Label
            Me.txtSingleValidFrom = New System.Windows.Forms.TextBox
            Me.lblSingleValidFrom = New System.Windows.Forms.Label
            Me.rdoSingleNO = New System.Windows.Forms.RadioButton
            Me.rdoSingleYes = New System.Windows.Forms.RadioButton
            Me.lblSingleSubscriptionOrMaintenance = New System.Windows.Forms.Label
            Me.lblSingleDescription = New System.Windows.Forms.Label
            Me.txtSingleLicenseType = New System.Windows.Forms.TextBox
            Me.lblSingleLicenseType = New System.Windows.Forms.Label
            Me.txtSingleLicensedto = New System.Windows.Forms.TextBox
            Me.lblSingleLicensedto = New System.Windows.Forms.Label
            Me.pnlSingleEvaluation = New System.Windows.Forms.Panel
            Me.txtSingleEvalDescription = New System.Windows.Forms.TextBox
            Me.txtSingleCurrentDay = New System.Windows.Forms.TextBox
            Me.lblSingleCurrentDay = New System.Windows.Forms.Label
            Me.txtSingleEvalDuration = New System.Windows.Forms.TextBox
            Me.lblSingleEvalDuration = New System.Windows.Forms.Label
            Me.txtSingleEvalRemainingDays = New System.Windows.Forms.TextBox
            Me.lblSingleEvalRemainingDays = New System.Windows.Forms.Label
            Me.lblSingleEvalDescription = New System.Windows.Forms.Label
            Me.txtSingleEvalLicenseType = New System.Windows.Forms.TextBox
            Me.lblSingleEvalLicenseType = New System.Windows.Forms.Label
            Me.pnlSingleExpiration = New System.Windows.Forms.Panel
            Me.txtSingleLicenseInfo = New System.Windows.Forms.RichTextBox
            Me.PnlSingleNFRConsultingLicenseDetails = New System.Windows.Forms.Panel
            Me.PnlSingleNFRValidDetails = New System.Windows.Forms.Panel
            Me.txtSingleNFRCValidFrom = New System.Windows.Forms.TextBox
            Me.txtSingleNFRCRemainingDays = New System.Windows.Forms.TextBox
            Me.lblSingleNFRCRemainingDays = New System.Windows.Forms.Label
            Me.txtSingleNFRCValidTo = New System.Windows.Forms.TextBox
            Me.lblSingleNFRCValidTo = New System.Windows.Forms.Label
            Me.lblSingleNFRCValidFrom = New System.Windows.Forms.Label
            Me.txtSingleNFRCDescription = New System.Windows.Forms.TextBox
            Me.txtSingleNFRCExpriesOn = New System.Windows.Forms.TextBox
            Me.txtSingleNFRCLicensedTo = New System.Windows.Forms.TextBox
            Me.txtSingleNFRCLicenseType = New System.Windows.Forms.TextBox
            Me.lblSingleNFRCDescription = New System.Windows.Forms.Label
            Me.lblSingleNFRCExpriesOn = New System.Windows.Forms.Label
            Me.lblSingleNFRCLicensedTo = New System.Windows.Forms.Label
            Me.lblSingleNFRCLicenseType = New System.Windows.Forms.Label
            Me.lblComputerName = New System.Windows.Forms.Label
            Me.lblFullComputerName = New System.Windows.Forms.Label
            Me.txtComputerName = New System.Windows.Forms.TextBox
            Me.txtFullComputerName = New System.Windows.Forms.TextBox
            Me.PictureBox1 = New System.Windows.Forms.PictureBox
            Me.txtProductBanner = New System.Windows.Forms.TextBox
            Me.cmdUpgrade = New System.Windows.Forms.Button
            Me.lblSupport = New System.Windows.Forms.Label
            Me.Label3 = New System.Windows.Forms.Label
            Me.tabModules.SuspendLayout()
            Me.TabPage1.SuspendLayout()
            Me.pnlExpiration.SuspendLayout()
            Me.PnlLicenseDetails.SuspendLayout()
            Me.PnlNFRConsultingLicenseDetails.SuspendLayout()
            Me.PnlNFRValidDetails.SuspendLayout()
            Me.pnlEvaluation.SuspendLayout()
            Me.pnlModules.SuspendLayout()
            Me.pnlNonModules.SuspendLayout()
            Me.grpSingle.SuspendLayout()
            Me.PnlSingleLicenseDetails.SuspendLayout()
            Me.pnlSingleEvaluation.SuspendLayout()
            Me.pnlSingleExpiration.SuspendLayout()
            Me.PnlSingleNFRConsultingLicenseDetails.SuspendLayout()
            Me.PnlSingleNFRValidDetails.SuspendLayout()
            CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'lblCopyRight
            '
            Me.lblCopyRight.AutoSize = True
            Me.lblCopyRight.Location = New System.Drawing.Point(7, 45)
            Me.lblCopyRight.Name = "lblCopyRight"
            Me.lblCopyRight.Size = New System.Drawing.Size(433, 13)
            Me.lblCopyRight.TabIndex = 2
            Me.lblCopyRight.Text = "Visual SourceSafe® 2005 Port - Server Options and Installation LicenseŗCopyright"
            '
            'GroupBox1
            '
            Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.GroupBox1.Location = New System.Drawing.Point(0, 105)
            Me.GroupBox1.Name = "GroupBox1"
            Me.GroupBox1.Size = New System.Drawing.Size(547, 3)
            Me.GroupBox1.TabIndex = 2
            Me.GroupBox1.TabStop = False
            Me.GroupBox1.Text = "GroupBox1"
            '
            'lblProductBanner
            '
            Me.lblProductBanner.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblProductBanner.Location = New System.Drawing.Point(1, 2)
            Me.lblProductBanner.Name = "lblProductBanner"
            Me.lblProductBanner.Size = New System.Drawing.Size(447, 47)
            Me.lblProductBanner.TabIndex = 0
            Me.lblProductBanner.Visible = False
            '
            'cmdRegister
            '
            Me.cmdRegister.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.cmdRegister.Location = New System.Drawing.Point(142, 418)
            Me.cmdRegister.Name = "cmdRegister"
            Me.cmdRegister.Size = New System.Drawing.Size(124, 23)
            Me.cmdRegister.TabIndex = 16
            Me.cmdRegister.Tag = "AE456B39-C8AD-11D4-97E4-00C0F05E3631"
            Me.cmdRegister.Text = "Register..."
            '
            'cmdClose
            '
            Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.cmdClose.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.cmdClose.Location = New System.Drawing.Point(468, 418)
            Me.cmdClose.Name = "cmdClose"
            Me.cmdClose.Size = New System.Drawing.Size(75, 23)
            Me.cmdClose.TabIndex = 17
            Me.cmdClose.Text = "Close"
            '
            'lblPurchaseLink
            '
            Me.lblPurchaseLink.AutoSize = True
            Me.lblPurchaseLink.Location = New System.Drawing.Point(185, 66)
            Me.lblPurchaseLink.Name = "lblPurchaseLink"
            Me.lblPurchaseLink.Size = New System.Drawing.Size(90, 13)
            Me.lblPurchaseLink.TabIndex = 13
            Me.lblPurchaseLink.TabStop = True
            Me.lblPurchaseLink.Text = "www.vendor.example"
            '
            'linkAgreement
            '
            Me.linkAgreement.AutoSize = True
            Me.linkAgreement.Location = New System.Drawing.Point(7, 86)
            Me.linkAgreement.Name = "linkAgreement"
            Me.linkAgreement.Size = New System.Drawing.Size(123, 13)
            Me.linkAgreement.TabIndex = 3
            Me.linkAgreement.TabStop = True
            Me.linkAgreement.Text = "License Agreement(s)..."
            '
            'cmdLicenseAgreement
            '
            Me.cmdLicenseAgreement.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.cmdLicenseAgreement.Location = New System.Drawing.Point(301, 418)
            Me.cmdLicenseAgreement.Name = "cmdLicenseAgreement"
            Me.cmdLicenseAgreement.Size = New System.Drawing.Size(140, 23)
            Me.cmdLicenseAgreement.TabIndex = 11
            Me.cmdLicenseAgreement.Text = "License Agreement(s)..."
            Me.cmdLicenseAgreement.Visible = False
            '
            'btnGetLicense
            '
            Me.btnGetLicense.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.btnGetLicense.Location = New System.Drawing.Point(7, 418)
            Me.btnGetLicense.Name = "btnGetLicense"
            Me.btnGetLicense.Size = New System.Drawing.Size(126, 23)
            Me.btnGetLicense.TabIndex = 15
            Me.btnGetLicense.Text = "Get License..."
            Me.btnGetLicense.UseVisualStyleBackColor = True
            '
            'Label1
            '
            Me.Label1.AutoSize = True
            Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.Label1.Location = New System.Drawing.Point(7, 159)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(97, 13)
            Me.Label1.TabIndex = 8
            Me.Label1.Text = "Program Files:"
            '
            'Label2
            '
            Me.Label2.AutoSize = True
            Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.Label2.Location = New System.Drawing.Point(7, 183)
            Me.Label2.Name = "Label2"
            Me.Label2.Size = New System.Drawing.Size(141, 13)
            Me.Label2.TabIndex = 10
            Me.Label2.Text = "Application Data Folder:"
            '
            'ProgramFilesBox
            '
            Me.ProgramFilesBox.BackColor = System.Drawing.SystemColors.Control
            Me.ProgramFilesBox.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.ProgramFilesBox.Location = New System.Drawing.Point(105, 159)
            Me.ProgramFilesBox.Name = "ProgramFilesBox"
            Me.ProgramFilesBox.ReadOnly = True
            Me.ProgramFilesBox.Size = New System.Drawing.Size(438, 14)
            Me.ProgramFilesBox.TabIndex = 9
            '
            'ProgramDataTextBox
            '
            Me.ProgramDataTextBox.BackColor = System.Drawing.SystemColors.Control
            Me.ProgramDataTextBox.Location = New System.Drawing.Point(150, 180)
            Me.ProgramDataTextBox.Name = "ProgramDataTextBox"
            Me.ProgramDataTextBox.ReadOnly = True
            Me.ProgramDataTextBox.Size = New System.Drawing.Size(345, 21)
            Me.ProgramDataTextBox.TabIndex = 11
            '
            'cmdChangeAppDataFolder
            '
            Me.cmdChangeAppDataFolder.Location = New System.Drawing.Point(501, 180)
            Me.cmdChangeAppDataFolder.Name = "cmdChangeAppDataFolder"
            Me.cmdChangeAppDataFolder.Size = New System.Drawing.Size(42, 23)
            Me.cmdChangeAppDataFolder.TabIndex = 12
            Me.cmdChangeAppDataFolder.Text = "..."
            Me.cmdChangeAppDataFolder.UseVisualStyleBackColor = True
            '
            'AppDataChangeFolderBaloonTip
            '
            Me.AppDataChangeFolderBaloonTip.IsBalloon = True
            '
            'lblModules
            '
            Me.lblModules.AutoSize = True
            Me.lblModules.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblModules.Location = New System.Drawing.Point(7, 209)
            Me.lblModules.Name = "lblModules"
            Me.lblModules.Size = New System.Drawing.Size(60, 13)
            Me.lblModules.TabIndex = 18
            Me.lblModules.Text = "Modules:"
            '
            'tabModules
            '
            Me.tabModules.Controls.Add(Me.TabPage1)
            Me.tabModules.Controls.Add(Me.TabPage2)
            Me.tabModules.Location = New System.Drawing.Point(3, 3)
            Me.tabModules.Name = "tabModules"
            Me.tabModules.SelectedIndex = 0
            Me.tabModules.Size = New System.Drawing.Size(527, 176)
            Me.tabModules.TabIndex = 20
            '
            'TabPage1
            '
            Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
            Me.TabPage1.Controls.Add(Me.pnlExpiration)
            Me.TabPage1.Controls.Add(Me.PnlLicenseDetails)
            Me.TabPage1.Controls.Add(Me.PnlNFRConsultingLicenseDetails)
            Me.TabPage1.Controls.Add(Me.pnlEvaluation)
            Me.TabPage1.ForeColor = System.Drawing.SystemColors.WindowText
            Me.TabPage1.Location = New System.Drawing.Point(4, 22)
            Me.TabPage1.Name = "TabPage1"
            Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
            Me.TabPage1.Size = New System.Drawing.Size(519, 150)
            Me.TabPage1.TabIndex = 0
            Me.TabPage1.Text = "TabPage1"
            '
            'pnlExpiration
            '
            Me.pnlExpiration.AutoScroll = True
            Me.pnlExpiration.Controls.Add(Me.txtLicenseInfo)
            Me.pnlExpiration.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pnlExpiration.Location = New System.Drawing.Point(3, 3)
            Me.pnlExpiration.Name = "pnlExpiration"
            Me.pnlExpiration.Size = New System.Drawing.Size(513, 144)
            Me.pnlExpiration.TabIndex = 22
            '
            'txtLicenseInfo
            '
            Me.txtLicenseInfo.BackColor = System.Drawing.SystemColors.Control
            Me.txtLicenseInfo.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtLicenseInfo.Location = New System.Drawing.Point(3, 4)
            Me.txtLicenseInfo.Name = "txtLicenseInfo"
            Me.txtLicenseInfo.ReadOnly = True
            Me.txtLicenseInfo.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
            Me.txtLicenseInfo.Size = New System.Drawing.Size(494, 140)
            Me.txtLicenseInfo.TabIndex = 24
            Me.txtLicenseInfo.Text = ""
            '
            'PnlLicenseDetails
            '
            Me.PnlLicenseDetails.AutoScroll = True
            Me.PnlLicenseDetails.Controls.Add(Me.txtMaintenanceStatus)
            Me.PnlLicenseDetails.Controls.Add(Me.txtDescription)
            Me.PnlLicenseDetails.Controls.Add(Me.txtExpiresOn)
            Me.PnlLicenseDetails.Controls.Add(Me.lblExpiresOn)
            Me.PnlLicenseDetails.Controls.Add(Me.txtRemainingDays)
            Me.PnlLicenseDetails.Controls.Add(Me.lblRemainingDays)
            Me.PnlLicenseDetails.Controls.Add(Me.txtValidTo)
            Me.PnlLicenseDetails.Controls.Add(Me.lblValidTo)
            Me.PnlLicenseDetails.Controls.Add(Me.txtValidFrom)
            Me.PnlLicenseDetails.Controls.Add(Me.lblValidFrom)
            Me.PnlLicenseDetails.Controls.Add(Me.rdoNo)
            Me.PnlLicenseDetails.Controls.Add(Me.rdoYes)
            Me.PnlLicenseDetails.Controls.Add(Me.lblSubscriptionOrMaintenance)
            Me.PnlLicenseDetails.Controls.Add(Me.lblDescription)
            Me.PnlLicenseDetails.Controls.Add(Me.txtLicenseType)
            Me.PnlLicenseDetails.Controls.Add(Me.lblLicenseType)
            Me.PnlLicenseDetails.Controls.Add(Me.txtLicensedto)
            Me.PnlLicenseDetails.Controls.Add(Me.lblLicensedto)
            Me.PnlLicenseDetails.Dock = System.Windows.Forms.DockStyle.Fill
            Me.PnlLicenseDetails.Location = New System.Drawing.Point(3, 3)
            Me.PnlLicenseDetails.Name = "PnlLicenseDetails"
            Me.PnlLicenseDetails.Size = New System.Drawing.Size(513, 144)
            Me.PnlLicenseDetails.TabIndex = 2
            '
            'txtMaintenanceStatus
            '
            Me.txtMaintenanceStatus.BackColor = System.Drawing.SystemColors.Control
            Me.txtMaintenanceStatus.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtMaintenanceStatus.Location = New System.Drawing.Point(114, 109)
            Me.txtMaintenanceStatus.Name = "txtMaintenanceStatus"
            Me.txtMaintenanceStatus.ReadOnly = True
            Me.txtMaintenanceStatus.Size = New System.Drawing.Size(100, 14)
            Me.txtMaintenanceStatus.TabIndex = 7
            Me.txtMaintenanceStatus.Text = "Evaluation"
            '
            'txtDescription
            '
            Me.txtDescription.AcceptsReturn = True
            Me.txtDescription.BackColor = System.Drawing.SystemColors.Control
            Me.txtDescription.Location = New System.Drawing.Point(114, 57)
            Me.txtDescription.Multiline = True
            Me.txtDescription.Name = "txtDescription"
            Me.txtDescription.ReadOnly = True
            Me.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtDescription.Size = New System.Drawing.Size(383, 43)
            Me.txtDescription.TabIndex = 5
            '
            'txtExpiresOn
            '
            Me.txtExpiresOn.Location = New System.Drawing.Point(114, 132)
            Me.txtExpiresOn.Name = "txtExpiresOn"
            Me.txtExpiresOn.ReadOnly = True
            Me.txtExpiresOn.Size = New System.Drawing.Size(383, 21)
            Me.txtExpiresOn.TabIndex = 9
            '
            'lblExpiresOn
            '
            Me.lblExpiresOn.AutoSize = True
            Me.lblExpiresOn.Location = New System.Drawing.Point(7, 135)
            Me.lblExpiresOn.Name = "lblExpiresOn"
            Me.lblExpiresOn.Size = New System.Drawing.Size(63, 13)
            Me.lblExpiresOn.TabIndex = 8
            Me.lblExpiresOn.Text = "Expires On:"
            '
            'txtRemainingDays
            '
            Me.txtRemainingDays.Location = New System.Drawing.Point(112, 210)
            Me.txtRemainingDays.Name = "txtRemainingDays"
            Me.txtRemainingDays.ReadOnly = True
            Me.txtRemainingDays.Size = New System.Drawing.Size(383, 21)
            Me.txtRemainingDays.TabIndex = 14
            Me.txtRemainingDays.Visible = False
            '
            'lblRemainingDays
            '
            Me.lblRemainingDays.AutoSize = True
            Me.lblRemainingDays.Location = New System.Drawing.Point(7, 213)
            Me.lblRemainingDays.Name = "lblRemainingDays"
            Me.lblRemainingDays.Size = New System.Drawing.Size(87, 13)
            Me.lblRemainingDays.TabIndex = 13
            Me.lblRemainingDays.Text = "Remaining Days:"
            Me.lblRemainingDays.Visible = False
            '
            'txtValidTo
            '
            Me.txtValidTo.Location = New System.Drawing.Point(112, 182)
            Me.txtValidTo.Name = "txtValidTo"
            Me.txtValidTo.ReadOnly = True
            Me.txtValidTo.Size = New System.Drawing.Size(383, 21)
            Me.txtValidTo.TabIndex = 12
            Me.txtValidTo.Visible = False
            '
            'lblValidTo
            '
            Me.lblValidTo.AutoSize = True
            Me.lblValidTo.Location = New System.Drawing.Point(7, 182)
            Me.lblValidTo.Name = "lblValidTo"
            Me.lblValidTo.Size = New System.Drawing.Size(48, 13)
            Me.lblValidTo.TabIndex = 11
            Me.lblValidTo.Text = "Valid To:"
            Me.lblValidTo.Visible = False
            '
            'txtValidFrom
            '
            Me.txtValidFrom.Location = New System.Drawing.Point(114, 155)
            Me.txtValidFrom.Name = "txtValidFrom"
            Me.txtValidFrom.ReadOnly = True
            Me.txtValidFrom.Size = New System.Drawing.Size(383, 21)
            Me.txtValidFrom.TabIndex = 11
            Me.txtValidFrom.Visible = False
            '
            'lblValidFrom
            '
            Me.lblValidFrom.AutoSize = True
            Me.lblValidFrom.Location = New System.Drawing.Point(7, 155)
            Me.lblValidFrom.Name = "lblValidFrom"
            Me.lblValidFrom.Size = New System.Drawing.Size(60, 13)
            Me.lblValidFrom.TabIndex = 10
            Me.lblValidFrom.Text = "Valid From:"
            Me.lblValidFrom.Visible = False
            '
            'rdoNo
            '
            Me.rdoNo.AutoSize = True
            Me.rdoNo.Enabled = False
            Me.rdoNo.Location = New System.Drawing.Point(162, 126)
            Me.rdoNo.Name = "rdoNo"
            Me.rdoNo.Size = New System.Drawing.Size(38, 17)
            Me.rdoNo.TabIndex = 19
            Me.rdoNo.TabStop = True
            Me.rdoNo.Text = "No"
            Me.rdoNo.UseVisualStyleBackColor = True
            Me.rdoNo.Visible = False
            '
            'rdoYes
            '
            Me.rdoYes.AutoSize = True
            Me.rdoYes.Enabled = False
            Me.rdoYes.Location = New System.Drawing.Point(112, 126)
            Me.rdoYes.Name = "rdoYes"
            Me.rdoYes.Size = New System.Drawing.Size(42, 17)
            Me.rdoYes.TabIndex = 18
            Me.rdoYes.TabStop = True
            Me.rdoYes.Text = "Yes"
            Me.rdoYes.UseVisualStyleBackColor = True
            Me.rdoYes.Visible = False
            '
            'lblSubscriptionOrMaintenance
            '
            Me.lblSubscriptionOrMaintenance.AutoSize = True
            Me.lblSubscriptionOrMaintenance.Location = New System.Drawing.Point(7, 97)
            Me.lblSubscriptionOrMaintenance.Name = "lblSubscriptionOrMaintenance"
            Me.lblSubscriptionOrMaintenance.Size = New System.Drawing.Size(105, 13)
            Me.lblSubscriptionOrMaintenance.TabIndex = 6
            Me.lblSubscriptionOrMaintenance.Text = "License &Status:"
            '
            'lblDescription
            '
            Me.lblDescription.AutoSize = True
            Me.lblDescription.Location = New System.Drawing.Point(7, 60)
            Me.lblDescription.Name = "lblDescription"
            Me.lblDescription.Size = New System.Drawing.Size(102, 13)
            Me.lblDescription.TabIndex = 4
            Me.lblDescription.Text = "Product &Description:"
            '
            'txtLicenseType
            '
            Me.txtLicenseType.Location = New System.Drawing.Point(114, 30)
            Me.txtLicenseType.Name = "txtLicenseType"
            Me.txtLicenseType.ReadOnly = True
            Me.txtLicenseType.Size = New System.Drawing.Size(383, 21)
            Me.txtLicenseType.TabIndex = 3
            '
            'lblLicenseType
            '
            Me.lblLicenseType.AutoSize = True
            Me.lblLicenseType.Location = New System.Drawing.Point(7, 33)
            Me.lblLicenseType.Name = "lblLicenseType"
            Me.lblLicenseType.Size = New System.Drawing.Size(73, 13)
            Me.lblLicenseType.TabIndex = 2
            Me.lblLicenseType.Text = "License &Type:"
            '
            'txtLicensedto
            '
            Me.txtLicensedto.Location = New System.Drawing.Point(114, 3)
            Me.txtLicensedto.Name = "txtLicensedto"
            Me.txtLicensedto.ReadOnly = True
            Me.txtLicensedto.Size = New System.Drawing.Size(383, 21)
            Me.txtLicensedto.TabIndex = 1
            '
            'lblLicensedto
            '
            Me.lblLicensedto.AutoSize = True
            Me.lblLicensedto.Location = New System.Drawing.Point(7, 6)
            Me.lblLicensedto.Name = "lblLicensedto"
            Me.lblLicensedto.Size = New System.Drawing.Size(67, 13)
            Me.lblLicensedto.TabIndex = 0
            Me.lblLicensedto.Text = "Licensed to:"
            '
            'PnlNFRConsultingLicenseDetails
            '
            Me.PnlNFRConsultingLicenseDetails.AutoScroll = True
            Me.PnlNFRConsultingLicenseDetails.Controls.Add(Me.PnlNFRValidDetails)
            Me.PnlNFRConsultingLicenseDetails.Controls.Add(Me.lblNFRCLicenseto)
            Me.PnlNFRConsultingLicenseDetails.Controls.Add(Me.txtNFRCLicenseto)
            Me.PnlNFRConsultingLicenseDetails.Controls.Add(Me.lblNFRCLicenseType)
            Me.PnlNFRConsultingLicenseDetails.Controls.Add(Me.txtNFRCLicenseType)
            Me.PnlNFRConsultingLicenseDetails.Controls.Add(Me.txtNFRCExpiresOn)
            Me.PnlNFRConsultingLicenseDetails.Controls.Add(Me.lblNFRCExpiresOn)
            Me.PnlNFRConsultingLicenseDetails.Controls.Add(Me.txtNFRCDescription)
            Me.PnlNFRConsultingLicenseDetails.Controls.Add(Me.lblNFRCDescription)
            Me.PnlNFRConsultingLicenseDetails.Dock = System.Windows.Forms.DockStyle.Fill
            Me.PnlNFRConsultingLicenseDetails.Location = New System.Drawing.Point(3, 3)
            Me.PnlNFRConsultingLicenseDetails.Name = "PnlNFRConsultingLicenseDetails"
            Me.PnlNFRConsultingLicenseDetails.Size = New System.Drawing.Size(513, 144)
            Me.PnlNFRConsultingLicenseDetails.TabIndex = 18
            '
            'PnlNFRValidDetails
            '
            Me.PnlNFRValidDetails.Controls.Add(Me.lblNFRCRemainingDays)
            Me.PnlNFRValidDetails.Controls.Add(Me.txtNFRCRemainingDays)
            Me.PnlNFRValidDetails.Controls.Add(Me.lblNFRCValidTo)
            Me.PnlNFRValidDetails.Controls.Add(Me.txtNFRCValidTo)
            Me.PnlNFRValidDetails.Controls.Add(Me.lblNFRCValidFrom)
            Me.PnlNFRValidDetails.Controls.Add(Me.txtNFRCValidFrom)
            Me.PnlNFRValidDetails.Location = New System.Drawing.Point(7, 102)
            Me.PnlNFRValidDetails.Name = "PnlNFRValidDetails"
            Me.PnlNFRValidDetails.Size = New System.Drawing.Size(488, 91)
            Me.PnlNFRValidDetails.TabIndex = 14
            '
            'lblNFRCRemainingDays
            '
            Me.lblNFRCRemainingDays.AutoSize = True
            Me.lblNFRCRemainingDays.Location = New System.Drawing.Point(1, 63)
            Me.lblNFRCRemainingDays.Name = "lblNFRCRemainingDays"
            Me.lblNFRCRemainingDays.Size = New System.Drawing.Size(87, 13)
            Me.lblNFRCRemainingDays.TabIndex = 10
            Me.lblNFRCRemainingDays.Text = "Remaining Days:"
            '
            'txtNFRCRemainingDays
            '
            Me.txtNFRCRemainingDays.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtNFRCRemainingDays.Location = New System.Drawing.Point(104, 63)
            Me.txtNFRCRemainingDays.Name = "txtNFRCRemainingDays"
            Me.txtNFRCRemainingDays.ReadOnly = True
            Me.txtNFRCRemainingDays.Size = New System.Drawing.Size(85, 14)
            Me.txtNFRCRemainingDays.TabIndex = 11
            '
            'lblNFRCValidTo
            '
            Me.lblNFRCValidTo.AutoSize = True
            Me.lblNFRCValidTo.Location = New System.Drawing.Point(1, 33)
            Me.lblNFRCValidTo.Name = "lblNFRCValidTo"
            Me.lblNFRCValidTo.Size = New System.Drawing.Size(48, 13)
            Me.lblNFRCValidTo.TabIndex = 8
            Me.lblNFRCValidTo.Text = "Valid To:"
            '
            'txtNFRCValidTo
            '
            Me.txtNFRCValidTo.Location = New System.Drawing.Point(104, 31)
            Me.txtNFRCValidTo.Name = "txtNFRCValidTo"
            Me.txtNFRCValidTo.ReadOnly = True
            Me.txtNFRCValidTo.Size = New System.Drawing.Size(383, 21)
            Me.txtNFRCValidTo.TabIndex = 9
            '
            'lblNFRCValidFrom
            '
            Me.lblNFRCValidFrom.AutoSize = True
            Me.lblNFRCValidFrom.Location = New System.Drawing.Point(1, 7)
            Me.lblNFRCValidFrom.Name = "lblNFRCValidFrom"
            Me.lblNFRCValidFrom.Size = New System.Drawing.Size(60, 13)
            Me.lblNFRCValidFrom.TabIndex = 6
            Me.lblNFRCValidFrom.Text = "Valid From:"
            '
            'txtNFRCValidFrom
            '
            Me.txtNFRCValidFrom.Location = New System.Drawing.Point(104, 4)
            Me.txtNFRCValidFrom.Name = "txtNFRCValidFrom"
            Me.txtNFRCValidFrom.ReadOnly = True
            Me.txtNFRCValidFrom.Size = New System.Drawing.Size(383, 21)
            Me.txtNFRCValidFrom.TabIndex = 7
            '
            'lblNFRCLicenseto
            '
            Me.lblNFRCLicenseto.AutoSize = True
            Me.lblNFRCLicenseto.Location = New System.Drawing.Point(7, 6)
            Me.lblNFRCLicenseto.Name = "lblNFRCLicenseto"
            Me.lblNFRCLicenseto.Size = New System.Drawing.Size(67, 13)
            Me.lblNFRCLicenseto.TabIndex = 0
            Me.lblNFRCLicenseto.Text = "Licensed to:"
            '
            'txtNFRCLicenseto
            '
            Me.txtNFRCLicenseto.Location = New System.Drawing.Point(112, 3)
            Me.txtNFRCLicenseto.Name = "txtNFRCLicenseto"
            Me.txtNFRCLicenseto.ReadOnly = True
            Me.txtNFRCLicenseto.Size = New System.Drawing.Size(383, 21)
            Me.txtNFRCLicenseto.TabIndex = 1
            '
            'lblNFRCLicenseType
            '
            Me.lblNFRCLicenseType.AutoSize = True
            Me.lblNFRCLicenseType.Location = New System.Drawing.Point(7, 33)
            Me.lblNFRCLicenseType.Name = "lblNFRCLicenseType"
            Me.lblNFRCLicenseType.Size = New System.Drawing.Size(73, 13)
            Me.lblNFRCLicenseType.TabIndex = 2
            Me.lblNFRCLicenseType.Text = "License &Type:"
            '
            'txtNFRCLicenseType
            '
            Me.txtNFRCLicenseType.Location = New System.Drawing.Point(112, 30)
            Me.txtNFRCLicenseType.Name = "txtNFRCLicenseType"
            Me.txtNFRCLicenseType.ReadOnly = True
            Me.txtNFRCLicenseType.Size = New System.Drawing.Size(383, 21)
            Me.txtNFRCLicenseType.TabIndex = 3
            '
            'txtNFRCExpiresOn
            '
            Me.txtNFRCExpiresOn.Location = New System.Drawing.Point(112, 98)
            Me.txtNFRCExpiresOn.Multiline = True
            Me.txtNFRCExpiresOn.Name = "txtNFRCExpiresOn"
            Me.txtNFRCExpiresOn.ReadOnly = True
            Me.txtNFRCExpiresOn.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtNFRCExpiresOn.Size = New System.Drawing.Size(383, 29)
            Me.txtNFRCExpiresOn.TabIndex = 3
            Me.txtNFRCExpiresOn.Visible = False
            '
            'lblNFRCExpiresOn
            '
            Me.lblNFRCExpiresOn.AutoSize = True
            Me.lblNFRCExpiresOn.Location = New System.Drawing.Point(10, 101)
            Me.lblNFRCExpiresOn.Name = "lblNFRCExpiresOn"
            Me.lblNFRCExpiresOn.Size = New System.Drawing.Size(63, 13)
            Me.lblNFRCExpiresOn.TabIndex = 2
            Me.lblNFRCExpiresOn.Text = "Expires On:"
            Me.lblNFRCExpiresOn.Visible = False
            '
            'txtNFRCDescription
            '
            Me.txtNFRCDescription.AcceptsReturn = True
            Me.txtNFRCDescription.BackColor = System.Drawing.SystemColors.Control
            Me.txtNFRCDescription.Location = New System.Drawing.Point(112, 55)
            Me.txtNFRCDescription.Multiline = True
            Me.txtNFRCDescription.Name = "txtNFRCDescription"
            Me.txtNFRCDescription.ReadOnly = True
            Me.txtNFRCDescription.Size = New System.Drawing.Size(383, 43)
            Me.txtNFRCDescription.TabIndex = 5
            '
            'lblNFRCDescription
            '
            Me.lblNFRCDescription.AutoSize = True
            Me.lblNFRCDescription.Location = New System.Drawing.Point(7, 58)
            Me.lblNFRCDescription.Name = "lblNFRCDescription"
            Me.lblNFRCDescription.Size = New System.Drawing.Size(102, 13)
            Me.lblNFRCDescription.TabIndex = 4
            Me.lblNFRCDescription.Text = "Product &Description:"
            '
            'pnlEvaluation
            '
            Me.pnlEvaluation.AutoScroll = True
            Me.pnlEvaluation.Controls.Add(Me.txtEvalDescription)
            Me.pnlEvaluation.Controls.Add(Me.txtCurrentDay)
            Me.pnlEvaluation.Controls.Add(Me.lblCurrentDay)
            Me.pnlEvaluation.Controls.Add(Me.txtEvalDuration)
            Me.pnlEvaluation.Controls.Add(Me.lblEvalDuration)
            Me.pnlEvaluation.Controls.Add(Me.txtEvalRemainingDays)
            Me.pnlEvaluation.Controls.Add(Me.lblEvalRemainingDays)
            Me.pnlEvaluation.Controls.Add(Me.lblEvalDescription)
            Me.pnlEvaluation.Controls.Add(Me.txtEvalLicenseType)
            Me.pnlEvaluation.Controls.Add(Me.lblEvalLicenseType)
            Me.pnlEvaluation.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pnlEvaluation.Location = New System.Drawing.Point(3, 3)
            Me.pnlEvaluation.Name = "pnlEvaluation"
            Me.pnlEvaluation.Size = New System.Drawing.Size(513, 144)
            Me.pnlEvaluation.TabIndex = 22
            '
            'txtEvalDescription
            '
            Me.txtEvalDescription.AcceptsReturn = True
            Me.txtEvalDescription.BackColor = System.Drawing.SystemColors.Control
            Me.txtEvalDescription.Location = New System.Drawing.Point(114, 30)
            Me.txtEvalDescription.Multiline = True
            Me.txtEvalDescription.Name = "txtEvalDescription"
            Me.txtEvalDescription.ReadOnly = True
            Me.txtEvalDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtEvalDescription.Size = New System.Drawing.Size(383, 43)
            Me.txtEvalDescription.TabIndex = 3
            '
            'txtCurrentDay
            '
            Me.txtCurrentDay.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtCurrentDay.Location = New System.Drawing.Point(114, 87)
            Me.txtCurrentDay.Name = "txtCurrentDay"
            Me.txtCurrentDay.ReadOnly = True
            Me.txtCurrentDay.Size = New System.Drawing.Size(85, 14)
            Me.txtCurrentDay.TabIndex = 5
            '
            'lblCurrentDay
            '
            Me.lblCurrentDay.AutoSize = True
            Me.lblCurrentDay.Location = New System.Drawing.Point(7, 87)
            Me.lblCurrentDay.Name = "lblCurrentDay"
            Me.lblCurrentDay.Size = New System.Drawing.Size(84, 13)
            Me.lblCurrentDay.TabIndex = 4
            Me.lblCurrentDay.Text = "Current Day:"
            '
            'txtEvalDuration
            '
            Me.txtEvalDuration.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtEvalDuration.Location = New System.Drawing.Point(114, 81)
            Me.txtEvalDuration.Name = "txtEvalDuration"
            Me.txtEvalDuration.ReadOnly = True
            Me.txtEvalDuration.Size = New System.Drawing.Size(85, 14)
            Me.txtEvalDuration.TabIndex = 16
            Me.txtEvalDuration.Visible = False
            '
            'lblEvalDuration
            '
            Me.lblEvalDuration.AutoSize = True
            Me.lblEvalDuration.Location = New System.Drawing.Point(8, 79)
            Me.lblEvalDuration.Name = "lblEvalDuration"
            Me.lblEvalDuration.Size = New System.Drawing.Size(52, 13)
            Me.lblEvalDuration.TabIndex = 15
            Me.lblEvalDuration.Text = "Duration:"
            Me.lblEvalDuration.Visible = False
            '
            'txtEvalRemainingDays
            '
            Me.txtEvalRemainingDays.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtEvalRemainingDays.Location = New System.Drawing.Point(114, 110)
            Me.txtEvalRemainingDays.Name = "txtEvalRemainingDays"
            Me.txtEvalRemainingDays.ReadOnly = True
            Me.txtEvalRemainingDays.Size = New System.Drawing.Size(85, 14)
            Me.txtEvalRemainingDays.TabIndex = 7
            '
            'lblEvalRemainingDays
            '
            Me.lblEvalRemainingDays.AutoSize = True
            Me.lblEvalRemainingDays.Location = New System.Drawing.Point(8, 109)
            Me.lblEvalRemainingDays.Name = "lblEvalRemainingDays"
            Me.lblEvalRemainingDays.Size = New System.Drawing.Size(87, 13)
            Me.lblEvalRemainingDays.TabIndex = 6
            Me.lblEvalRemainingDays.Text = "Remaining Days:"
            '
            'lblEvalDescription
            '
            Me.lblEvalDescription.AutoSize = True
            Me.lblEvalDescription.Location = New System.Drawing.Point(8, 33)
            Me.lblEvalDescription.Name = "lblEvalDescription"
            Me.lblEvalDescription.Size = New System.Drawing.Size(102, 13)
            Me.lblEvalDescription.TabIndex = 2
            Me.lblEvalDescription.Text = "Product &Description:"
            '
            'txtEvalLicenseType
            '
            Me.txtEvalLicenseType.Location = New System.Drawing.Point(114, 4)
            Me.txtEvalLicenseType.Name = "txtEvalLicenseType"
            Me.txtEvalLicenseType.ReadOnly = True
            Me.txtEvalLicenseType.Size = New System.Drawing.Size(383, 21)
            Me.txtEvalLicenseType.TabIndex = 1
            '
            'lblEvalLicenseType
            '
            Me.lblEvalLicenseType.AutoSize = True
            Me.lblEvalLicenseType.Location = New System.Drawing.Point(8, 7)
            Me.lblEvalLicenseType.Name = "lblEvalLicenseType"
            Me.lblEvalLicenseType.Size = New System.Drawing.Size(73, 13)
            Me.lblEvalLicenseType.TabIndex = 0
            Me.lblEvalLicenseType.Text = "License &Type:"
            '
            'TabPage2
            '
            Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
            Me.TabPage2.ForeColor = System.Drawing.SystemColors.WindowText
            Me.TabPage2.Location = New System.Drawing.Point(4, 22)
            Me.TabPage2.Name = "TabPage2"
            Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
            Me.TabPage2.Size = New System.Drawing.Size(519, 150)
            Me.TabPage2.TabIndex = 1
            Me.TabPage2.Text = "TabPage2"
            '
            'pnlModules
            '
            Me.pnlModules.Controls.Add(Me.tabModules)
            Me.pnlModules.Location = New System.Drawing.Point(7, 225)
            Me.pnlModules.Name = "pnlModules"
            Me.pnlModules.Size = New System.Drawing.Size(536, 185)
            Me.pnlModules.TabIndex = 13
            '
            'pnlNonModules
            '
            Me.pnlNonModules.Controls.Add(Me.grpSingle)
            Me.pnlNonModules.Location = New System.Drawing.Point(7, 225)
            Me.pnlNonModules.Name = "pnlNonModules"
            Me.pnlNonModules.Size = New System.Drawing.Size(536, 185)
            Me.pnlNonModules.TabIndex = 14
            '
            'grpSingle
            '
            Me.grpSingle.Controls.Add(Me.PnlSingleNFRConsultingLicenseDetails)
            Me.grpSingle.Controls.Add(Me.PnlSingleLicenseDetails)
            Me.grpSingle.Controls.Add(Me.pnlSingleEvaluation)
            Me.grpSingle.Controls.Add(Me.pnlSingleExpiration)
            Me.grpSingle.Location = New System.Drawing.Point(3, 0)
            Me.grpSingle.Name = "grpSingle"
            Me.grpSingle.Size = New System.Drawing.Size(520, 185)
            Me.grpSingle.TabIndex = 1
            Me.grpSingle.TabStop = False
            '
            'PnlSingleLicenseDetails
            '
            Me.PnlSingleLicenseDetails.AutoScroll = True
            Me.PnlSingleLicenseDetails.Controls.Add(Me.txtSingleMaintanenceStatus)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.lblSingleMaintanenceStatus)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.txtSingleDescription)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.txtSingleExpiresOn)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.lblSingleExpiresOn)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.txtSingleRemainingDays)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.lblSingleRemainingDays)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.txtSingleValidTo)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.lblSingleValidTo)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.txtSingleValidFrom)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.lblSingleValidFrom)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.rdoSingleNO)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.rdoSingleYes)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.lblSingleSubscriptionOrMaintenance)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.lblSingleDescription)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.txtSingleLicenseType)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.lblSingleLicenseType)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.txtSingleLicensedto)
            Me.PnlSingleLicenseDetails.Controls.Add(Me.lblSingleLicensedto)
            Me.PnlSingleLicenseDetails.Dock = System.Windows.Forms.DockStyle.Fill
            Me.PnlSingleLicenseDetails.Location = New System.Drawing.Point(3, 17)
            Me.PnlSingleLicenseDetails.Name = "PnlSingleLicenseDetails"
            Me.PnlSingleLicenseDetails.Size = New System.Drawing.Size(514, 165)
            Me.PnlSingleLicenseDetails.TabIndex = 0
            '
            'txtSingleMaintanenceStatus
            '
            Me.txtSingleMaintanenceStatus.BackColor = System.Drawing.SystemColors.Control
            Me.txtSingleMaintanenceStatus.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtSingleMaintanenceStatus.Location = New System.Drawing.Point(114, 109)
            Me.txtSingleMaintanenceStatus.Name = "txtSingleMaintanenceStatus"
            Me.txtSingleMaintanenceStatus.ReadOnly = True
            Me.txtSingleMaintanenceStatus.Size = New System.Drawing.Size(100, 14)
            Me.txtSingleMaintanenceStatus.TabIndex = 7
            Me.txtSingleMaintanenceStatus.Text = "Evaluation"
            '
            'lblSingleMaintanenceStatus
            '
            Me.lblSingleMaintanenceStatus.AutoSize = True
            Me.lblSingleMaintanenceStatus.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblSingleMaintanenceStatus.ForeColor = System.Drawing.Color.Black
            Me.lblSingleMaintanenceStatus.Location = New System.Drawing.Point(107, 109)
            Me.lblSingleMaintanenceStatus.Name = "lblSingleMaintanenceStatus"
            Me.lblSingleMaintanenceStatus.Size = New System.Drawing.Size(57, 13)
            Me.lblSingleMaintanenceStatus.TabIndex = 7
            Me.lblSingleMaintanenceStatus.Text = "Evaluation"
            Me.lblSingleMaintanenceStatus.Visible = False
            '
            'txtSingleDescription
            '
            Me.txtSingleDescription.BackColor = System.Drawing.SystemColors.Control
            Me.txtSingleDescription.Location = New System.Drawing.Point(114, 57)
            Me.txtSingleDescription.Multiline = True
            Me.txtSingleDescription.Name = "txtSingleDescription"
            Me.txtSingleDescription.ReadOnly = True
            Me.txtSingleDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtSingleDescription.Size = New System.Drawing.Size(383, 43)
            Me.txtSingleDescription.TabIndex = 5
            '
            'txtSingleExpiresOn
            '
            Me.txtSingleExpiresOn.Location = New System.Drawing.Point(114, 132)
            Me.txtSingleExpiresOn.Name = "txtSingleExpiresOn"
            Me.txtSingleExpiresOn.ReadOnly = True
            Me.txtSingleExpiresOn.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleExpiresOn.TabIndex = 9
            '
            'lblSingleExpiresOn
            '
            Me.lblSingleExpiresOn.AutoSize = True
            Me.lblSingleExpiresOn.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleExpiresOn.Location = New System.Drawing.Point(7, 135)
            Me.lblSingleExpiresOn.Name = "lblSingleExpiresOn"
            Me.lblSingleExpiresOn.Size = New System.Drawing.Size(63, 13)
            Me.lblSingleExpiresOn.TabIndex = 8
            Me.lblSingleExpiresOn.Text = "Expires On:"
            '
            'txtSingleRemainingDays
            '
            Me.txtSingleRemainingDays.Location = New System.Drawing.Point(112, 210)
            Me.txtSingleRemainingDays.Name = "txtSingleRemainingDays"
            Me.txtSingleRemainingDays.ReadOnly = True
            Me.txtSingleRemainingDays.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleRemainingDays.TabIndex = 13
            Me.txtSingleRemainingDays.Visible = False
            '
            'lblSingleRemainingDays
            '
            Me.lblSingleRemainingDays.AutoSize = True
            Me.lblSingleRemainingDays.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleRemainingDays.Location = New System.Drawing.Point(7, 213)
            Me.lblSingleRemainingDays.Name = "lblSingleRemainingDays"
            Me.lblSingleRemainingDays.Size = New System.Drawing.Size(87, 13)
            Me.lblSingleRemainingDays.TabIndex = 12
            Me.lblSingleRemainingDays.Text = "Remaining Days:"
            Me.lblSingleRemainingDays.Visible = False
            '
            'txtSingleValidTo
            '
            Me.txtSingleValidTo.Location = New System.Drawing.Point(112, 182)
            Me.txtSingleValidTo.Name = "txtSingleValidTo"
            Me.txtSingleValidTo.ReadOnly = True
            Me.txtSingleValidTo.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleValidTo.TabIndex = 11
            Me.txtSingleValidTo.Visible = False
            '
            'lblSingleValidTo
            '
            Me.lblSingleValidTo.AutoSize = True
            Me.lblSingleValidTo.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleValidTo.Location = New System.Drawing.Point(7, 182)
            Me.lblSingleValidTo.Name = "lblSingleValidTo"
            Me.lblSingleValidTo.Size = New System.Drawing.Size(48, 13)
            Me.lblSingleValidTo.TabIndex = 10
            Me.lblSingleValidTo.Text = "Valid To:"
            Me.lblSingleValidTo.Visible = False
            '
            'txtSingleValidFrom
            '
            Me.txtSingleValidFrom.Location = New System.Drawing.Point(112, 155)
            Me.txtSingleValidFrom.Name = "txtSingleValidFrom"
            Me.txtSingleValidFrom.ReadOnly = True
            Me.txtSingleValidFrom.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleValidFrom.TabIndex = 10
            Me.txtSingleValidFrom.Visible = False
            '
            'lblSingleValidFrom
            '
            Me.lblSingleValidFrom.AutoSize = True
            Me.lblSingleValidFrom.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleValidFrom.Location = New System.Drawing.Point(7, 155)
            Me.lblSingleValidFrom.Name = "lblSingleValidFrom"
            Me.lblSingleValidFrom.Size = New System.Drawing.Size(60, 13)
            Me.lblSingleValidFrom.TabIndex = 9
            Me.lblSingleValidFrom.Text = "Valid From:"
            Me.lblSingleValidFrom.Visible = False
            '
            'rdoSingleNO
            '
            Me.rdoSingleNO.AutoSize = True
            Me.rdoSingleNO.Enabled = False
            Me.rdoSingleNO.Location = New System.Drawing.Point(162, 126)
            Me.rdoSingleNO.Name = "rdoSingleNO"
            Me.rdoSingleNO.Size = New System.Drawing.Size(38, 17)
            Me.rdoSingleNO.TabIndex = 18
            Me.rdoSingleNO.TabStop = True
            Me.rdoSingleNO.Text = "No"
            Me.rdoSingleNO.UseVisualStyleBackColor = True
            Me.rdoSingleNO.Visible = False
            '
            'rdoSingleYes
            '
            Me.rdoSingleYes.AutoSize = True
            Me.rdoSingleYes.Enabled = False
            Me.rdoSingleYes.ForeColor = System.Drawing.SystemColors.WindowText
            Me.rdoSingleYes.Location = New System.Drawing.Point(112, 126)
            Me.rdoSingleYes.Name = "rdoSingleYes"
            Me.rdoSingleYes.Size = New System.Drawing.Size(42, 17)
            Me.rdoSingleYes.TabIndex = 15
            Me.rdoSingleYes.TabStop = True
            Me.rdoSingleYes.Text = "Yes"
            Me.rdoSingleYes.UseVisualStyleBackColor = True
            Me.rdoSingleYes.Visible = False
            '
            'lblSingleSubscriptionOrMaintenance
            '
            Me.lblSingleSubscriptionOrMaintenance.AutoSize = True
            Me.lblSingleSubscriptionOrMaintenance.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleSubscriptionOrMaintenance.Location = New System.Drawing.Point(7, 97)
            Me.lblSingleSubscriptionOrMaintenance.Name = "lblSingleSubscriptionOrMaintenance"
            Me.lblSingleSubscriptionOrMaintenance.Size = New System.Drawing.Size(105, 13)
            Me.lblSingleSubscriptionOrMaintenance.TabIndex = 6
            Me.lblSingleSubscriptionOrMaintenance.Text = "License &Status:"
            '
            'lblSingleDescription
            '
            Me.lblSingleDescription.AutoSize = True
            Me.lblSingleDescription.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleDescription.Location = New System.Drawing.Point(7, 60)
            Me.lblSingleDescription.Name = "lblSingleDescription"
            Me.lblSingleDescription.Size = New System.Drawing.Size(102, 13)
            Me.lblSingleDescription.TabIndex = 4
            Me.lblSingleDescription.Text = "Product &Description:"
            '
            'txtSingleLicenseType
            '
            Me.txtSingleLicenseType.BackColor = System.Drawing.SystemColors.Control
            Me.txtSingleLicenseType.Location = New System.Drawing.Point(114, 30)
            Me.txtSingleLicenseType.Name = "txtSingleLicenseType"
            Me.txtSingleLicenseType.ReadOnly = True
            Me.txtSingleLicenseType.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleLicenseType.TabIndex = 3
            '
            'lblSingleLicenseType
            '
            Me.lblSingleLicenseType.AutoSize = True
            Me.lblSingleLicenseType.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleLicenseType.Location = New System.Drawing.Point(7, 33)
            Me.lblSingleLicenseType.Name = "lblSingleLicenseType"
            Me.lblSingleLicenseType.Size = New System.Drawing.Size(73, 13)
            Me.lblSingleLicenseType.TabIndex = 2
            Me.lblSingleLicenseType.Text = "License &Type:"
            '
            'txtSingleLicensedto
            '
            Me.txtSingleLicensedto.Location = New System.Drawing.Point(114, 3)
            Me.txtSingleLicensedto.Name = "txtSingleLicensedto"
            Me.txtSingleLicensedto.ReadOnly = True
            Me.txtSingleLicensedto.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleLicensedto.TabIndex = 1
            '
            'lblSingleLicensedto
            '
            Me.lblSingleLicensedto.AutoSize = True
            Me.lblSingleLicensedto.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleLicensedto.Location = New System.Drawing.Point(7, 6)
            Me.lblSingleLicensedto.Name = "lblSingleLicensedto"
            Me.lblSingleLicensedto.Size = New System.Drawing.Size(67, 13)
            Me.lblSingleLicensedto.TabIndex = 0
            Me.lblSingleLicensedto.Text = "Licensed to:"
            '
            'pnlSingleEvaluation
            '
            Me.pnlSingleEvaluation.AutoScroll = True
            Me.pnlSingleEvaluation.Controls.Add(Me.txtSingleEvalDescription)
            Me.pnlSingleEvaluation.Controls.Add(Me.txtSingleCurrentDay)
            Me.pnlSingleEvaluation.Controls.Add(Me.lblSingleCurrentDay)
            Me.pnlSingleEvaluation.Controls.Add(Me.txtSingleEvalDuration)
            Me.pnlSingleEvaluation.Controls.Add(Me.lblSingleEvalDuration)
            Me.pnlSingleEvaluation.Controls.Add(Me.txtSingleEvalRemainingDays)
            Me.pnlSingleEvaluation.Controls.Add(Me.lblSingleEvalRemainingDays)
            Me.pnlSingleEvaluation.Controls.Add(Me.lblSingleEvalDescription)
            Me.pnlSingleEvaluation.Controls.Add(Me.txtSingleEvalLicenseType)
            Me.pnlSingleEvaluation.Controls.Add(Me.lblSingleEvalLicenseType)
            Me.pnlSingleEvaluation.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pnlSingleEvaluation.ForeColor = System.Drawing.SystemColors.WindowText
            Me.pnlSingleEvaluation.Location = New System.Drawing.Point(3, 17)
            Me.pnlSingleEvaluation.Name = "pnlSingleEvaluation"
            Me.pnlSingleEvaluation.Size = New System.Drawing.Size(514, 165)
            Me.pnlSingleEvaluation.TabIndex = 17
            '
            'txtSingleEvalDescription
            '
            Me.txtSingleEvalDescription.Location = New System.Drawing.Point(114, 30)
            Me.txtSingleEvalDescription.Multiline = True
            Me.txtSingleEvalDescription.Name = "txtSingleEvalDescription"
            Me.txtSingleEvalDescription.ReadOnly = True
            Me.txtSingleEvalDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtSingleEvalDescription.Size = New System.Drawing.Size(383, 43)
            Me.txtSingleEvalDescription.TabIndex = 3
            '
            'txtSingleCurrentDay
            '
            Me.txtSingleCurrentDay.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtSingleCurrentDay.Location = New System.Drawing.Point(114, 87)
            Me.txtSingleCurrentDay.Name = "txtSingleCurrentDay"
            Me.txtSingleCurrentDay.ReadOnly = True
            Me.txtSingleCurrentDay.Size = New System.Drawing.Size(85, 14)
            Me.txtSingleCurrentDay.TabIndex = 5
            '
            'lblSingleCurrentDay
            '
            Me.lblSingleCurrentDay.AutoSize = True
            Me.lblSingleCurrentDay.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleCurrentDay.Location = New System.Drawing.Point(7, 87)
            Me.lblSingleCurrentDay.Name = "lblSingleCurrentDay"
            Me.lblSingleCurrentDay.Size = New System.Drawing.Size(84, 13)
            Me.lblSingleCurrentDay.TabIndex = 4
            Me.lblSingleCurrentDay.Text = "Current Day:"
            '
            'txtSingleEvalDuration
            '
            Me.txtSingleEvalDuration.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtSingleEvalDuration.Location = New System.Drawing.Point(107, 85)
            Me.txtSingleEvalDuration.Name = "txtSingleEvalDuration"
            Me.txtSingleEvalDuration.ReadOnly = True
            Me.txtSingleEvalDuration.Size = New System.Drawing.Size(85, 14)
            Me.txtSingleEvalDuration.TabIndex = 6
            Me.txtSingleEvalDuration.Visible = False
            '
            'lblSingleEvalDuration
            '
            Me.lblSingleEvalDuration.AutoSize = True
            Me.lblSingleEvalDuration.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleEvalDuration.Location = New System.Drawing.Point(8, 85)
            Me.lblSingleEvalDuration.Name = "lblSingleEvalDuration"
            Me.lblSingleEvalDuration.Size = New System.Drawing.Size(52, 13)
            Me.lblSingleEvalDuration.TabIndex = 5
            Me.lblSingleEvalDuration.Text = "Duration:"
            Me.lblSingleEvalDuration.Visible = False
            '
            'txtSingleEvalRemainingDays
            '
            Me.txtSingleEvalRemainingDays.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtSingleEvalRemainingDays.Location = New System.Drawing.Point(114, 110)
            Me.txtSingleEvalRemainingDays.Name = "txtSingleEvalRemainingDays"
            Me.txtSingleEvalRemainingDays.ReadOnly = True
            Me.txtSingleEvalRemainingDays.Size = New System.Drawing.Size(85, 14)
            Me.txtSingleEvalRemainingDays.TabIndex = 7
            '
            'lblSingleEvalRemainingDays
            '
            Me.lblSingleEvalRemainingDays.AutoSize = True
            Me.lblSingleEvalRemainingDays.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleEvalRemainingDays.Location = New System.Drawing.Point(8, 109)
            Me.lblSingleEvalRemainingDays.Name = "lblSingleEvalRemainingDays"
            Me.lblSingleEvalRemainingDays.Size = New System.Drawing.Size(87, 13)
            Me.lblSingleEvalRemainingDays.TabIndex = 6
            Me.lblSingleEvalRemainingDays.Text = "Remaining Days:"
            '
            'lblSingleEvalDescription
            '
            Me.lblSingleEvalDescription.AutoSize = True
            Me.lblSingleEvalDescription.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleEvalDescription.Location = New System.Drawing.Point(8, 33)
            Me.lblSingleEvalDescription.Name = "lblSingleEvalDescription"
            Me.lblSingleEvalDescription.Size = New System.Drawing.Size(102, 13)
            Me.lblSingleEvalDescription.TabIndex = 2
            Me.lblSingleEvalDescription.Text = "Product &Description:"
            '
            'txtSingleEvalLicenseType
            '
            Me.txtSingleEvalLicenseType.Location = New System.Drawing.Point(114, 4)
            Me.txtSingleEvalLicenseType.Name = "txtSingleEvalLicenseType"
            Me.txtSingleEvalLicenseType.ReadOnly = True
            Me.txtSingleEvalLicenseType.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleEvalLicenseType.TabIndex = 1
            '
            'lblSingleEvalLicenseType
            '
            Me.lblSingleEvalLicenseType.AutoSize = True
            Me.lblSingleEvalLicenseType.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleEvalLicenseType.Location = New System.Drawing.Point(8, 7)
            Me.lblSingleEvalLicenseType.Name = "lblSingleEvalLicenseType"
            Me.lblSingleEvalLicenseType.Size = New System.Drawing.Size(73, 13)
            Me.lblSingleEvalLicenseType.TabIndex = 0
            Me.lblSingleEvalLicenseType.Text = "License &Type:"
            '
            'pnlSingleExpiration
            '
            Me.pnlSingleExpiration.AutoScroll = True
            Me.pnlSingleExpiration.Controls.Add(Me.txtSingleLicenseInfo)
            Me.pnlSingleExpiration.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pnlSingleExpiration.ForeColor = System.Drawing.SystemColors.WindowText
            Me.pnlSingleExpiration.Location = New System.Drawing.Point(3, 17)
            Me.pnlSingleExpiration.Name = "pnlSingleExpiration"
            Me.pnlSingleExpiration.Size = New System.Drawing.Size(514, 165)
            Me.pnlSingleExpiration.TabIndex = 18
            '
            'txtSingleLicenseInfo
            '
            Me.txtSingleLicenseInfo.BackColor = System.Drawing.SystemColors.Control
            Me.txtSingleLicenseInfo.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtSingleLicenseInfo.Location = New System.Drawing.Point(3, 4)
            Me.txtSingleLicenseInfo.Name = "txtSingleLicenseInfo"
            Me.txtSingleLicenseInfo.ReadOnly = True
            Me.txtSingleLicenseInfo.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
            Me.txtSingleLicenseInfo.Size = New System.Drawing.Size(506, 142)
            Me.txtSingleLicenseInfo.TabIndex = 0
            Me.txtSingleLicenseInfo.Text = ""
            '
            'PnlSingleNFRConsultingLicenseDetails
            '
            Me.PnlSingleNFRConsultingLicenseDetails.AutoScroll = True
            Me.PnlSingleNFRConsultingLicenseDetails.Controls.Add(Me.PnlSingleNFRValidDetails)
            Me.PnlSingleNFRConsultingLicenseDetails.Controls.Add(Me.txtSingleNFRCDescription)
            Me.PnlSingleNFRConsultingLicenseDetails.Controls.Add(Me.txtSingleNFRCExpriesOn)
            Me.PnlSingleNFRConsultingLicenseDetails.Controls.Add(Me.txtSingleNFRCLicensedTo)
            Me.PnlSingleNFRConsultingLicenseDetails.Controls.Add(Me.txtSingleNFRCLicenseType)
            Me.PnlSingleNFRConsultingLicenseDetails.Controls.Add(Me.lblSingleNFRCDescription)
            Me.PnlSingleNFRConsultingLicenseDetails.Controls.Add(Me.lblSingleNFRCExpriesOn)
            Me.PnlSingleNFRConsultingLicenseDetails.Controls.Add(Me.lblSingleNFRCLicensedTo)
            Me.PnlSingleNFRConsultingLicenseDetails.Controls.Add(Me.lblSingleNFRCLicenseType)
            Me.PnlSingleNFRConsultingLicenseDetails.Dock = System.Windows.Forms.DockStyle.Fill
            Me.PnlSingleNFRConsultingLicenseDetails.Location = New System.Drawing.Point(3, 17)
            Me.PnlSingleNFRConsultingLicenseDetails.Name = "PnlSingleNFRConsultingLicenseDetails"
            Me.PnlSingleNFRConsultingLicenseDetails.Size = New System.Drawing.Size(514, 165)
            Me.PnlSingleNFRConsultingLicenseDetails.TabIndex = 17
            '
            'PnlSingleNFRValidDetails
            '
            Me.PnlSingleNFRValidDetails.Controls.Add(Me.txtSingleNFRCValidFrom)
            Me.PnlSingleNFRValidDetails.Controls.Add(Me.txtSingleNFRCRemainingDays)
            Me.PnlSingleNFRValidDetails.Controls.Add(Me.lblSingleNFRCRemainingDays)
            Me.PnlSingleNFRValidDetails.Controls.Add(Me.txtSingleNFRCValidTo)
            Me.PnlSingleNFRValidDetails.Controls.Add(Me.lblSingleNFRCValidTo)
            Me.PnlSingleNFRValidDetails.Controls.Add(Me.lblSingleNFRCValidFrom)
            Me.PnlSingleNFRValidDetails.Location = New System.Drawing.Point(7, 102)
            Me.PnlSingleNFRValidDetails.Name = "PnlSingleNFRValidDetails"
            Me.PnlSingleNFRValidDetails.Size = New System.Drawing.Size(488, 85)
            Me.PnlSingleNFRValidDetails.TabIndex = 14
            '
            'txtSingleNFRCValidFrom
            '
            Me.txtSingleNFRCValidFrom.Location = New System.Drawing.Point(104, 4)
            Me.txtSingleNFRCValidFrom.Name = "txtSingleNFRCValidFrom"
            Me.txtSingleNFRCValidFrom.ReadOnly = True
            Me.txtSingleNFRCValidFrom.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleNFRCValidFrom.TabIndex = 7
            '
            'txtSingleNFRCRemainingDays
            '
            Me.txtSingleNFRCRemainingDays.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtSingleNFRCRemainingDays.Location = New System.Drawing.Point(104, 63)
            Me.txtSingleNFRCRemainingDays.Name = "txtSingleNFRCRemainingDays"
            Me.txtSingleNFRCRemainingDays.ReadOnly = True
            Me.txtSingleNFRCRemainingDays.Size = New System.Drawing.Size(85, 14)
            Me.txtSingleNFRCRemainingDays.TabIndex = 11
            '
            'lblSingleNFRCRemainingDays
            '
            Me.lblSingleNFRCRemainingDays.AutoSize = True
            Me.lblSingleNFRCRemainingDays.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleNFRCRemainingDays.Location = New System.Drawing.Point(1, 63)
            Me.lblSingleNFRCRemainingDays.Name = "lblSingleNFRCRemainingDays"
            Me.lblSingleNFRCRemainingDays.Size = New System.Drawing.Size(87, 13)
            Me.lblSingleNFRCRemainingDays.TabIndex = 10
            Me.lblSingleNFRCRemainingDays.Text = "Remaining Days:"
            '
            'txtSingleNFRCValidTo
            '
            Me.txtSingleNFRCValidTo.Location = New System.Drawing.Point(104, 31)
            Me.txtSingleNFRCValidTo.Name = "txtSingleNFRCValidTo"
            Me.txtSingleNFRCValidTo.ReadOnly = True
            Me.txtSingleNFRCValidTo.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleNFRCValidTo.TabIndex = 9
            '
            'lblSingleNFRCValidTo
            '
            Me.lblSingleNFRCValidTo.AutoSize = True
            Me.lblSingleNFRCValidTo.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleNFRCValidTo.Location = New System.Drawing.Point(1, 33)
            Me.lblSingleNFRCValidTo.Name = "lblSingleNFRCValidTo"
            Me.lblSingleNFRCValidTo.Size = New System.Drawing.Size(48, 13)
            Me.lblSingleNFRCValidTo.TabIndex = 8
            Me.lblSingleNFRCValidTo.Text = "Valid To:"
            '
            'lblSingleNFRCValidFrom
            '
            Me.lblSingleNFRCValidFrom.AutoSize = True
            Me.lblSingleNFRCValidFrom.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleNFRCValidFrom.Location = New System.Drawing.Point(1, 7)
            Me.lblSingleNFRCValidFrom.Name = "lblSingleNFRCValidFrom"
            Me.lblSingleNFRCValidFrom.Size = New System.Drawing.Size(60, 13)
            Me.lblSingleNFRCValidFrom.TabIndex = 6
            Me.lblSingleNFRCValidFrom.Text = "Valid From:"
            '
            'txtSingleNFRCDescription
            '
            Me.txtSingleNFRCDescription.BackColor = System.Drawing.SystemColors.Control
            Me.txtSingleNFRCDescription.Location = New System.Drawing.Point(112, 55)
            Me.txtSingleNFRCDescription.Multiline = True
            Me.txtSingleNFRCDescription.Name = "txtSingleNFRCDescription"
            Me.txtSingleNFRCDescription.ReadOnly = True
            Me.txtSingleNFRCDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtSingleNFRCDescription.Size = New System.Drawing.Size(383, 43)
            Me.txtSingleNFRCDescription.TabIndex = 5
            '
            'txtSingleNFRCExpriesOn
            '
            Me.txtSingleNFRCExpriesOn.BackColor = System.Drawing.SystemColors.Control
            Me.txtSingleNFRCExpriesOn.Location = New System.Drawing.Point(112, 98)
            Me.txtSingleNFRCExpriesOn.Multiline = True
            Me.txtSingleNFRCExpriesOn.Name = "txtSingleNFRCExpriesOn"
            Me.txtSingleNFRCExpriesOn.ReadOnly = True
            Me.txtSingleNFRCExpriesOn.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtSingleNFRCExpriesOn.Size = New System.Drawing.Size(300, 29)
            Me.txtSingleNFRCExpriesOn.TabIndex = 12
            Me.txtSingleNFRCExpriesOn.Visible = False
            '
            'txtSingleNFRCLicensedTo
            '
            Me.txtSingleNFRCLicensedTo.Location = New System.Drawing.Point(112, 3)
            Me.txtSingleNFRCLicensedTo.Name = "txtSingleNFRCLicensedTo"
            Me.txtSingleNFRCLicensedTo.ReadOnly = True
            Me.txtSingleNFRCLicensedTo.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleNFRCLicensedTo.TabIndex = 1
            '
            'txtSingleNFRCLicenseType
            '
            Me.txtSingleNFRCLicenseType.Location = New System.Drawing.Point(112, 30)
            Me.txtSingleNFRCLicenseType.Name = "txtSingleNFRCLicenseType"
            Me.txtSingleNFRCLicenseType.ReadOnly = True
            Me.txtSingleNFRCLicenseType.Size = New System.Drawing.Size(383, 21)
            Me.txtSingleNFRCLicenseType.TabIndex = 3
            '
            'lblSingleNFRCDescription
            '
            Me.lblSingleNFRCDescription.AutoSize = True
            Me.lblSingleNFRCDescription.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleNFRCDescription.Location = New System.Drawing.Point(7, 58)
            Me.lblSingleNFRCDescription.Name = "lblSingleNFRCDescription"
            Me.lblSingleNFRCDescription.Size = New System.Drawing.Size(102, 13)
            Me.lblSingleNFRCDescription.TabIndex = 4
            Me.lblSingleNFRCDescription.Text = "Product &Description:"
            '
            'lblSingleNFRCExpriesOn
            '
            Me.lblSingleNFRCExpriesOn.AutoSize = True
            Me.lblSingleNFRCExpriesOn.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleNFRCExpriesOn.Location = New System.Drawing.Point(10, 101)
            Me.lblSingleNFRCExpriesOn.Name = "lblSingleNFRCExpriesOn"
            Me.lblSingleNFRCExpriesOn.Size = New System.Drawing.Size(63, 13)
            Me.lblSingleNFRCExpriesOn.TabIndex = 5
            Me.lblSingleNFRCExpriesOn.Text = "Expires On:"
            Me.lblSingleNFRCExpriesOn.Visible = False
            '
            'lblSingleNFRCLicensedTo
            '
            Me.lblSingleNFRCLicensedTo.AutoSize = True
            Me.lblSingleNFRCLicensedTo.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleNFRCLicensedTo.Location = New System.Drawing.Point(7, 6)
            Me.lblSingleNFRCLicensedTo.Name = "lblSingleNFRCLicensedTo"
            Me.lblSingleNFRCLicensedTo.Size = New System.Drawing.Size(67, 13)
            Me.lblSingleNFRCLicensedTo.TabIndex = 0
            Me.lblSingleNFRCLicensedTo.Text = "Licensed to:"
            '
            'lblSingleNFRCLicenseType
            '
            Me.lblSingleNFRCLicenseType.AutoSize = True
            Me.lblSingleNFRCLicenseType.ForeColor = System.Drawing.SystemColors.WindowText
            Me.lblSingleNFRCLicenseType.Location = New System.Drawing.Point(7, 33)
            Me.lblSingleNFRCLicenseType.Name = "lblSingleNFRCLicenseType"
            Me.lblSingleNFRCLicenseType.Size = New System.Drawing.Size(73, 13)
            Me.lblSingleNFRCLicenseType.TabIndex = 2
            Me.lblSingleNFRCLicenseType.Text = "License &Type:"
            '
            'lblComputerName
            '
            Me.lblComputerName.AutoSize = True
            Me.lblComputerName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblComputerName.Location = New System.Drawing.Point(7, 114)
            Me.lblComputerName.Name = "lblComputerName"
            Me.lblComputerName.Size = New System.Drawing.Size(101, 13)
            Me.lblComputerName.TabIndex = 4
            Me.lblComputerName.Text = "Computer Name:"
            '
            'lblFullComputerName
            '
            Me.lblFullComputerName.AutoSize = True
            Me.lblFullComputerName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblFullComputerName.Location = New System.Drawing.Point(7, 136)
            Me.lblFullComputerName.Name = "lblFullComputerName"
            Me.lblFullComputerName.Size = New System.Drawing.Size(123, 13)
            Me.lblFullComputerName.TabIndex = 6
            Me.lblFullComputerName.Text = "Full Computer Name:"
            '
            'txtComputerName
            '
            Me.txtComputerName.BackColor = System.Drawing.SystemColors.Control
            Me.txtComputerName.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtComputerName.Location = New System.Drawing.Point(108, 114)
            Me.txtComputerName.Name = "txtComputerName"
            Me.txtComputerName.ReadOnly = True
            Me.txtComputerName.Size = New System.Drawing.Size(415, 14)
            Me.txtComputerName.TabIndex = 5
            '
            'txtFullComputerName
            '
            Me.txtFullComputerName.BackColor = System.Drawing.SystemColors.Control
            Me.txtFullComputerName.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtFullComputerName.Location = New System.Drawing.Point(131, 136)
            Me.txtFullComputerName.Name = "txtFullComputerName"
            Me.txtFullComputerName.ReadOnly = True
            Me.txtFullComputerName.Size = New System.Drawing.Size(396, 14)
            Me.txtFullComputerName.TabIndex = 7
            '
            'PictureBox1
            '
            Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
            Me.PictureBox1.Location = New System.Drawing.Point(450, 4)
            Me.PictureBox1.Name = "PictureBox1"
            Me.PictureBox1.Size = New System.Drawing.Size(96, 96)
            Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
            Me.PictureBox1.TabIndex = 28
            Me.PictureBox1.TabStop = False
            '
            'txtProductBanner
            '
            Me.txtProductBanner.BackColor = System.Drawing.SystemColors.Control
            Me.txtProductBanner.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtProductBanner.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.txtProductBanner.Location = New System.Drawing.Point(7, 4)
            Me.txtProductBanner.Multiline = True
            Me.txtProductBanner.Name = "txtProductBanner"
            Me.txtProductBanner.ReadOnly = True
            Me.txtProductBanner.Size = New System.Drawing.Size(437, 27)
            Me.txtProductBanner.TabIndex = 1
            '
            'cmdUpgrade
            '
            Me.cmdUpgrade.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.cmdUpgrade.Location = New System.Drawing.Point(447, 418)
            Me.cmdUpgrade.Name = "cmdUpgrade"
            Me.cmdUpgrade.Size = New System.Drawing.Size(75, 23)
            Me.cmdUpgrade.TabIndex = 30
            Me.cmdUpgrade.Tag = "AE456B39-C8AD-11D4-97E4-00C0F05E3631"
            Me.cmdUpgrade.Text = "Upgrade..."
            Me.cmdUpgrade.Visible = False
            '
            'lblSupport
            '
            Me.lblSupport.AutoSize = True
            Me.lblSupport.Location = New System.Drawing.Point(7, 66)
            Me.lblSupport.Name = "lblSupport"
            Me.lblSupport.Size = New System.Drawing.Size(140, 13)
            Me.lblSupport.TabIndex = 31
            Me.lblSupport.Text = "Support at vendor.example"
            '
            'Label3
            '
            Me.Label3.AutoSize = True
            Me.Label3.Location = New System.Drawing.Point(153, 66)
            Me.Label3.Name = "Label3"
            Me.Label3.Size = New System.Drawing.Size(33, 13)
            Me.Label3.TabIndex = 32
            Me.Label3.Text = "Email:"
            '
            'AboutDialog
            '
            Me.AcceptButton = Me.cmdClose
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.CancelButton = Me.cmdClose
            Me.ClientSize = New System.Drawing.Size(549, 447)
            Me.Controls.Add(Me.pnlNonModules)
            Me.Controls.Add(Me.pnlModules)
            Me.Controls.Add(Me.Label3)
            Me.Controls.Add(Me.lblSupport)
            Me.Controls.Add(Me.cmdClose)
            Me.Controls.Add(Me.linkAgreement)
            Me.Controls.Add(Me.lblPurchaseLink)
            Me.Controls.Add(Me.cmdUpgrade)
            Me.Controls.Add(Me.lblCopyRight)
            Me.Controls.Add(Me.cmdLicenseAgreement)
            Me.Controls.Add(Me.btnGetLicense)
            Me.Controls.Add(Me.txtProductBanner)
            Me.Controls.Add(Me.cmdRegister)
            Me.Controls.Add(Me.PictureBox1)
            Me.Controls.Add(Me.txtFullComputerName)
            Me.Controls.Add(Me.txtComputerName)
            Me.Controls.Add(Me.lblFullComputerName)
            Me.Controls.Add(Me.lblComputerName)
            Me.Controls.Add(Me.cmdChangeAppDataFolder)
            Me.Controls.Add(Me.ProgramDataTextBox)
            Me.Controls.Add(Me.ProgramFilesBox)
            Me.Controls.Add(Me.Label2)
            Me.Controls.Add(Me.lblModules)
            Me.Controls.Add(Me.Label1)
            Me.Controls.Add(Me.GroupBox1)
            Me.Controls.Add(Me.lblProductBanner)
            Me.DoubleBuffered = True
            Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "AboutDialog"
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.Text = "AboutDialog"
            Me.tabModules.ResumeLayout(False)
            Me.TabPage1.ResumeLayout(False)
            Me.pnlExpiration.ResumeLayout(False)
            Me.PnlLicenseDetails.ResumeLayout(False)
            Me.PnlLicenseDetails.PerformLayout()
            Me.PnlNFRConsultingLicenseDetails.ResumeLayout(False)
            Me.PnlNFRConsultingLicenseDetails.PerformLayout()
            Me.PnlNFRValidDetails.ResumeLayout(False)
            Me.PnlNFRValidDetails.PerformLayout()
            Me.pnlEvaluation.ResumeLayout(False)
            Me.pnlEvaluation.PerformLayout()
            Me.pnlModules.ResumeLayout(False)
            Me.pnlNonModules.ResumeLayout(False)
            Me.grpSingle.ResumeLayout(False)
            Me.PnlSingleLicenseDetails.ResumeLayout(False)
            Me.PnlSingleLicenseDetails.PerformLayout()
            Me.pnlSingleEvaluation.ResumeLayout(False)
            Me.pnlSingleEvaluation.PerformLayout()
            Me.pnlSingleExpiration.ResumeLayout(False)
            Me.PnlSingleNFRConsultingLicenseDetails.ResumeLayout(False)
            Me.PnlSingleNFRConsultingLicenseDetails.PerformLayout()
            Me.PnlSingleNFRValidDetails.ResumeLayout(False)
            Me.PnlSingleNFRValidDetails.PerformLayout()
            CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub
    End Class
End Namespace
