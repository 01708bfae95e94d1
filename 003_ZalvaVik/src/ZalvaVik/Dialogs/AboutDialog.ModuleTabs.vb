' Fills the about dialog's module tabs with license details for whichever tab is selected, and
' handles the dialog's link and text events. On each tab change, RefreshLicenseTab moves four
' shared panels onto the selected tab and picks the module whose name appears in the tab text. It
' then refreshes data through _evaluation and LicenseManager and brings forward the panel that
' matches LicenseCode and its expiry state. The fetched license values live in dialog fields such
' as _description, _licensedTo, _validFromDate, _validToDate and _licenseEdition, which this
' method reads after the fetch. When _languageId is 1041, text comes from _resourceManager;
' otherwise it comes from StringTable. WrapText and SplitIntoLines break text into lines of about
' 85 characters.
Imports System.Resources
Imports App.Licensing

Namespace ZalvaVik.Dialogs
Partial Public Class AboutDialog
    Inherits System.Windows.Forms.Form

#Region " Private Members "

#End Region

#Region "TabModules Events"

    ''' <summary>
    ''' Runs on every SelectedIndexChanged of tabModules, so switching tabs rebuilds the whole
    ''' license view for the newly selected module. The work inside the Try runs in three steps:
    ''' resolve the module, fetch the license data, then run one display branch chosen by
    ''' LicenseCode. Any exception in those steps is shown in pnlExpiration instead of being raised.
    ''' </summary>
    Private Sub RefreshLicenseTab(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabModules.SelectedIndexChanged
        Dim intActDuration As Integer
        Dim strLicensedDescription As String
        Dim strProdSupportSelectedExpiryDate As String
        Dim regularFont As Font
        Dim boldFont As Font
        Dim intLicType As Integer


        ' Without tab pages there is no SelectedTab, and the Controls calls below would fail
        ' outside the Try block, so the method returns early.
        If tabModules.TabPages.Count = 0 Then
            Exit Sub
        End If

        ' The four panels are shared by all tabs. In WinForms, adding a control to another
        ' container removes it from its old parent, so Clear followed by Add moves the same panel
        ' instances onto the selected tab.
        tabModules.SelectedTab.Controls.Clear()
        tabModules.SelectedTab.Controls.Add(Me.PnlLicenseDetails)
        tabModules.SelectedTab.Controls.Add(Me.pnlEvaluation)
        tabModules.SelectedTab.Controls.Add(Me.pnlExpiration)
        tabModules.SelectedTab.Controls.Add(Me.PnlNFRConsultingLicenseDetails)

        strLicensedDescription = ""

        ' regularFont is the regular text font and boldFont its bold form, used for the
        ' expired-evaluation heading.
        regularFont = cmdLicenseAgreement.Font
        ' Both fonts are built from cmdLicenseAgreement's font. They are set as SelectionFont on
        ' txtLicenseInfo, so the appended heading and body text take these styles.
        boldFont = New Font(regularFont, FontStyle.Bold)

        ' maintenanceRegularFont is the regular maintenance status style and maintenanceBoldFont
        ' the bold style for expired maintenance.
        Dim maintenanceFont = txtMaintenanceStatus.Font
        ' The regular style is derived from the textbox's current font with Regular forced. If an
        ' earlier refresh left txtMaintenanceStatus bold, that bold style does not carry into this
        ' refresh's regular style.
        Dim maintenanceRegularFont = New Font(maintenanceFont, FontStyle.Regular)
        Dim maintenanceBoldFont = New Font(maintenanceRegularFont, FontStyle.Bold)

        intActDuration = 0
        Try
            ' The first entry of lstModules that appears anywhere in the tab text wins. For
            ' example, with "Core" listed before "Core Reports", a tab titled "Core Reports"
            ' selects "Core". If nothing matches, gstrModuleName keeps whatever value it already
            ' had.
            For Each lstrModule As String In LicenseManager.lstModules
                If tabModules.SelectedTab.Text.Contains(lstrModule) Then
                    LicenseManager.gstrModuleName = lstrModule
                    Exit For
                End If
            Next
            ' The version is looked up for the module just chosen, and it feeds the module-based
            ' license fetch below.
            LicenseManager.gstrModuleVersion = _evaluation.GetModuleVersion(LicenseManager.gstrModuleName)

            ' Both _evaluation calls run before IsModuleBased and the expiry checks are read
            ' further down in this method.
            _evaluation.Evaluation(LicenseManager.gstrProductShortName, Me.ProductVersion, 1)

            _evaluation.UpdateLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion, "", "", "", "", 0, "")

            Dim strLicMessage As String = ""
            Dim strOldRegcode As String = ""

            ' The module-based fetch is keyed on gstrModuleName and gstrModuleVersion, and the
            ' product fetch on gstrProductShortName and gstrProductVersion. The remaining
            ' arguments are identical, so a change to one argument list should be mirrored in the
            ' other.
            If _evaluation.IsModuleBased Then
                LicenseManager.GetORPutModuleLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6(), LicenseManager.gstrConfigFileName, LicenseManager.gstrModuleName, LicenseManager.gstrModuleVersion, "", "", _licenseCode, _licenseNumber, _licenseFlags, _licenseProfile, LicenseCode, ProductName, _description, _evalDurationDays, "", _licensedTo, "", "", "", _validToDate, "", _validFromDate, _licenseMode, _licenseCounter, _licenseWarnings, _licenseErrors, _licenseEdition)
            Else
                LicenseManager.GetORPutLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6(), LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion, "", "", _licenseCode, _licenseNumber, _licenseFlags, _licenseProfile, LicenseCode, ProductName, _description, _evalDurationDays, "", _licensedTo, "", "", "", _validToDate, "", _validFromDate, _licenseMode, _licenseCounter, _licenseWarnings, _licenseErrors, _licenseEdition)
            End If

            ' Text is cleared first because the branches below append through SelectedText. Each
            ' SelectedText assignment inserts at the caret with the current SelectionFont and
            ' SelectionColor, so the text builds up piece by piece.
            txtLicenseInfo.Text = ""
            ' The EndsWith check keeps the suffix from being added a second time if _description
            ' already ends with it.
            If Not _description.EndsWith(StringTable.DescriptionSuffix()) Then
                _description = _description & StringTable.DescriptionSuffix()
            End If
            ' A missing or blank LicenseCode shows the expiration panel with two messages
            ' separated by a blank line.
            If LicenseCode Is Nothing OrElse LicenseCode.Trim() = "" Then
                pnlExpiration.Visible = True
                pnlExpiration.BringToFront()
                txtLicenseInfo.SelectionColor = Color.FromKnownColor(KnownColor.ControlText)
                ' Under language 1041 the text comes only from _resourceManager. If that manager
                ' is Nothing, nothing is appended and the panel stays empty.
                If _languageId = 1041 Then
                    If Not _resourceManager Is Nothing Then
                        txtLicenseInfo.SelectedText = _resourceManager.GetString(StringTable.LoadText031()) & Environment.NewLine & Environment.NewLine
                        txtLicenseInfo.SelectedText = _resourceManager.GetString(StringTable.LoadText030())
                    End If
                Else
                    txtLicenseInfo.SelectedText = StringTable.TextAt34768Len124() & Environment.NewLine & Environment.NewLine
                    txtLicenseInfo.SelectedText = StringTable.TextAt27324Len306()
                End If
            Else
                ' An expired evaluation is checked before any specific license code, so it takes
                ' priority over every code branch below. The result is a bold red heading with the
                ' product name between a prefix and a suffix, followed by regular-font body text.
                If _evaluation.IsEvalPeriodExpired = True Then
                    pnlExpiration.Visible = True
                    pnlExpiration.BringToFront()
                    strLicensedDescription = ""
                    txtLicenseInfo.Text = ""
                    If _languageId = 1041 Then
                        If Not _resourceManager Is Nothing Then
                            strLicensedDescription = _resourceManager.GetString(StringTable.LoadText029()) & StringTable.WordSeparator() & ProductName & StringTable.WordSeparator() & _resourceManager.GetString(StringTable.LoadText028())
                        End If
                    Else
                        strLicensedDescription = StringTable.TextAt21244Len10() & ProductName & StringTable.TextAt20852Len26()
                    End If
                    txtLicenseInfo.SelectionFont = boldFont
                    txtLicenseInfo.SelectionColor = Color.Red
                    txtLicenseInfo.SelectedText = strLicensedDescription
                    If _languageId = 1041 Then
                        If Not _resourceManager Is Nothing Then
                            strLicensedDescription = Environment.NewLine & Environment.NewLine & _resourceManager.GetString(StringTable.TextAt3038Len94()) & Environment.NewLine & Environment.NewLine
                            strLicensedDescription = strLicensedDescription & _resourceManager.GetString(StringTable.TextAt17276Len94())
                        End If
                    Else
                        strLicensedDescription = Environment.NewLine & Environment.NewLine & StringTable.TextAt39592Len180() & Environment.NewLine & Environment.NewLine
                        strLicensedDescription = strLicensedDescription & StringTable.TextAt10992Len180()
                    End If
                    txtLicenseInfo.SelectionFont = regularFont
                    txtLicenseInfo.SelectionColor = Color.FromKnownColor(KnownColor.ControlText)
                    txtLicenseInfo.SelectedText = strLicensedDescription
                    ' Tag receives the same StringTable entry that OpenLicenseLink passes to
                    ' Process.Start.
                    cmdUpgrade.Text = StringTable.TextAt28710Len24()
                    cmdUpgrade.Tag = StringTable.TextAt44842Len42()

                ElseIf LicenseCode = StringTable.DecodeAt6134Len26() Or LicenseCode = StringTable.DecodeAt4924Len28() Or LicenseCode = StringTable.DecodeAt2804Len22() Or LicenseCode = StringTable.DecodeAt6072Len36() Or LicenseCode = StringTable.DecodeAt2468Len24() Then

                    ' The subscription date and remaining-days fields are shown only when an
                    ' expiry date comes back non-empty.
                    If LicenseCode = StringTable.DecodeAt2804Len22() Then
                        PnlNFRConsultingLicenseDetails.Visible = True
                        PnlNFRConsultingLicenseDetails.BringToFront()
                        strProdSupportSelectedExpiryDate = ""
                        If _evaluation.IsModuleBased Then
                            ' Module-based products query by module name, and others pass an empty
                            ' name. The same pattern repeats in each subscription and maintenance
                            ' lookup below.
                            strProdSupportSelectedExpiryDate = _evaluation.GetSubscriptionExpiryDate(LicenseManager.gstrModuleName)
                        Else
                            strProdSupportSelectedExpiryDate = _evaluation.GetSubscriptionExpiryDate("")
                        End If
                        ' With no expiry date, the date and remaining-days fields are hidden and
                        ' the labels are reset to their default StringTable text. The licensee,
                        ' type and description fields are then not filled in this block.
                        If Not String.IsNullOrEmpty(strProdSupportSelectedExpiryDate) Then
                            lblNFRCValidFrom.Visible = True
                            txtNFRCValidFrom.Visible = True
                            lblNFRCValidTo.Visible = True
                            txtNFRCValidTo.Visible = True
                            If _languageId = 1041 Then
                                If Not _resourceManager Is Nothing Then
                                    lblNFRCValidFrom.Text = _resourceManager.GetString(StringTable.LoadText011()) & StringTable.LabelSuffix()
                                    lblNFRCValidTo.Text = _resourceManager.GetString(StringTable.LoadText010()) & StringTable.LabelSuffix()
                                End If
                            Else
                                lblNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                lblNFRCValidTo.Text = StringTable.TextAt4258Len24()
                            End If
                            lblNFRCRemainingDays.Visible = True
                            txtNFRCRemainingDays.Visible = True
                            If _evaluation.IsModuleBased Then
                                If _evaluation.IsSubscriptionExpired(LicenseManager.gstrModuleName) = False Then
                                    ' The returned Integer is written to Text by implicit
                                    ' conversion, so a result of 30 shows as "30".
                                    intLicType = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strProdSupportSelectedExpiryDate)
                                    txtNFRCRemainingDays.Text = intLicType
                                Else
                                    ' An expired subscription shows a fixed StringTable entry in
                                    ' place of a day count.
                                    txtNFRCRemainingDays.Text = StringTable.TextAt412Len2()
                                End If
                            Else
                                'For Non Modular product
                                If _evaluation.IsSubscriptionExpired("") = False Then
                                    intLicType = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strProdSupportSelectedExpiryDate)
                                    txtNFRCRemainingDays.Text = intLicType
                                Else
                                    txtNFRCRemainingDays.Text = StringTable.TextAt412Len2()
                                End If
                            End If
                            ' The license type joins edition and product name with a separator.
                            ' For example, edition "Pro" and product "Suite" give "Pro", then the
                            ' LoadText045 separator, then "Suite". With no edition, the product
                            ' name is shown alone.
                            If _licenseEdition <> "" Then
                                txtNFRCLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                            Else
                                txtNFRCLicenseType.Text = ProductName
                            End If
                            txtNFRCLicenseto.Text = _licensedTo
                            ' When LicenseManager flags a prior activation date, the description
                            ' is prefixed with a StringTable text, the valid-from date formatted
                            ' by GetDateToDisplay, and a second StringTable text.
                            If LicenseManager.blnInPriorActivationDate = True Then
                                txtNFRCDescription.Text = StringTable.TextAt40228Len188() & LicenseManager.GetDateToDisplay(_validFromDate) & StringTable.TextAt7742Len10() & _description.Trim()
                            Else
                                txtNFRCDescription.Text = _description.Trim()
                            End If
                            ' Both dates are converted through GetDateinCurrentCultureFormat, so
                            ' they follow the current culture's date format.
                            txtNFRCValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(_validFromDate)
                            txtNFRCValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(_validToDate)
                        Else
                            lblNFRCValidFrom.Visible = False
                            txtNFRCValidFrom.Visible = False
                            lblNFRCValidTo.Visible = False
                            txtNFRCValidTo.Visible = False
                            lblNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                            lblNFRCValidTo.Text = StringTable.TextAt4258Len24()
                            lblNFRCRemainingDays.Visible = False
                            txtNFRCRemainingDays.Visible = False
                        End If
                    End If
                    If LicenseCode = StringTable.DecodeAt2468Len24() Then
                        PnlNFRConsultingLicenseDetails.Visible = True
                        PnlNFRConsultingLicenseDetails.BringToFront()
                        Dim strProdSupportSelectedExpiryDateSub As String = ""
                        If _evaluation.IsModuleBased Then
                            strProdSupportSelectedExpiryDateSub = _evaluation.GetSubscriptionExpiryDate(LicenseManager.gstrModuleName)
                        Else
                            strProdSupportSelectedExpiryDateSub = _evaluation.GetSubscriptionExpiryDate("")
                        End If
                        If Not String.IsNullOrEmpty(strProdSupportSelectedExpiryDateSub) Then
                            lblNFRCValidFrom.Visible = True
                            txtNFRCValidFrom.Visible = True
                            lblNFRCValidTo.Visible = True
                            txtNFRCValidTo.Visible = True
                            If _languageId = 1041 Then
                                If Not _resourceManager Is Nothing Then
                                    lblNFRCValidFrom.Text = _resourceManager.GetString(StringTable.LoadText011()) & StringTable.LabelSuffix()
                                    lblNFRCValidTo.Text = _resourceManager.GetString(StringTable.LoadText010()) & StringTable.LabelSuffix()
                                End If
                            Else
                                lblNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                lblNFRCValidTo.Text = StringTable.TextAt4258Len24()
                            End If
                            lblNFRCRemainingDays.Visible = True
                            txtNFRCRemainingDays.Visible = True
                            If _evaluation.IsModuleBased Then
                                If _evaluation.IsSubscriptionExpired(LicenseManager.gstrModuleName) = False Then
                                    intLicType = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strProdSupportSelectedExpiryDateSub)
                                    txtNFRCRemainingDays.Text = intLicType
                                Else
                                    txtNFRCRemainingDays.Text = StringTable.TextAt412Len2()
                                End If
                            Else
                                If _evaluation.IsSubscriptionExpired("") = False Then
                                    intLicType = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strProdSupportSelectedExpiryDateSub)
                                    txtNFRCRemainingDays.Text = intLicType
                                Else
                                    txtNFRCRemainingDays.Text = StringTable.TextAt412Len2()
                                End If
                            End If
                            If _licenseEdition <> "" Then
                                txtNFRCLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                            Else
                                txtNFRCLicenseType.Text = ProductName
                            End If
                            txtNFRCLicenseto.Text = _licensedTo
                            If LicenseManager.blnInPriorActivationDate = True Then
                                txtNFRCDescription.Text = StringTable.TextAt40228Len188() & LicenseManager.GetDateToDisplay(_validFromDate) & StringTable.TextAt7742Len10() & _description.Trim()
                            Else
                                txtNFRCDescription.Text = _description.Trim()
                            End If
                            txtNFRCValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(_validFromDate)
                            txtNFRCValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(_validToDate)
                        Else
                            lblNFRCValidFrom.Visible = False
                            txtNFRCValidFrom.Visible = False
                            lblNFRCValidTo.Visible = False
                            txtNFRCValidTo.Visible = False
                            lblNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                            lblNFRCValidTo.Text = StringTable.TextAt4258Len24()
                            lblNFRCRemainingDays.Visible = False
                            txtNFRCRemainingDays.Visible = False
                        End If
                    End If

                    ' Unlike the two blocks above, this code sets the license type before looking
                    ' up the expiry date.
                    If LicenseCode = StringTable.DecodeAt6072Len36() Then
                        PnlNFRConsultingLicenseDetails.Visible = True
                        PnlNFRConsultingLicenseDetails.BringToFront()
                        If _licenseEdition <> "" Then
                            txtNFRCLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                        Else
                            txtNFRCLicenseType.Text = ProductName
                        End If

                        Dim strProdSupportSelectedExpiryDateBeta As String = ""
                        If _evaluation.IsModuleBased Then
                            strProdSupportSelectedExpiryDateBeta = _evaluation.GetSubscriptionExpiryDate(LicenseManager.gstrModuleName)
                        Else
                            strProdSupportSelectedExpiryDateBeta = _evaluation.GetSubscriptionExpiryDate("")
                        End If
                        ' Only the date labels and remaining-days fields depend on the expiry date
                        ' here. The code after this If fills the licensee, description and date
                        ' texts in both cases.
                        If Not String.IsNullOrEmpty(strProdSupportSelectedExpiryDateBeta) Then
                            lblNFRCValidFrom.Visible = True
                            txtNFRCValidFrom.Visible = True
                            lblNFRCValidTo.Visible = True
                            txtNFRCValidTo.Visible = True
                            If _languageId = 1041 Then
                                If Not _resourceManager Is Nothing Then
                                    lblNFRCValidFrom.Text = _resourceManager.GetString(StringTable.LoadText011()) & StringTable.LabelSuffix()
                                    lblNFRCValidTo.Text = _resourceManager.GetString(StringTable.LoadText010()) & StringTable.LabelSuffix()
                                End If
                            Else
                                lblNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                lblNFRCValidTo.Text = StringTable.TextAt4258Len24()
                            End If
                            lblNFRCRemainingDays.Visible = True
                            txtNFRCRemainingDays.Visible = True
                            If _evaluation.IsModuleBased Then
                                If _evaluation.IsSubscriptionExpired(LicenseManager.gstrModuleName) = False Then
                                    intLicType = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strProdSupportSelectedExpiryDateBeta)
                                    txtNFRCRemainingDays.Text = intLicType
                                Else
                                    txtNFRCRemainingDays.Text = StringTable.TextAt412Len2()
                                End If
                            Else
                                If _evaluation.IsSubscriptionExpired("") = False Then
                                    intLicType = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strProdSupportSelectedExpiryDateBeta)
                                    txtNFRCRemainingDays.Text = intLicType
                                Else
                                    txtNFRCRemainingDays.Text = StringTable.TextAt412Len2()
                                End If
                            End If
                        Else
                            lblNFRCValidFrom.Visible = False
                            txtNFRCValidFrom.Visible = False
                            lblNFRCValidTo.Visible = False
                            txtNFRCValidTo.Visible = False
                            lblNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                            lblNFRCValidTo.Text = StringTable.TextAt4258Len24()
                            lblNFRCRemainingDays.Visible = False
                            txtNFRCRemainingDays.Visible = False
                        End If
                        txtNFRCLicenseto.Text = _licensedTo
                        If LicenseManager.blnInPriorActivationDate = True Then
                            txtNFRCDescription.Text = StringTable.TextAt40228Len188() & LicenseManager.GetDateToDisplay(_validFromDate) & StringTable.TextAt7742Len10() & _description.Trim()
                        Else
                            txtNFRCDescription.Text = _description.Trim()
                        End If
                        txtNFRCValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(_validFromDate)
                        txtNFRCValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(_validToDate)

                    ElseIf LicenseCode = StringTable.DecodeAt4924Len28() Or LicenseCode = StringTable.DecodeAt6134Len26() Then

                        ' The remaining two codes show maintenance status in PnlLicenseDetails.
                        ' The label and status text depend on whether a maintenance expiry date
                        ' exists and whether it has passed.
                        PnlLicenseDetails.Visible = True
                        PnlLicenseDetails.BringToFront()
                        Dim strProdMaintenanceSelectedExpiryDate As String = "", strMaintainance_val_from As String = ""

                        ' Under language 1041 the label is moved to the same vertical position as
                        ' txtMaintenanceStatus, keeping its X position.
                        If _languageId = 1041 Then
                            If Not _resourceManager Is Nothing Then
                                lblSubscriptionOrMaintenance.Text = _resourceManager.GetString(StringTable.TextAt28054Len70())
                                Dim p1_3 As Point = txtMaintenanceStatus.Location
                                lblSubscriptionOrMaintenance.Location = New Point(lblSubscriptionOrMaintenance.Location.X, p1_3.Y)
                            End If

                        Else
                            lblSubscriptionOrMaintenance.Text = StringTable.TextAt19326Len44()
                        End If

                        If _evaluation.IsModuleBased Then
                            strProdMaintenanceSelectedExpiryDate = _evaluation.GetMaintenanceExpiryDate(LicenseManager.gstrModuleName)
                            strMaintainance_val_from = _evaluation.GetMaintenanceStartDate(LicenseManager.gstrModuleName)
                        Else
                            strProdMaintenanceSelectedExpiryDate = _evaluation.GetMaintenanceExpiryDate("")
                            strMaintainance_val_from = _evaluation.GetMaintenanceStartDate("")
                        End If

                        If _licenseEdition <> "" Then
                            txtLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                        Else
                            txtLicenseType.Text = ProductName
                        End If

                        ' While maintenance is current, rdoYes is checked and rdoNo is disabled.
                        ' The expired branches below reverse both, so the radio pair always
                        ' reflects the latest state.
                        If Not String.IsNullOrEmpty(strProdMaintenanceSelectedExpiryDate) Then
                            rdoYes.Checked = True
                            rdoYes.Enabled = True
                            rdoNo.Enabled = False
                            rdoNo.Checked = False
                            lblValidFrom.Text = StringTable.TextAt25904Len48()
                            lblValidTo.Text = StringTable.TextAt4232Len50()

                            lblExpiresOn.Visible = True
                            txtExpiresOn.Visible = True
                            txtExpiresOn.Text = LicenseManager.GetDateinCurrentCultureFormat(strProdMaintenanceSelectedExpiryDate)
                            ' The regular black style is restored before the expiry check, so a
                            ' red bold status from an earlier refresh does not linger when
                            ' maintenance is current.
                            txtMaintenanceStatus.Font = maintenanceRegularFont
                            txtMaintenanceStatus.ForeColor = Color.Black
                            If _languageId = 1041 Then
                                If Not _resourceManager Is Nothing Then
                                    txtMaintenanceStatus.Text = _resourceManager.GetString(StringTable.TextAt29040Len76())
                                    lblExpiresOn.Text = _resourceManager.GetString(StringTable.TextAt8402Len60())

                                End If
                            Else
                                txtMaintenanceStatus.Text = StringTable.TextAt22664Len18()
                                lblExpiresOn.Text = StringTable.TextAt18676Len22()
                            End If
                            If _evaluation.IsModuleBased Then

                                ' If maintenance is still running, the remaining days are shown.
                                ' If it has expired, the status turns bold and red, expiry texts
                                ' replace the regular ones, and the remaining-days field gets the
                                ' fixed StringTable entry.
                                If _evaluation.IsMaintenanceExpired(LicenseManager.gstrModuleName) = False Then

                                    intLicType = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strProdMaintenanceSelectedExpiryDate)
                                    txtRemainingDays.Text = intLicType
                                Else
                                    txtExpiresOn.Text = LicenseManager.GetDateinCurrentCultureFormat(strProdMaintenanceSelectedExpiryDate)
                                    txtMaintenanceStatus.Font = maintenanceBoldFont
                                    txtMaintenanceStatus.ForeColor = Color.Red

                                    If _languageId = 1041 Then
                                        If Not _resourceManager Is Nothing Then
                                            txtMaintenanceStatus.Text = _resourceManager.GetString(StringTable.TextAt18122Len76())
                                            lblExpiresOn.Text = _resourceManager.GetString(StringTable.TextAt23794Len60())
                                        End If
                                    Else
                                        txtMaintenanceStatus.Text = StringTable.TextAt14710Len14()
                                        lblExpiresOn.Text = StringTable.TextAt14710Len22()
                                    End If

                                    txtRemainingDays.Text = StringTable.TextAt412Len2()
                                    rdoYes.Checked = False
                                    rdoYes.Enabled = False
                                    rdoNo.Enabled = True
                                    rdoNo.Checked = True

                                End If
                            Else
                                'For Non Modular product
                                If _evaluation.IsMaintenanceExpired("") = False Then

                                    intLicType = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strProdMaintenanceSelectedExpiryDate)
                                    txtRemainingDays.Text = intLicType
                                Else
                                    txtSingleExpiresOn.Text = LicenseManager.GetDateinCurrentCultureFormat(strProdMaintenanceSelectedExpiryDate)
                                    txtMaintenanceStatus.Font = maintenanceBoldFont
                                    txtMaintenanceStatus.ForeColor = Color.Red
                                    txtRemainingDays.Text = StringTable.TextAt412Len2()

                                    If _languageId = 1041 Then
                                        If Not _resourceManager Is Nothing Then
                                            txtSingleMaintanenceStatus.Text = _resourceManager.GetString(StringTable.TextAt18122Len76())
                                            lblSingleExpiresOn.Text = _resourceManager.GetString(StringTable.TextAt23794Len60())
                                        End If
                                    Else
                                        txtSingleMaintanenceStatus.Text = StringTable.TextAt14710Len14()
                                        lblSingleExpiresOn.Text = StringTable.TextAt14710Len22()
                                    End If

                                    rdoYes.Checked = False
                                    rdoYes.Enabled = False
                                    rdoNo.Enabled = True
                                    rdoNo.Checked = True


                                End If
                            End If

                            ' These are filled for both current and expired maintenance, as long
                            ' as an expiry date was found.
                            txtValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(strMaintainance_val_from)
                            txtValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(strProdMaintenanceSelectedExpiryDate)

                        Else

                            ' Without a maintenance expiry date, every date and remaining-days
                            ' field is hidden and rdoNo is the only enabled and checked choice.
                            ' The status goes back to regular black text.
                            lblExpiresOn.Visible = False
                            txtExpiresOn.Visible = False
                            rdoNo.Checked = True
                            rdoNo.Enabled = True
                            rdoYes.Checked = False
                            rdoYes.Enabled = False
                            lblValidFrom.Visible = False
                            txtValidFrom.Visible = False
                            lblValidTo.Visible = False
                            txtValidTo.Visible = False
                            lblValidFrom.Text = StringTable.TextAt10666Len22()
                            lblValidTo.Text = StringTable.TextAt4258Len24()
                            lblRemainingDays.Visible = False
                            txtRemainingDays.Visible = False

                            txtMaintenanceStatus.Font = maintenanceRegularFont
                            txtMaintenanceStatus.ForeColor = Color.Black
                            If _languageId = 1041 Then
                                If Not _resourceManager Is Nothing Then
                                    txtMaintenanceStatus.Text = _resourceManager.GetString(StringTable.TextAt14040Len76())
                                End If
                            Else
                                txtMaintenanceStatus.Text = StringTable.TextAt18518Len8()
                            End If

                        End If

                        ' This runs for both maintenance codes, with or without an expiry date.
                        txtLicensedto.Text = _licensedTo
                        txtDescription.Text = _description.Trim()

                    End If
                    ' IIf evaluates both StringTable calls and returns an Object that is converted
                    ' implicitly to String. The code compared here gets the same button text as
                    ' the expired-evaluation and evaluation branches.
                    cmdUpgrade.Text = IIf(LicenseCode = StringTable.DecodeAt2804Len22(), StringTable.TextAt28710Len24(), StringTable.TextAt10268Len22())
                    cmdUpgrade.Tag = StringTable.TextAt44842Len42()

                ElseIf LicenseCode = StringTable.DecodeAt45514Len30() Then
                    ' The evaluation code shows the evaluation panel with the current day and the
                    ' days that remain.
                    pnlEvaluation.Visible = True
                    pnlEvaluation.BringToFront()

                    txtEvalDuration.Text = _evalDurationDays
                    ' The current day is shown as day, separator and duration. For example,
                    ' GetNthDay returning 5 with _evalDurationDays of 30 gives "5", the
                    ' DecodeAt1850Len8 separator, then "30".
                    txtCurrentDay.Text = _evaluation.GetNthDay() & StringTable.DecodeAt1850Len8() & _evalDurationDays

                    ' Continuing that example, 30 minus 5 shows 25. The difference goes negative
                    ' once GetNthDay passes the duration. A value outside the Short range makes
                    ' CShort throw OverflowException, which the Catch below shows in the
                    ' expiration panel.
                    txtEvalRemainingDays.Text = CShort(_evalDurationDays - _evaluation.GetNthDay())
                    txtEvalLicenseType.Text = ProductName.Trim()
                    Dim newstrDescription As String = _description & strLicMessage.Trim()

                    ' String.TrimStart with an empty character array trims leading white-space.
                    txtEvalDescription.Text = (newstrDescription).TrimStart(New [Char]() {})
                    cmdUpgrade.Text = StringTable.TextAt28710Len24()
                    cmdUpgrade.Tag = StringTable.TextAt44842Len42()
                End If
            End If
            ' The license agreement button is enabled only when the named file exists in the
            ' application's startup folder. The check is re-run at the end of each successful
            ' refresh.
            cmdLicenseAgreement.Enabled = System.IO.File.Exists(System.IO.Path.Combine(Application.StartupPath, StringTable.DecodeAt2160Len22()))

        Catch ex As Exception
            ' Any failure above shows the expiration panel and appends its texts after whatever
            ' was already written to txtLicenseInfo. A StringTable or resource message comes first
            ' in the control's text color, then the exception message in red.
            pnlExpiration.Visible = True
            pnlExpiration.BringToFront()
            txtLicenseInfo.SelectionColor = Color.FromKnownColor(KnownColor.ControlText)
            If _languageId = 1041 Then
                If Not _resourceManager Is Nothing Then
                    txtLicenseInfo.SelectedText = _resourceManager.GetString(StringTable.LoadText024())
                End If
            Else
                txtLicenseInfo.SelectedText = StringTable.TextAt41134Len126() & Environment.NewLine & Environment.NewLine
            End If
            txtLicenseInfo.SelectionColor = Color.Red
            txtLicenseInfo.SelectedText = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Joins the lines produced by SplitIntoLines with the DecodeAt3468Len4 separator and trims the
    ''' result.
    ''' </summary>
    Private Function WrapText(ByVal warranty As String) As String
        Dim formattedWarranty As String = String.Empty

        Dim line As String
        For Each line In SplitIntoLines(warranty, 85)
            ' The separator goes only between lines. An empty line contributes nothing, so any
            ' following line is appended without a separator.
            If (Not String.IsNullOrEmpty(formattedWarranty)) Then
                formattedWarranty = formattedWarranty & StringTable.DecodeAt3468Len4()
            End If
            formattedWarranty = formattedWarranty & line
        Next

        ' Trim removes leading and trailing white-space from the joined text.
        Return formattedWarranty.Trim()

    End Function
    ''' <summary>
    ''' Greedily packs words into lines and returns them in order as a Queue. The length test adds
    ''' the next word's length to the current line but leaves out the separator that will be
    ''' inserted. For example, with a one-character separator and maxLength 10, "alpha" makes a
    ''' 6-character line. Adding "beta" passes the test because 6 + 4 = 10, which leaves an
    ''' 11-character line.
    ''' </summary>
    Private Function SplitIntoLines(ByVal inputText As String, ByVal maxLength As Integer) As Queue
        Dim q As Queue = New Queue()

        ' The input is split on each character of WordSeparator. Consecutive separators therefore
        ' yield empty words, which are still appended with a separator.
        Dim words As String() = inputText.Split(StringTable.WordSeparator().ToCharArray())
        Dim part As String = ""
        Dim word As String
        ' Each line starts from an empty part, so the separator is placed before the first word of
        ' the first line. A word that starts a new line is stored without one.
        For index As Integer = 0 To words.GetUpperBound(0)
            word = words(index)


            ' A word longer than maxLength is never broken. If such a word comes first, an empty
            ' part is enqueued before it, and the word then forms its own line.
            If part.Length + word.Length <= maxLength Then
                part = part & StringTable.WordSeparator() & word
            Else
                q.Enqueue(part)
                part = word
            End If
        Next

        ' The final line is always enqueued, so the queue is never empty. Even empty input yields
        ' one entry, because Split returns a single empty word.
        q.Enqueue(part)
        Return q

    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' ApplyLocalizedText runs before ShowDialog so the viewer's text is already localized for
    ''' _languageId when it opens. Passing Me makes the about dialog the viewer's owner while it is
    ''' modal.
    ''' </summary>
    Private Sub ShowLicenseViewer(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles linkAgreement.LinkClicked
        Dim licenseAgreementDialog As LicenseViewerDialog
        licenseAgreementDialog = New LicenseViewerDialog(_languageId)
        licenseAgreementDialog.ApplyLocalizedText()
        licenseAgreementDialog.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Process.Start hands the StringTable entry to the shell. This is the same value stored in
    ''' cmdUpgrade.Tag during refresh.
    ''' </summary>
    Private Sub OpenLicenseLink(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblPurchaseLink.LinkClicked
        Try
            ' Any exception from the launch is caught and ignored, so a failed launch leaves the
            ' dialog as it was without a message.
            System.Diagnostics.Process.Start(StringTable.TextAt44842Len42())
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Replaces the captions of the dialog's fixed controls with _resourceManager strings. It does
    ''' nothing when no resource manager is set.
    ''' </summary>
    Private Sub ApplyResourceText()
        Try
            If Not _resourceManager Is Nothing Then
                cmdLicenseAgreement.Text = _resourceManager.GetString(StringTable.LoadText038())
                cmdRegister.Text = _resourceManager.GetString(StringTable.TextAt8462Len54())
                lblComputerName.Text = _resourceManager.GetString(StringTable.TextAt6456Len54())
                lblFullComputerName.Text = _resourceManager.GetString(StringTable.TextAt4840Len62())
                Label1.Text = _resourceManager.GetString(StringTable.LoadText034())
                Label2.Text = _resourceManager.GetString(StringTable.TextAt2032Len44())
                lblSupport.Text = _resourceManager.GetString(StringTable.TextAt910Len50())
                Label3.Text = _resourceManager.GetString(StringTable.TextAt30214Len42())
                linkAgreement.Text = _resourceManager.GetString(StringTable.TextAt46154Len56())
                cmdClose.Text = _resourceManager.GetString(StringTable.LoadText040())
                btnGetLicense.Text = _resourceManager.GetString(StringTable.TextAt34248Len56())
            End If
        Catch ex As Exception
            ' A failed lookup shows the exception message plus a StringTable suffix in a warning
            ' box titled with the product's long name. The remaining captions in the list are then
            ' not applied.
            MsgBox(ex.Message & StringTable.DecodeAt41986Len10(), MsgBoxStyle.Exclamation, LicenseManager.gstrProductLongName)
        End Try

    End Sub
#End Region

End Class
End Namespace
