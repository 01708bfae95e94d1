' Fills the About dialog's license area from the current license state. It tests LicenseCode and
' _evaluation to pick one panel (an expiration notice, a details panel shared by three codes, a
' maintenance details panel, or an evaluation panel), brings that panel to the front and fills its
' labels and text boxes. Visible text comes from _resourceManager when _languageId is 1041 and
' from StringTable otherwise, so every field has two paths to keep in step. Dates and day counts
' come from _evaluation and LicenseManager, keyed by LicenseManager.gstrModuleName. Any exception
' raised while filling is caught and shown in red on the expiration panel.
Option Strict On
Option Explicit On

Imports System.Resources
Imports App.Licensing

Namespace ZalvaVik.Dialogs
Partial Public Class AboutDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Its result is the state of the dialog's controls, so _description, _languageId,
    ''' _resourceManager, _evaluation, LicenseCode and the license fields must be set before it
    ''' runs. strIgnoredSubAssembly is read only in the evaluation branch, where it is trimmed and
    ''' appended to the description.
    ''' </summary>
    Private Sub PopulateLicenseDetails(ByVal strIgnoredSubAssembly As String)
        Dim strDesc As String
        Dim objBaseFont As Font
        Dim objBoldFont As Font
        Dim objBaseMaintFont As Font
        Dim objNewExpiryFont As Font
        Dim strSubAssemblyExpiryDate As String
        Dim strSubAssemblyExpiryDateNFRCC As String
        Dim strSubAssemblyExpiryDateNFRCN As String
        Dim inumRemainingDays As Integer
        Dim strMaintBuffer As String
        Dim strExpireBuffer As String
        Dim ptValueInTextbox As Point

        ' objBoldFont is derived from the license agreement button's font and is used only for the
        ' bold heading in txtLicenseInfo.
        objBaseFont = cmdLicenseAgreement.Font
        objBoldFont = New Font(objBaseFont, FontStyle.Bold)
        ' Forcing Regular gives a plain base even when an earlier call left txtMaintenanceStatus
        ' bold after it showed an expired state; objNewExpiryFont is the bold variant used for
        ' that expired state.
        objBaseMaintFont = New Font(txtMaintenanceStatus.Font, FontStyle.Regular)
        objNewExpiryFont = New Font(objBaseMaintFont, FontStyle.Bold)
        inumRemainingDays = 0

        Try
            ' The texts below are written by assigning SelectedText, which inserts at the caret
            ' and moves the caret after the inserted text. Clearing first makes those inserts
            ' start from an empty box and appear in order.
            txtLicenseInfo.Text = ""
            ' The suffix is appended only when it is not already there, so calling this method
            ' again does not stack a second copy onto _description.
            If Not (_description.EndsWith(StringTable.LicenseTextSuffix())) Then
                _description = _description & StringTable.LicenseTextSuffix()
            End If
            ' A missing code and a code of only whitespace are handled alike: the expiration panel
            ' is shown with a plain two-part message.
            If LicenseCode Is Nothing OrElse LicenseCode.Trim = "" Then
                pnlExpiration.Visible = True
                pnlExpiration.BringToFront()
                ' SelectionColor applies to the text inserted next through SelectedText, so it
                ' must be set before the inserts.
                txtLicenseInfo.SelectionColor = Color.FromKnownColor(KnownColor.ControlText)
                ' In the 1041 branch nothing is inserted when _resourceManager is Nothing, so the
                ' box stays empty. The same guard recurs below, where controls keep whatever text
                ' they already had.
                If _languageId = 1041 Then
                    If Not _resourceManager Is Nothing Then
                        ' The first insert adds the heading and a blank line. The second is
                        ' appended after it because the caret now sits at the end.
                        txtLicenseInfo.SelectedText = _resourceManager.GetString(StringTable.LoadText031()) _
                        & System.Environment.NewLine & System.Environment.NewLine
                        txtLicenseInfo.SelectedText = _resourceManager.GetString(StringTable.LoadText030())
                    End If
                Else
                    txtLicenseInfo.SelectedText = StringTable.TextAt34768Len124() _
                    & System.Environment.NewLine & System.Environment.NewLine
                    txtLicenseInfo.SelectedText = StringTable.TextAt27324Len306()
                End If
            Else
                ' A present code with an expired evaluation period takes this branch whatever the
                ' code's value, so none of the code-specific panels below are shown.
                If _evaluation.IsEvalPeriodExpired Then
                    pnlExpiration.Visible = True
                    pnlExpiration.BringToFront()
                    ' strDesc is reset so that, in the 1041 branch without a resource manager, the
                    ' insert at the SelectedText step below adds an empty string rather than stale
                    ' text.
                    strDesc = ""
                    txtLicenseInfo.Text = ""
                    If _languageId = 1041 Then
                        If Not _resourceManager Is Nothing Then
                            strDesc = _resourceManager.GetString(StringTable.LoadText029()) & StringTable.WordSeparator() & ProductName _
                                & StringTable.WordSeparator() & _resourceManager.GetString(StringTable.LoadText028())
                        End If
                    Else
                        strDesc = StringTable.TextAt21244Len10() & ProductName _
                        & StringTable.TextAt20852Len26()
                    End If
                    ' The heading is written in bold red. The font and colour are switched back
                    ' before the body is inserted, so only this first run carries them.
                    txtLicenseInfo.SelectionFont = objBoldFont
                    txtLicenseInfo.SelectionColor = Color.Red
                    txtLicenseInfo.SelectedText = strDesc

                    If _languageId = 1041 Then
                        If Not _resourceManager Is Nothing Then
                            ' The body begins with two line breaks so that it sits under the bold
                            ' heading rather than running on from it.
                            strDesc = System.Environment.NewLine & System.Environment.NewLine _
                            & _resourceManager.GetString(StringTable.TextAt3038Len94()) & System.Environment.NewLine _
                            & System.Environment.NewLine
                            strDesc = strDesc & _resourceManager.GetString(StringTable.TextAt17276Len94())
                        End If
                    Else
                        strDesc = System.Environment.NewLine & System.Environment.NewLine _
                        & StringTable.TextAt39592Len180() & System.Environment.NewLine _
                        & System.Environment.NewLine
                        strDesc = strDesc & StringTable.TextAt10992Len180()
                    End If

                    ' These are reset before the insert. Otherwise the body would inherit the bold
                    ' red style of the heading run.
                    txtLicenseInfo.SelectionFont = objBaseFont
                    txtLicenseInfo.SelectionColor = Color.FromKnownColor(KnownColor.ControlText)
                    txtLicenseInfo.SelectedText = strDesc
                    ' The upgrade button gets the same caption and Tag here as in the evaluation
                    ' branch.
                    cmdUpgrade.Text = StringTable.TextAt28710Len24()
                    cmdUpgrade.Tag = StringTable.TextAt44842Len42()

                Else
                    ' Exactly five codes lead into the details branches. Three of them fill
                    ' PnlNFRConsultingLicenseDetails and two fill PnlLicenseDetails. The one
                    ' tested in the ElseIf below leads to the evaluation panel. Any other code
                    ' reaches no panel-filling code at all.
                    If (LicenseCode = StringTable.DecodeAt6134Len26()) Or (LicenseCode = StringTable.DecodeAt4924Len28()) Or _
                    (LicenseCode = StringTable.DecodeAt2804Len22()) Or (LicenseCode = StringTable.DecodeAt6072Len36()) Or _
                    (LicenseCode = StringTable.DecodeAt2468Len24()) Then

                        ' This block and the two after it write to the same controls of
                        ' PnlNFRConsultingLicenseDetails. They differ only in the code they test
                        ' and, in the third, the prefix text.
                        If (LicenseCode = StringTable.DecodeAt2804Len22()) Then
                            PnlNFRConsultingLicenseDetails.Visible = True
                            PnlNFRConsultingLicenseDetails.BringToFront()
                            ' The type text is the edition, then StringTable.LoadText045(), then
                            ' ProductName. When _licenseEdition is empty it is ProductName alone.
                            If Not _licenseEdition = "" Then
                                txtNFRCLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                            Else
                                txtNFRCLicenseType.Text = ProductName
                            End If
                            txtNFRCLicenseto.Text = _licensedTo
                            ' When LicenseManager.blnInPriorActivationDate is set, the description
                            ' is prefixed with a StringTable text and the display form of
                            ' _validFromDate. The two parts are joined by TextAt7742Len10.
                            If LicenseManager.blnInPriorActivationDate Then
                                txtNFRCDescription.Text = StringTable.TextAt42944Len190() & LicenseManager.GetDateToDisplay(_validFromDate) & StringTable.TextAt7742Len10() & _description.Trim
                            Else
                                txtNFRCDescription.Text = _description.Trim
                            End If
                            strSubAssemblyExpiryDate = ""
                            ' An empty or null expiry date from _evaluation hides the validity and
                            ' remaining-day fields. A non-empty one shows them.
                            strSubAssemblyExpiryDate = _evaluation.GetSubscriptionExpiryDate(LicenseManager.gstrModuleName)
                            If Not String.IsNullOrEmpty(strSubAssemblyExpiryDate) Then
                                lblNFRCValidFrom.Visible = True
                                txtNFRCValidFrom.Visible = True
                                lblNFRCValidTo.Visible = True
                                txtNFRCValidTo.Visible = True
                                If _languageId = 1041 Then
                                    If Not _resourceManager Is Nothing Then
                                        ' Resource strings get StringTable.LabelSuffix() appended.
                                        ' The StringTable texts in the other branch are used as
                                        ' they are.
                                        lblNFRCValidFrom.Text = _resourceManager.GetString(StringTable.LoadText011()) & StringTable.LabelSuffix()
                                        lblNFRCValidTo.Text = _resourceManager.GetString(StringTable.LoadText010()) & StringTable.LabelSuffix()
                                    End If
                                Else
                                    lblNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                    lblNFRCValidTo.Text = StringTable.TextAt4258Len24()
                                End If
                                lblNFRCRemainingDays.Visible = True
                                txtNFRCRemainingDays.Visible = True

                                ' Both outcomes of the expiry test compute the day count the same
                                ' way, from the expiry date string. txtNFRCRemainingDays therefore
                                ' shows whatever GetRemainingMaintenanceOrSubscriptionPeriod
                                ' returns, expired or not.
                                If Not _evaluation.IsSubscriptionExpired(LicenseManager.gstrModuleName) Then
                                    inumRemainingDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubAssemblyExpiryDate)
                                    txtNFRCRemainingDays.Text = CStr(inumRemainingDays)
                                Else
                                    inumRemainingDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubAssemblyExpiryDate)
                                    txtNFRCRemainingDays.Text = CStr(inumRemainingDays)
                                End If
                                ' The shown dates come from the _validFromDate and _validToDate
                                ' fields, not from the expiry string read above. They are
                                ' formatted by LicenseManager for the current culture.
                                txtNFRCValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(_validFromDate)
                                txtNFRCValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(_validToDate)
                            Else
                                ' The labels are set back to the StringTable texts even though
                                ' they are hidden here. If they are later shown in the non-1041
                                ' path, they already carry the default wording.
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
                        'Added new license type NFRC for providing NFR Consulting License
                        If (LicenseCode = StringTable.DecodeAt2468Len24()) Then
                            ' This repeats the fill above for the code from
                            ' StringTable.DecodeAt2468Len24(), with its own local for the expiry
                            ' date string.
                            PnlNFRConsultingLicenseDetails.Visible = True
                            PnlNFRConsultingLicenseDetails.BringToFront()
                            If Not _licenseEdition = "" Then
                                txtNFRCLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                            Else
                                txtNFRCLicenseType.Text = ProductName
                            End If
                            txtNFRCLicenseto.Text = _licensedTo
                            If LicenseManager.blnInPriorActivationDate Then
                                txtNFRCDescription.Text = StringTable.TextAt42944Len190() & LicenseManager.GetDateToDisplay(_validFromDate) & StringTable.TextAt7742Len10() & _description.Trim
                            Else
                                txtNFRCDescription.Text = _description.Trim
                            End If
                            strSubAssemblyExpiryDateNFRCC = ""
                            ' The expiry date is again read for LicenseManager.gstrModuleName. The
                            ' same module name is used in every branch.
                            strSubAssemblyExpiryDateNFRCC = _evaluation.GetSubscriptionExpiryDate(LicenseManager.gstrModuleName)
                            If Not String.IsNullOrEmpty(strSubAssemblyExpiryDateNFRCC) Then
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

                                If Not _evaluation.IsSubscriptionExpired(LicenseManager.gstrModuleName) Then
                                    inumRemainingDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubAssemblyExpiryDateNFRCC)
                                    txtNFRCRemainingDays.Text = CStr(inumRemainingDays)
                                Else
                                    inumRemainingDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubAssemblyExpiryDateNFRCC)
                                    txtNFRCRemainingDays.Text = CStr(inumRemainingDays)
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
                        'Code Modifications for user account provided for displaying the License Details

                        If (LicenseCode = StringTable.DecodeAt6072Len36()) Then
                            ' This is the third variant for StringTable.DecodeAt6072Len36(). When
                            ' blnInPriorActivationDate is set, the description prefix is
                            ' TextAt40228Len188 instead of TextAt42944Len190.
                            PnlNFRConsultingLicenseDetails.Visible = True
                            PnlNFRConsultingLicenseDetails.BringToFront()
                            If Not _licenseEdition = "" Then
                                txtNFRCLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                            Else
                                txtNFRCLicenseType.Text = ProductName
                            End If
                            txtNFRCLicenseto.Text = _licensedTo
                            If LicenseManager.blnInPriorActivationDate Then
                                txtNFRCDescription.Text = StringTable.TextAt40228Len188() & LicenseManager.GetDateToDisplay(_validFromDate) & StringTable.TextAt7742Len10() & _description.Trim
                            Else
                                txtNFRCDescription.Text = _description.Trim
                            End If
                            strSubAssemblyExpiryDateNFRCN = ""
                            ' An empty expiry string hides the validity and remaining-day
                            ' controls, just as in the two blocks above.
                            strSubAssemblyExpiryDateNFRCN = _evaluation.GetSubscriptionExpiryDate(LicenseManager.gstrModuleName)
                            If Not String.IsNullOrEmpty(strSubAssemblyExpiryDateNFRCN) Then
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

                                If Not _evaluation.IsSubscriptionExpired(LicenseManager.gstrModuleName) Then
                                    inumRemainingDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubAssemblyExpiryDateNFRCN)
                                    txtNFRCRemainingDays.Text = CStr(inumRemainingDays)
                                Else
                                    inumRemainingDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubAssemblyExpiryDateNFRCN)
                                    txtNFRCRemainingDays.Text = CStr(inumRemainingDays)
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
                            ' Unlike the two blocks above, this block fills the from and to dates
                            ' after the expiry test. They are filled even when no expiry date was
                            ' found, though the fields stay hidden in that case.
                            txtNFRCValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(_validFromDate)
                            txtNFRCValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(_validToDate)
                        Else
                            ' This is the Else of the previous test, so it is also reached for the
                            ' other two codes of the shared panel. For those two codes the
                            ' condition here is false and nothing more happens.
                            If (LicenseCode = StringTable.DecodeAt4924Len28()) Or (LicenseCode = StringTable.DecodeAt6134Len26()) Then
                                PnlLicenseDetails.Visible = True
                                PnlLicenseDetails.BringToFront()

                                ' Two dates drive this panel. strMaintBuffer receives the
                                ' maintenance expiry date and strExpireBuffer receives the
                                ' maintenance start date.
                                strMaintBuffer = ""
                                strExpireBuffer = ""
                                If _languageId = 1041 Then
                                    If Not _resourceManager Is Nothing Then
                                        ' In the 1041 path the caption comes from resources, and
                                        ' the label is moved to the same Y as txtMaintenanceStatus
                                        ' while keeping its X.
                                        lblSubscriptionOrMaintenance.Text = _resourceManager.GetString(StringTable.TextAt28054Len70())
                                        ptValueInTextbox = txtMaintenanceStatus.Location
                                        lblSubscriptionOrMaintenance.Location = New System.Drawing _
                                        .Point(lblSubscriptionOrMaintenance.Location.X, ptValueInTextbox.Y)
                                    End If
                                Else
                                    lblSubscriptionOrMaintenance.Text = StringTable.TextAt19326Len44()
                                End If


                                strMaintBuffer = _evaluation.GetMaintenanceExpiryDate(LicenseManager.gstrModuleName)
                                strExpireBuffer = _evaluation.GetMaintenanceStartDate(LicenseManager.gstrModuleName)
                                If Not _licenseEdition = "" Then
                                    txtLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                                Else
                                    txtLicenseType.Text = ProductName
                                End If
                                ' A non-empty maintenance expiry date means maintenance is shown
                                ' as present (rdoYes checked, rdoNo disabled). An empty one takes
                                ' the Else branch, which checks rdoNo and hides the date and day
                                ' fields.
                                If Not String.IsNullOrEmpty(strMaintBuffer) Then
                                    rdoYes.Checked = True
                                    rdoYes.Enabled = True
                                    rdoNo.Enabled = False
                                    rdoNo.Checked = False
                                    ' These two captions are set from StringTable without checking
                                    ' _languageId. The 1041 path uses the same texts here.
                                    lblValidFrom.Text = StringTable.TextAt25904Len48()
                                    lblValidTo.Text = StringTable.TextAt4232Len50()
                                    lblExpiresOn.Visible = True
                                    txtExpiresOn.Visible = True
                                    txtExpiresOn.Text = LicenseManager.GetDateinCurrentCultureFormat(strMaintBuffer)
                                    ' The regular black style is applied first. Without it, a
                                    ' status left bold red by an earlier call would persist into
                                    ' an active maintenance display.
                                    txtMaintenanceStatus.Font = objBaseMaintFont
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
                                    ' Active maintenance shows the day count computed from the
                                    ' expiry date. Expired maintenance switches the status to bold
                                    ' red, puts a fixed StringTable text in place of the count,
                                    ' and flips the radio buttons to rdoNo.
                                    If Not _evaluation.IsMaintenanceExpired(LicenseManager.gstrModuleName) Then
                                        inumRemainingDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strMaintBuffer)
                                        txtRemainingDays.Text = CStr(inumRemainingDays)
                                    Else
                                        txtExpiresOn.Text = LicenseManager.GetDateinCurrentCultureFormat(strMaintBuffer)
                                        txtMaintenanceStatus.Font = objNewExpiryFont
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
                                        ' The fixed StringTable.TextAt412Len2() text replaces a
                                        ' computed value here, so no negative or stale count is
                                        ' shown for expired maintenance.
                                        txtRemainingDays.Text = StringTable.TextAt412Len2()
                                        rdoYes.Checked = False
                                        rdoYes.Enabled = False
                                        rdoNo.Enabled = True
                                        rdoNo.Checked = True

                                    End If
                                    ' The valid-from field shows the start date and the valid-to
                                    ' field shows the expiry date. Both strings pass through
                                    ' LicenseManager for culture formatting.
                                    txtValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(strExpireBuffer)
                                    txtValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(strMaintBuffer)
                                Else
                                    ' With no maintenance expiry date, every date and day field is
                                    ' hidden, and the status text is reset to the regular black
                                    ' style.
                                    lblExpiresOn.Visible = False
                                    txtExpiresOn.Visible = False
                                    rdoYes.Checked = False
                                    rdoYes.Enabled = False
                                    rdoNo.Enabled = True
                                    rdoNo.Checked = True
                                    lblValidFrom.Visible = False
                                    txtValidFrom.Visible = False
                                    lblValidTo.Visible = False
                                    txtValidTo.Visible = False
                                    lblValidFrom.Text = StringTable.TextAt10666Len22()
                                    lblValidTo.Text = StringTable.TextAt4258Len24()
                                    lblRemainingDays.Visible = False
                                    txtRemainingDays.Visible = False
                                    txtMaintenanceStatus.Font = objBaseMaintFont
                                    txtMaintenanceStatus.ForeColor = Color.Black
                                    If _languageId = 1041 Then
                                        If Not _resourceManager Is Nothing Then
                                            txtMaintenanceStatus.Text = _resourceManager.GetString(StringTable.TextAt14040Len76())
                                        End If
                                    Else
                                        txtMaintenanceStatus.Text = StringTable.TextAt18518Len8()
                                    End If
                                End If

                                ' These two fields are filled in every PnlLicenseDetails case,
                                ' after the maintenance block. The description is trimmed but
                                ' keeps the suffix added at the start.
                                txtLicensedto.Text = _licensedTo
                                txtDescription.Text = _description.Trim

                            End If
                        End If

                        ' This is reached for all five detail codes. Only the code from
                        ' StringTable.DecodeAt2804Len22() gets the TextAt28710Len24 caption, which
                        ' the expired and evaluation branches also use; the other four get
                        ' TextAt10268Len22. The Tag is the same for all five.
                        cmdUpgrade.Text = CStr(IIf(LicenseCode = StringTable.DecodeAt2804Len22(), _
                                StringTable.TextAt28710Len24(), _
                                StringTable.TextAt10268Len22()))
                        cmdUpgrade.Tag = StringTable.TextAt44842Len42()
                    ElseIf LicenseCode = StringTable.DecodeAt45514Len30() Then

                        ' The evaluation panel shows the configured duration, the current day
                        ' within it, and the days left. All three come from _evalDurationDays and
                        ' _evaluation.GetNthDay().
                        pnlEvaluation.Visible = True
                        pnlEvaluation.BringToFront()
                        txtEvalDuration.Text = CStr(_evalDurationDays)
                        If _languageId = 1041 Then
                            If Not _resourceManager Is Nothing Then
                                ' The current-day text is the day number, a separator word, and
                                ' the total. In the non-1041 path StringTable.DecodeAt1850Len8()
                                ' joins the two numbers instead.
                                txtCurrentDay.Text = CStr(_evaluation.GetNthDay()) & StringTable.WordSeparator() & _resourceManager.GetString(StringTable.TextAt36998Len64()) _
                                     & StringTable.WordSeparator() & CStr(_evalDurationDays)
                            End If
                        Else
                            txtCurrentDay.Text = CStr(_evaluation.GetNthDay()) & StringTable.DecodeAt1850Len8() _
                            & CStr(_evalDurationDays)
                        End If
                        ' The days left is the duration minus the current day. For example, a
                        ' duration of 30 on day 12 shows 18. Nothing clamps the result, so a day
                        ' past the duration gives a negative number.
                        txtEvalRemainingDays.Text = CStr((_evalDurationDays) - _evaluation.GetNthDay())
                        txtEvalLicenseType.Text = ProductName.Trim
                        ' Only this branch appends strIgnoredSubAssembly, trimmed, to the
                        ' description. _description itself is not trimmed here, unlike in the
                        ' other panels.
                        txtEvalDescription.Text = _description & strIgnoredSubAssembly.Trim

                        cmdUpgrade.Text = StringTable.TextAt28710Len24()
                        cmdUpgrade.Tag = StringTable.TextAt44842Len42()
                    End If
                End If

            End If

            ' This runs after every successful branch. The license agreement button is enabled
            ' only when the file named by StringTable.DecodeAt2160Len22() exists in the
            ' application's startup folder.
            cmdLicenseAgreement.Enabled = IO.File.Exists(IO.Path.Combine(Application.StartupPath, StringTable.DecodeAt2160Len22()))
        Catch err As Exception
            ' Any exception from the filling above lands here. The expiration panel is brought to
            ' the front, and panels made visible before the failure are not hidden.
            pnlExpiration.Visible = True
            pnlExpiration.BringToFront()
            txtLicenseInfo.SelectionColor = Color.FromKnownColor(KnownColor.ControlText)
            ' In the 1041 path only the resource message is inserted. In the other path the
            ' StringTable message is followed by a blank line before the error text.
            If _languageId = 1041 Then
                If Not _resourceManager Is Nothing Then
                    txtLicenseInfo.SelectedText = _resourceManager.GetString(StringTable.LoadText024())
                End If
            Else
                txtLicenseInfo.SelectedText = StringTable.TextAt41134Len126() _
                & System.Environment.NewLine & System.Environment.NewLine
            End If
            txtLicenseInfo.SelectionColor = Color.Red
            ' The exception message is appended in red after the explanatory text. The caret is at
            ' the end of txtLicenseInfo, so it follows whatever that box already held.
            txtLicenseInfo.SelectedText = err.Message
        End Try
    End Sub
End Class
End Namespace
