' Fills the About dialog's license area from fields the partial class shares, such as LicenseCode,
' _evaluation, _description, _languageId and _resourceManager, and handles the dialog's buttons.
' On load the dialog either builds one tab per module or uses the single-license layout, and in
' both cases then calls RefreshLicenseState. RefreshLicenseDisplay picks one panel to bring to the
' front by working through a chain of checks: an empty code, an expired evaluation, one of five
' StringTable codes, and then the evaluation code. Each visible string comes from _resourceManager
' when _languageId is 1041, or from StringTable otherwise. Activation refreshes the state before
' it notifies _evaluation. The folder button passes the old and new paths to a callback, and the
' stored folder changes only if that callback does not throw.
#Region "Imports Statements"

Imports System.IO
Imports System.Resources
Imports System.DirectoryServices
Imports App.Licensing
#End Region

Namespace ZalvaVik.Dialogs
Partial Public Class AboutDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes into whichever panel matches the current license state. The strdescription argument
    ''' is used only in the evaluation branch, where it is appended to _description. If LicenseCode
    ''' is non-empty, the evaluation has not expired, and the code matches none of the six
    ''' StringTable codes checked, no panel is touched, and only the license-agreement button is
    ''' updated.
    ''' </summary>
    Private Sub RefreshLicenseDisplay(ByVal strdescription As String)

        Dim strSingleLicenseInfo As String = ""
        ' The bold font is built from the agreement button's current font, so the red headline
        ' follows whatever size and family the designer set there.
        Dim fontLicenseAgreement As Font = cmdLicenseAgreement.Font
        Dim fontBoldLicenseAgreement As New Font(fontLicenseAgreement, FontStyle.Bold)
        ' These are the regular and bold variants of the maintenance status box's own font. The
        ' status box switches between them when maintenance is present or has expired.
        Dim fontMaintenanceStatus As New Font(txtSingleMaintanenceStatus.Font, FontStyle.Regular)
        Dim fontMaintenanceStatus_Red As New Font(fontMaintenanceStatus, FontStyle.Bold)
        ' This holds the most recently computed remaining days. Each branch overwrites it before
        ' showing it.
        Dim numDays As Integer = 0

        Try

            ' txtSingleLicenseInfo is written through SelectedText. Clearing it first puts the
            ' caret at the start, so each later SelectedText assignment appends in order, using
            ' the font and colour chosen just before it.
            txtSingleLicenseInfo.Text = "" 'Clear Out the Text

            ' _description is a field, not a local, so the check keeps the suffix from being
            ' appended again when this method runs more than once.
            If Not _description.EndsWith(StringTable.DescriptionSuffix()) Then
                _description = _description & StringTable.DescriptionSuffix()
            End If

            ' A null, empty or all-space code counts as unlicensed and shows two paragraphs on the
            ' expiration panel. When _languageId is 1041 and _resourceManager is Nothing, nothing
            ' is written and the box stays empty.
            If LicenseCode Is Nothing OrElse LicenseCode.Trim = "" Then
                pnlSingleExpiration.Visible = True
                pnlSingleExpiration.BringToFront()
                ' The colour is set before the text is inserted, because a RichTextBox applies
                ' SelectionColor to text inserted at the caret afterwards.
                txtSingleLicenseInfo.SelectionColor = Drawing.Color.FromKnownColor(KnownColor.ControlText)
                If _languageId = 1041 Then
                    If _resourceManager IsNot Nothing Then
                        txtSingleLicenseInfo.SelectedText = _resourceManager.GetString(StringTable.LoadText031()) & Environment.NewLine & Environment.NewLine
                        txtSingleLicenseInfo.SelectedText = _resourceManager.GetString(StringTable.LoadText030())
                    End If
                Else
                    txtSingleLicenseInfo.SelectedText = StringTable.TextAt34768Len124() & Environment.NewLine & Environment.NewLine
                    txtSingleLicenseInfo.SelectedText = StringTable.TextAt27324Len306()
                End If
            Else
                ' If things are good, collect data according to license type.
                If _evaluation.IsEvalPeriodExpired = True Then
                    ' An expired evaluation takes priority over any license code. It shows the
                    ' same panel as the unlicensed case, but with a bold red headline followed by
                    ' normal text.
                    pnlSingleExpiration.Visible = True
                    pnlSingleExpiration.BringToFront()
                    Dim strMessage As String = ""
                    txtSingleLicenseInfo.Text = ""
                    If _languageId = 1041 Then
                        If _resourceManager IsNot Nothing Then
                            ' If _resourceManager is Nothing, strMessage stays empty, so the
                            ' headline inserts nothing.
                            strMessage = _resourceManager.GetString(StringTable.LoadText029()) + StringTable.Separator() + ProductName + StringTable.Separator() + _resourceManager.GetString(StringTable.LoadText028())
                        End If

                    Else
                        strMessage = StringTable.TextAt21244Len10() + ProductName + StringTable.TextAt20852Len26()
                    End If

                    txtSingleLicenseInfo.SelectionFont = fontBoldLicenseAgreement
                    txtSingleLicenseInfo.SelectionColor = Drawing.Color.Red
                    txtSingleLicenseInfo.SelectedText = strMessage

                    If _languageId = 1041 Then
                        If _resourceManager IsNot Nothing Then
                            strMessage = Environment.NewLine & Environment.NewLine & _resourceManager.GetString(StringTable.TextAt3038Len94()) & Environment.NewLine & Environment.NewLine
                            strMessage = strMessage & _resourceManager.GetString(StringTable.TextAt17276Len94())
                        End If

                    Else
                        strMessage = Environment.NewLine & Environment.NewLine & StringTable.TextAt39592Len180() & Environment.NewLine & Environment.NewLine
                        strMessage = strMessage & StringTable.TextAt10992Len180()
                    End If

                    txtSingleLicenseInfo.SelectionFont = fontLicenseAgreement
                    txtSingleLicenseInfo.SelectionColor = Drawing.Color.FromKnownColor(KnownColor.ControlText)

                    txtSingleLicenseInfo.SelectedText = strMessage

                    ' The upgrade button's text and Tag are set here. OnUpgradeClicked acts only
                    ' when the text equals one of two StringTable values, and it uses Tag as its
                    ' fallback target.
                    cmdUpgrade.Text = StringTable.TextAt28710Len24()
                    cmdUpgrade.Tag = StringTable.TextAt44842Len42()
                Else
                    ' Five codes share this branch. Three of them fill the NFRC panel and two fill
                    ' the single-license details panel. The checks use Or rather than OrElse, so
                    ' every comparison is evaluated, which only matters for cost.
                    If LicenseCode = StringTable.DecodeAt6134Len26() _
                                Or LicenseCode = StringTable.DecodeAt4924Len28() _
                                Or LicenseCode = StringTable.DecodeAt2804Len22() _
                                Or LicenseCode = StringTable.DecodeAt6072Len36() _
                                Or LicenseCode = StringTable.DecodeAt2468Len24() Then

                        ' The blocks for the codes from DecodeAt2804Len22 and DecodeAt2468Len24
                        ' are separate If statements and fill the panel identically. The block for
                        ' DecodeAt6072Len36 differs only in its description prefix and where it
                        ' fills the dates.
                        If LicenseCode = StringTable.DecodeAt2804Len22() Then
                            PnlSingleNFRConsultingLicenseDetails.Visible = True
                            PnlSingleNFRConsultingLicenseDetails.BringToFront()
                            ' With a non-empty edition, the type reads edition, then the
                            ' LoadText045 value, then ProductName. Otherwise it is just
                            ' ProductName.
                            If _licenseEdition <> "" Then
                                txtSingleNFRCLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                            Else
                                txtSingleNFRCLicenseType.Text = ProductName
                            End If
                            txtSingleNFRCLicensedTo.Text = _licensedTo
                            ' During the prior-activation window, the description is prefixed with
                            ' a StringTable text and the display form of _validFromDate, so the
                            ' user sees the date the license starts.
                            If LicenseManager.blnInPriorActivationDate Then
                                txtSingleNFRCDescription.Text = StringTable.TextAt42944Len190() & LicenseManager.GetDateToDisplay(_validFromDate) & StringTable.TextAt7742Len10() & _description.Trim()
                            Else
                                txtSingleNFRCDescription.Text = _description.Trim()
                            End If

                            Dim strSubscriptionExpiryDate As String = ""
                            ' An empty expiry result means there is no subscription. In that case
                            ' the date and remaining-days fields are hidden in the Else below,
                            ' rather than left showing old values.
                            strSubscriptionExpiryDate = _evaluation.GetSubscriptionExpiryDate("")
                            If Not String.IsNullOrEmpty(strSubscriptionExpiryDate) Then
                                lblSingleNFRCValidFrom.Visible = True
                                txtSingleNFRCValidFrom.Visible = True
                                lblSingleNFRCValidTo.Visible = True
                                txtSingleNFRCValidTo.Visible = True
                                If _languageId = 1041 Then
                                    If _resourceManager IsNot Nothing Then
                                        lblSingleNFRCValidFrom.Text = _resourceManager.GetString(StringTable.LoadText011())
                                        lblSingleNFRCValidTo.Text = _resourceManager.GetString(StringTable.LoadText010())
                                    End If
                                Else
                                    lblSingleNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                    lblSingleNFRCValidTo.Text = StringTable.TextAt4258Len24()
                                End If

                                lblSingleNFRCRemainingDays.Visible = True
                                txtSingleNFRCRemainingDays.Visible = True
                                ' Remaining days are computed and shown the same way whether or
                                ' not the subscription has expired. Assigning the Integer to Text
                                ' depends on VB's implicit conversion to String.
                                If _evaluation.IsSubscriptionExpired("") = False Then
                                    numDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubscriptionExpiryDate)
                                    txtSingleNFRCRemainingDays.Text = numDays
                                Else
                                    numDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubscriptionExpiryDate)
                                    txtSingleNFRCRemainingDays.Text = numDays
                                End If
                                txtSingleNFRCValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(_validFromDate)
                                txtSingleNFRCValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(_validToDate)
                            Else
                                ' The labels are still reset to the StringTable texts while
                                ' hidden, so a later refresh that shows them without a resource
                                ' manager keeps readable captions.
                                lblSingleNFRCValidFrom.Visible = False
                                txtSingleNFRCValidFrom.Visible = False
                                lblSingleNFRCValidTo.Visible = False
                                txtSingleNFRCValidTo.Visible = False
                                lblSingleNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                lblSingleNFRCValidTo.Text = StringTable.TextAt4258Len24()
                                lblSingleNFRCRemainingDays.Visible = False
                                txtSingleNFRCRemainingDays.Visible = False
                            End If
                        End If

                        If LicenseCode = StringTable.DecodeAt2468Len24() Then
                            PnlSingleNFRConsultingLicenseDetails.Visible = True
                            PnlSingleNFRConsultingLicenseDetails.BringToFront()
                            If _licenseEdition <> "" Then
                                txtSingleNFRCLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                            Else
                                txtSingleNFRCLicenseType.Text = ProductName
                            End If
                            txtSingleNFRCLicensedTo.Text = _licensedTo

                            If LicenseManager.blnInPriorActivationDate Then
                                txtSingleNFRCDescription.Text = StringTable.TextAt42944Len190() & LicenseManager.GetDateToDisplay(_validFromDate) & StringTable.TextAt7742Len10() & _description.Trim()
                            Else
                                txtSingleNFRCDescription.Text = _description.Trim()
                            End If

                            Dim strSubscriptionExpiryDate As String = ""
                            strSubscriptionExpiryDate = _evaluation.GetSubscriptionExpiryDate("")

                            If Not String.IsNullOrEmpty(strSubscriptionExpiryDate) Then
                                lblSingleNFRCValidFrom.Visible = True
                                txtSingleNFRCValidFrom.Visible = True
                                lblSingleNFRCValidTo.Visible = True
                                txtSingleNFRCValidTo.Visible = True
                                If _languageId = 1041 Then
                                    If _resourceManager IsNot Nothing Then
                                        lblSingleNFRCValidFrom.Text = _resourceManager.GetString(StringTable.LoadText011())
                                        lblSingleNFRCValidTo.Text = _resourceManager.GetString(StringTable.LoadText010())
                                    End If
                                Else
                                    lblSingleNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                    lblSingleNFRCValidTo.Text = StringTable.TextAt4258Len24()
                                End If

                                lblSingleNFRCRemainingDays.Visible = True
                                txtSingleNFRCRemainingDays.Visible = True
                                If _evaluation.IsSubscriptionExpired("") = False Then
                                    numDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubscriptionExpiryDate)
                                    txtSingleNFRCRemainingDays.Text = numDays
                                Else
                                    numDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubscriptionExpiryDate)
                                    txtSingleNFRCRemainingDays.Text = numDays
                                End If
                                txtSingleNFRCValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(_validFromDate)
                                txtSingleNFRCValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(_validToDate)
                            Else
                                lblSingleNFRCValidFrom.Visible = False
                                txtSingleNFRCValidFrom.Visible = False
                                lblSingleNFRCValidTo.Visible = False
                                txtSingleNFRCValidTo.Visible = False
                                lblSingleNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                lblSingleNFRCValidTo.Text = StringTable.TextAt4258Len24()
                                lblSingleNFRCRemainingDays.Visible = False
                                txtSingleNFRCRemainingDays.Visible = False
                            End If
                        End If

                        If LicenseCode = StringTable.DecodeAt6072Len36() Then
                            PnlSingleNFRConsultingLicenseDetails.Visible = True
                            PnlSingleNFRConsultingLicenseDetails.BringToFront()
                            If _licenseEdition <> "" Then
                                txtSingleNFRCLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                            Else
                                txtSingleNFRCLicenseType.Text = ProductName
                            End If
                            txtSingleNFRCLicensedTo.Text = _licensedTo
                            If LicenseManager.blnInPriorActivationDate Then
                                ' This code uses TextAt40228Len188 as the prior-activation prefix,
                                ' instead of the TextAt42944Len190 used by the other two NFRC
                                ' codes.
                                txtSingleNFRCDescription.Text = StringTable.TextAt40228Len188() & LicenseManager.GetDateToDisplay(_validFromDate) & StringTable.TextAt7742Len10() & _description.Trim()
                            Else
                                txtSingleNFRCDescription.Text = _description.Trim()
                            End If

                            Dim strSubscriptionExpiryDate As String = ""
                            strSubscriptionExpiryDate = _evaluation.GetSubscriptionExpiryDate("")
                            If Not String.IsNullOrEmpty(strSubscriptionExpiryDate) Then
                                lblSingleNFRCValidFrom.Visible = True
                                txtSingleNFRCValidFrom.Visible = True
                                lblSingleNFRCValidTo.Visible = True
                                txtSingleNFRCValidTo.Visible = True
                                If _languageId = 1041 Then
                                    ' IsNothing here performs the same check as IsNot Nothing in
                                    ' the sibling branches.
                                    If Not (IsNothing(_resourceManager)) Then
                                        lblSingleNFRCValidFrom.Text = _resourceManager.GetString(StringTable.LoadText011())
                                        lblSingleNFRCValidTo.Text = _resourceManager.GetString(StringTable.LoadText010())
                                    End If

                                Else
                                    lblSingleNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                    lblSingleNFRCValidTo.Text = StringTable.TextAt4258Len24()
                                End If

                                lblSingleNFRCRemainingDays.Visible = True
                                txtSingleNFRCRemainingDays.Visible = True
                                If _evaluation.IsSubscriptionExpired("") = False Then
                                    numDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubscriptionExpiryDate)
                                    txtSingleNFRCRemainingDays.Text = numDays
                                Else
                                    numDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strSubscriptionExpiryDate)
                                    txtSingleNFRCRemainingDays.Text = numDays
                                End If
                            Else
                                lblSingleNFRCValidFrom.Visible = False
                                txtSingleNFRCValidFrom.Visible = False
                                lblSingleNFRCValidTo.Visible = False
                                txtSingleNFRCValidTo.Visible = False
                                lblSingleNFRCValidFrom.Text = StringTable.TextAt10666Len22()
                                lblSingleNFRCValidTo.Text = StringTable.TextAt4258Len24()
                                lblSingleNFRCRemainingDays.Visible = False
                                txtSingleNFRCRemainingDays.Visible = False
                            End If
                            ' Unlike the two NFRC blocks above, this one fills the validity boxes
                            ' after the If, so they receive dates even when the subscription
                            ' branch has hidden them.
                            txtSingleNFRCValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(_validFromDate)
                            txtSingleNFRCValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(_validToDate)
                        ElseIf LicenseCode = StringTable.DecodeAt4924Len28() Or LicenseCode = StringTable.DecodeAt6134Len26() Then
                            PnlSingleLicenseDetails.Visible = True
                            PnlSingleLicenseDetails.BringToFront()
                            ' Says if Maintainence Period is Present Or Not
                            Dim strMaintExpires As String = ""
                            Dim strMaintValidFrom As String = ""
                            If _languageId = 1041 Then
                                If _resourceManager IsNot Nothing Then
                                    lblSingleSubscriptionOrMaintenance.Text = _resourceManager.GetString(StringTable.TextAt28054Len70())
                                    ' For language 1041, the caption is moved to the status box's
                                    ' Y coordinate while keeping its own X, so the two line up.
                                    Dim objPoint1 As Point = txtSingleMaintanenceStatus.Location
                                    lblSingleSubscriptionOrMaintenance.Location = New Point(lblSingleSubscriptionOrMaintenance.Location.X, objPoint1.Y)
                                End If

                            Else
                                lblSingleSubscriptionOrMaintenance.Text = StringTable.TextAt19326Len44()
                            End If

                            ' Both maintenance dates are fetched up front. The expiry string
                            ' decides whether the maintenance section is shown, and the start
                            ' string is used only for the Valid From box.
                            strMaintExpires = _evaluation.GetMaintenanceExpiryDate("")
                            strMaintValidFrom = _evaluation.GetMaintenanceStartDate("")

                            If _licenseEdition <> "" Then
                                txtSingleLicenseType.Text = _licenseEdition & StringTable.LoadText045() & ProductName
                            Else
                                txtSingleLicenseType.Text = ProductName
                            End If

                            ' Present maintenance checks and enables Yes and disables No. The
                            ' expired sub-branch below flips the radio buttons back if the period
                            ' has already ended.
                            If Not String.IsNullOrEmpty(strMaintExpires) Then
                                rdoSingleYes.Checked = True
                                rdoSingleYes.Enabled = True
                                rdoSingleNO.Enabled = False
                                rdoSingleNO.Checked = False
                                lblSingleExpiresOn.Visible = True
                                txtSingleExpiresOn.Visible = True
                                ' The regular font and black colour are restored first, because an
                                ' earlier refresh may have left the box bold and red.
                                txtSingleMaintanenceStatus.Font = fontMaintenanceStatus
                                txtSingleMaintanenceStatus.ForeColor = Drawing.Color.Black

                                If _languageId = 1041 Then
                                    If _resourceManager IsNot Nothing Then
                                        txtSingleMaintanenceStatus.Text = _resourceManager.GetString(StringTable.TextAt29040Len76())
                                        lblSingleExpiresOn.Text = _resourceManager.GetString(StringTable.TextAt8402Len60())

                                    End If
                                Else
                                    txtSingleMaintanenceStatus.Text = StringTable.TextAt22664Len18()
                                    lblSingleExpiresOn.Text = StringTable.TextAt18676Len22()
                                End If

                                txtSingleExpiresOn.Text = LicenseManager.GetDateinCurrentCultureFormat(strMaintExpires)

                                ' Remaining days are calculated only while maintenance is active.
                                ' Once expired, the box gets the fixed TextAt412Len2 value
                                ' instead, and the status turns bold red.
                                If _evaluation.IsMaintenanceExpired("") = False Then
                                    numDays = _evaluation.GetRemainingMaintenanceOrSubscriptionPeriod(strMaintExpires)
                                    txtSingleRemainingDays.Text = numDays
                                Else
                                    txtSingleMaintanenceStatus.Font = fontMaintenanceStatus_Red
                                    txtSingleMaintanenceStatus.ForeColor = Drawing.Color.Red

                                    If _languageId = 1041 Then
                                        If _resourceManager IsNot Nothing Then

                                            txtSingleMaintanenceStatus.Text = _resourceManager.GetString(StringTable.TextAt18122Len76())
                                            txtSingleRemainingDays.Text = StringTable.TextAt412Len2()
                                            lblSingleExpiresOn.Text = _resourceManager.GetString(StringTable.TextAt23794Len60())
                                        End If
                                    Else
                                        txtSingleMaintanenceStatus.Text = StringTable.TextAt14710Len14()
                                        txtSingleRemainingDays.Text = StringTable.TextAt412Len2()
                                        lblSingleExpiresOn.Text = StringTable.TextAt14710Len22()
                                    End If

                                    txtSingleExpiresOn.Text = LicenseManager.GetDateinCurrentCultureFormat(strMaintExpires)
                                    rdoSingleYes.Checked = False
                                    rdoSingleYes.Enabled = False
                                    rdoSingleNO.Enabled = True
                                    rdoSingleNO.Checked = True
                                End If
                                ' These are filled only when an expiry date exists. The Else
                                ' branch hides the same boxes, so there is no need to clear them.
                                txtSingleValidFrom.Text = LicenseManager.GetDateinCurrentCultureFormat(strMaintValidFrom)
                                txtSingleValidTo.Text = LicenseManager.GetDateinCurrentCultureFormat(strMaintExpires)
                            Else
                                lblSingleExpiresOn.Visible = False
                                txtSingleExpiresOn.Visible = False
                                txtSingleMaintanenceStatus.Font = fontMaintenanceStatus
                                txtSingleMaintanenceStatus.ForeColor = Drawing.Color.Black

                                If _languageId = 1041 Then
                                    If _resourceManager IsNot Nothing Then
                                        txtSingleMaintanenceStatus.Text = _resourceManager.GetString(StringTable.TextAt14040Len76())
                                    End If
                                Else
                                    txtSingleMaintanenceStatus.Text = StringTable.TextAt18518Len8()
                                End If

                                ' With no maintenance, No is checked and Yes is disabled. The
                                ' validity and remaining-days rows are hidden together so no
                                ' partial date block shows.
                                rdoSingleYes.Checked = False
                                rdoSingleYes.Enabled = False
                                rdoSingleNO.Enabled = True
                                rdoSingleNO.Checked = True
                                lblSingleValidFrom.Visible = False
                                txtSingleValidFrom.Visible = False
                                lblSingleValidTo.Visible = False
                                txtSingleValidTo.Visible = False
                                lblSingleRemainingDays.Visible = False
                                txtSingleRemainingDays.Visible = False
                            End If

                            txtSingleLicensedto.Text = _licensedTo
                            txtSingleDescription.Text = _description.Trim()
                        End If
                        ' The button text depends on the code: the DecodeAt2804Len22 code gets
                        ' TextAt28710Len24 and the other four get TextAt10268Len22.
                        ' OnUpgradeClicked accepts both, so either way the button stays active.
                        cmdUpgrade.Text = IIf(LicenseCode = StringTable.DecodeAt2804Len22(), StringTable.TextAt28710Len24(), StringTable.TextAt10268Len22())
                        cmdUpgrade.Tag = StringTable.TextAt44842Len42()
                    ElseIf LicenseCode = StringTable.DecodeAt45514Len30() Then
                        pnlSingleEvaluation.Visible = True
                        pnlSingleEvaluation.BringToFront()
                        txtSingleEvalDuration.Text = CStr(_evalDurationDays)
                        If _languageId = 1041 Then
                            If _resourceManager IsNot Nothing Then
                                ' If _resourceManager is Nothing, the current-day box keeps its
                                ' previous text, while the other evaluation boxes are still
                                ' filled.
                                txtSingleCurrentDay.Text = CStr(_evaluation.GetNthDay()) & StringTable.Separator() & _resourceManager.GetString(StringTable.TextAt36998Len64()) & StringTable.Separator() & CStr(_evalDurationDays)
                            End If
                        Else
                            txtSingleCurrentDay.Text = CStr(_evaluation.GetNthDay()) & StringTable.DecodeAt1850Len8() & CStr(_evalDurationDays)
                        End If

                        ' The remaining count is duration minus the current day. For example, with
                        ' a 30-day duration on day 12 this shows 18. It is not clamped, so a day
                        ' past the duration gives a negative number.
                        txtSingleEvalRemainingDays.Text = CStr(_evalDurationDays - _evaluation.GetNthDay())
                        txtSingleEvalLicenseType.Text = ProductName.Trim
                        txtSingleEvalDescription.Text = _description & strdescription.Trim()
                        cmdUpgrade.Text = StringTable.TextAt28710Len24()
                        cmdUpgrade.Tag = StringTable.TextAt44842Len42()
                    End If
                End If
            End If
            'Enable License agreement if file exists in product
            cmdLicenseAgreement.Enabled = System.IO.File.Exists(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, StringTable.DecodeAt2160Len22()))
        Catch ex As Exception
            ' Any exception raised while filling the panels lands on the expiration panel. A fixed
            ' message is followed by ex.Message in red, so the cause is visible to the user.
            pnlSingleExpiration.Visible = True
            pnlSingleExpiration.BringToFront()
            txtSingleLicenseInfo.SelectionColor = Drawing.Color.FromKnownColor(KnownColor.ControlText)

            If _languageId = 1041 Then
                If _resourceManager IsNot Nothing Then
                    txtSingleLicenseInfo.SelectedText = _resourceManager.GetString(StringTable.LoadText024())
                End If
            Else
                ' Only the StringTable message adds the two line breaks. With language 1041, the
                ' exception text follows the resource string directly.
                txtSingleLicenseInfo.SelectedText = StringTable.TextAt41134Len126() & Environment.NewLine & Environment.NewLine
            End If

            txtSingleLicenseInfo.SelectionColor = Drawing.Color.Red

            txtSingleLicenseInfo.SelectedText = ex.Message

        End Try

    End Sub


    Private Sub OnViewLicenseClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLicenseAgreement.Click
        ' Localized text is applied before ShowDialog, so the viewer opens already translated.
        ' Passing Me makes the About dialog its modal owner.
        Dim LicDlg As New LicenseViewerDialog(_languageId)
        LicDlg.ApplyLocalizedText()
        LicDlg.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' After a successful activation, RefreshLicenseState runs before
    ''' _evaluation.OnActivationComplete is notified. Any other dialog result leaves the state
    ''' unchanged.
    ''' </summary>
    Private Sub OnActivateClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRegister.Click
        Dim dlgResult As DialogResult
        Dim frmActivationDialog As New ActivationForm(_languageId)
        frmActivationDialog = New ActivationForm(_languageId)
        dlgResult = frmActivationDialog.ShowDialog
        If dlgResult = Windows.Forms.DialogResult.OK Then
            frmActivationDialog.Close()
            RefreshLicenseState()
            _evaluation.OnActivationComplete()
        End If
    End Sub
    ''' <summary>
    ''' The button text doubles as a mode check, because only the two texts that
    ''' RefreshLicenseDisplay assigns trigger an action. When eligible, the callback receives
    ''' IsEligibleforUpgrade. Otherwise the Tag string set by RefreshLicenseDisplay is passed to
    ''' Process.Start.
    ''' </summary>
    Private Sub OnUpgradeClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        If cmdUpgrade.Text = StringTable.TextAt10268Len22() Or cmdUpgrade.Text = StringTable.TextAt28710Len24() Then
            If _evaluation.IsEligibleforUpgrade Then
                If Not _upgradeCallback Is Nothing Then
                    _upgradeCallback.Invoke(_evaluation.IsEligibleforUpgrade)
                End If
            Else
                System.Diagnostics.Process.Start(cmdUpgrade.Tag)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the registration form modally. The license display is not refreshed afterwards.
    ''' </summary>
    Private Sub OnRegisterClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGetLicense.Click
        Dim frmRegistration As frmRegister = Nothing
        frmRegistration = New frmRegister(_languageId)
        frmRegistration.ShowDialog()
    End Sub

    Private Sub OnBrowseAppDataFolder(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdChangeAppDataFolder.Click

        ' The browser starts at the folder currently shown, so the user sees the present location
        ' first.
        AppDataFolderBrowserDialog.SelectedPath = ProgramDataTextBox.Text

        Dim selectedAppDataFolder As DialogResult = AppDataFolderBrowserDialog.ShowDialog()

        ' Cancelling, or choosing the same path in a different case, changes nothing, because the
        ' comparison ignores case.
        If selectedAppDataFolder = DialogResult.OK AndAlso _
            Not (String.Equals(ProgramDataTextBox.Text, AppDataFolderBrowserDialog.SelectedPath, StringComparison.InvariantCultureIgnoreCase)) Then

            Dim newProgramDataPath As String

            ' A selection that already ends with the StringTable value followed by
            ' _appDataFolderName is kept as it is. Otherwise the folder name is appended, so
            ' choosing D:\Data gives D:\Data plus the folder name as a subfolder, and no double
            ' nesting occurs.
            If (AppDataFolderBrowserDialog.SelectedPath.EndsWith(StringTable.DecodeAt2158Len2() & _appDataFolderName, _
                    StringComparison.InvariantCultureIgnoreCase)) Then

                newProgramDataPath = AppDataFolderBrowserDialog.SelectedPath

            Else
                newProgramDataPath = Path.Combine(AppDataFolderBrowserDialog.SelectedPath, _appDataFolderName)
            End If

            ' The text box shows the new path before the callback runs, so it keeps showing it
            ' even if the callback throws and _appDataFolder stays on the old path.
            ProgramDataTextBox.Text = newProgramDataPath

            If Not _appDataFolderChangeCallback Is Nothing Then
                Try
                    ' The callback receives the old path first and the new path second. Any
                    ' exception it throws is shown to the user in an error box instead of
                    ' propagating.
                    _appDataFolderChangeCallback.Invoke(_appDataFolder, newProgramDataPath)
                    ' The stored folder moves to the new path only when the callback succeeds.
                    _appDataFolder = newProgramDataPath
                Catch ex2 As Exception
                    MessageBox.Show(Me, ex2.Message, ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

        End If

    End Sub

    Private Sub ShowAppDataFolderTip(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The balloon appears only when _isLoaded is set. It is both registered as the button's
        ' tooltip and shown once for 3000 milliseconds.
        If _isLoaded Then
            If _languageId = 1041 Then
                If _resourceManager IsNot Nothing Then
                    AppDataChangeFolderBaloonTip.SetToolTip(cmdChangeAppDataFolder, _resourceManager.GetString(StringTable.LoadText042()))
                    AppDataChangeFolderBaloonTip.Show(_resourceManager.GetString(StringTable.LoadText042()), cmdChangeAppDataFolder, 3000)

                End If

            Else
                AppDataChangeFolderBaloonTip.SetToolTip(cmdChangeAppDataFolder, StringTable.TextAt12134Len104())
                AppDataChangeFolderBaloonTip.Show(StringTable.TextAt12134Len104(), cmdChangeAppDataFolder, 3000)
            End If


        End If
    End Sub

    ''' <summary>
    ''' Pages are cleared first, so reloading never duplicates module tabs. Both layouts finish by
    ''' calling RefreshLicenseState.
    ''' </summary>
    Private Sub OnDialogLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strModuleName As String = String.Empty
        tabModules.TabPages.Clear()
        If _evaluation.IsModuleBased() Then
            pnlModules.Visible = True
            pnlNonModules.Visible = False
            pnlModules.BringToFront()
            LocalizeLicenseLabels()

            ' Each ModuleDetails key becomes one tab, titled as the key, then the DecodeAt20Len4
            ' value, then that key's value.
            For Each strKey As String In _evaluation.ModuleDetails.Keys
                strModuleName = strKey & StringTable.DecodeAt20Len4() & _evaluation.ModuleDetails(strKey)
                tabModules.TabPages.Add(strModuleName)
            Next

            ' The same four panel instances are added to each page. In WinForms a control has one
            ' parent, so each Add moves the panels, and after the loop they sit on the last page.
            For Each modulePage As TabPage In tabModules.TabPages
                modulePage.Controls.Add(PnlLicenseDetails)
                modulePage.Controls.Add(pnlEvaluation)
                modulePage.Controls.Add(pnlExpiration)
                modulePage.Controls.Add(PnlNFRConsultingLicenseDetails)
            Next

            ' The tab handler is called directly with tabModules as the sender, so the first
            ' module's details are filled without waiting for a tab change.
            RefreshLicenseTab(tabModules, New System.EventArgs)
        Else
            ' The single-license layout localizes its own labels and shows the non-module panel
            ' instead of the tabs.
            LocalizeSingleLicenseLabels()
            pnlModules.Visible = False
            pnlNonModules.Visible = True
            pnlNonModules.BringToFront()
        End If

        RefreshLicenseState()
    End Sub

End Class
End Namespace
