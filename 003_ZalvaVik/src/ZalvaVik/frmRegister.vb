' Runs a product registration form that collects contact, company, email, phone, transaction and
' computer-name details, then sends them as a message. The constructor picks a resource set from
' the language code; that code and resource manager then decide the text of labels, validation
' tooltips and the message body. On Submit, CheckFormData validates the fields in order, then the
' message text is built and passed to Process.Start. If anything in that path throws, SendEMail
' opens a SendMailForm dialog preloaded with the same data. On Shown, the computer-name field is
' filled from LicenseManager, and the phone boxes filter keystrokes to digits.
Imports System.Runtime.InteropServices
Imports System.drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Resources
Imports System.Reflection
Imports App.Licensing
Imports App.Licensing.LicenseManager
Namespace ZalvaVik
Partial Public Class frmRegister
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Result codes for SendEMail; None is the starting value, replaced by Success, Cancel or
    ''' Failure depending on how the dialog ends.
    ''' </summary>
    Private Enum EMailStaus
        Failure = 1
        Success = 0
        None = -1
        OK = 2
        Cancel = 3
    End Enum

    ''' <summary>
    ''' SMTP server and sender address start as Nothing and are set only from a SendMailForm that
    ''' closed without Cancel, so a later SendEMail call on the same form reuses them.
    ''' </summary>
    Private mstrSMTPServerName As String
    Private mstrFromAddress As String
    Dim strMailToAddress As String
    ''' <summary>
    ''' Despite its name, True means the last key pressed must be rejected; KeyDown sets it and
    ''' KeyPress reads it for the same keystroke.
    ''' </summary>
    Private bIsNumeric As Boolean = False
    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, which skips all localization and
    ''' leaves the designer text on the controls.
    ''' </summary>
    Private resourceManager As ResourceManager = Nothing
    ''' <summary>
    ''' Zero with the parameterless constructor, so every language check then takes the non-1041
    ''' branch.
    ''' </summary>
    Private lLanguageCode As Short
    ' Default Constructor
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    'Constructor
    Public Sub New(ByVal LanguageCode As Short)
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'This class uses the resource file to display the WinForm controls text 
        'in the appropriate language.
        If LanguageCode = 1041 Then
            resourceManager = New ResourceManager(StringTable.LoadResourceNameJapanese(), Assembly.GetExecutingAssembly())
            ' For 1041 the title puts the product short name before the localized caption; the
            ' other branch reverses that order.
            Me.Text = LicenseManager.gstrProductShortName & StringTable.LoadSeparator() & resourceManager.GetString(StringTable.LoadText067())
        Else
            resourceManager = New ResourceManager(StringTable.LoadResourceNameDefault(), Assembly.GetExecutingAssembly())
            Me.Text = resourceManager.GetString(StringTable.LoadText067()) & StringTable.LoadSeparator() & LicenseManager.gstrProductShortName
        End If
        ' Stored after the title is set, and read later by validation, message building and the
        ' SendMailForm constructor.
        lLanguageCode = LanguageCode
        LocalizeWinFormControlText()
    End Sub
    'This class uses the resource file to display the WinForm controls text 
    'in the appropriate language.
    Private Sub LocalizeWinFormControlText()
        ' Guards against the parameterless constructor path, where no resource set was loaded.
        If Not IsNothing(Me.resourceManager) Then

            Me.lblProductBanner.Text = resourceManager.GetString(StringTable.LoadText087())

            Me.lblContactName.Text = resourceManager.GetString(StringTable.LoadText088())
            Me.lblCompanyName.Text = resourceManager.GetString(StringTable.LoadText089())
            Me.lblEmailID.Text = resourceManager.GetString(StringTable.LoadText090())

            Me.lblExample.Text = resourceManager.GetString(StringTable.LoadText091())
            Me.lblOptional.Text = resourceManager.GetString(StringTable.LoadText092())

            Me.lblPhone.Text = resourceManager.GetString(StringTable.LoadText093())
            Me.lblPhoneExample.Text = resourceManager.GetString(StringTable.LoadText094())
            Me.lblTransaction.Text = resourceManager.GetString(StringTable.LoadText095())
            Me.lblFullComputerName.Text = resourceManager.GetString(StringTable.LoadText096())
            Me.lblLicenseType.Text = resourceManager.GetString(StringTable.LoadText097())
            Me.cmdSubmit.Text = resourceManager.GetString(StringTable.LoadText098())
            Me.btnCancel.Text = resourceManager.GetString(StringTable.LoadText099())
        End If
    End Sub
    Private Sub cmdSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSubmit.Click
        Dim strMsgbody As String
        ' Reset on every click so SendEMail starts from the StringTable address even if an earlier
        ' dialog returned a different one.
        strMailToAddress = StringTable.LoadText065()
        ' Nothing happens unless every required field passes; CheckFormData has already shown a
        ' tooltip on the first bad field.
        If Me.CheckFormData Then

            ' Both the normal path and the fallback restore the cursor and close the form, so the
            ' form closes after either route.
            Cursor.Current = Cursors.WaitCursor
            Try
                strMsgbody = ""
                If lLanguageCode = 1041 Then
                    If Not resourceManager Is Nothing Then
                        ' The CDbl conversions throw if either string is not numeric, and that
                        ' exception, like any other here, sends control to the SendEMail fallback
                        ' instead of the mailer.
                        strMsgbody = StringTable.LoadText066() & resourceManager.GetString(StringTable.LoadText067()) & CStr(CDbl(StringTable.LoadText068()) + CDbl(resourceManager.GetString(StringTable.LoadText069()))) & StringTable.LoadSeparator() & gstrProductLongName & StringTable.DecodeAt20Len4() & gstrProductVersion & StringTable.LoadText070() & resourceManager.GetString(StringTable.LoadText071()) & StringTable.LoadSeparator() & txtContactName.Text & StringTable.LoadText070() & resourceManager.GetString(StringTable.LoadText072()) & StringTable.LoadSeparator() & txtCompanyName.Text & StringTable.LoadText070() & resourceManager.GetString(StringTable.LoadText073()) & StringTable.LoadSeparator() & txtEmail.Text & StringTable.LoadText070() & resourceManager.GetString(StringTable.LoadText074()) & StringTable.LoadText075() & txtCountryCode.Text & StringTable.LoadText045() & txtAreaCode.Text & StringTable.LoadText045() & txtPhoneNumber.Text & StringTable.LoadText070() & resourceManager.GetString(StringTable.LoadText076()) & StringTable.LoadSeparator() & txtTransaction.Text & StringTable.LoadText070() & resourceManager.GetString(StringTable.LoadText077()) & StringTable.LoadSeparator() & txtFullComputerName.Text
                        ' License type is the only field CheckFormData does not require, so its
                        ' label and value are appended only when the box has text.
                        If Not String.IsNullOrEmpty(txtLicenseType.Text) Then strMsgbody = strMsgbody & StringTable.LoadText070() & resourceManager.GetString(StringTable.LoadText078()) & StringTable.LoadSeparator() & txtLicenseType.Text
                    End If
                Else
                    ' This branch uses fixed StringTable pieces rather than the resource manager,
                    ' so it also works for a form built with the parameterless constructor.
                    strMsgbody = StringTable.LoadText079() & gstrProductLongName & StringTable.DecodeAt20Len4() & gstrProductVersion & StringTable.LoadText080() & txtContactName.Text & StringTable.LoadText081() & txtCompanyName.Text & StringTable.LoadText082() & txtEmail.Text & StringTable.LoadText083() & txtCountryCode.Text & StringTable.LoadText045() & txtAreaCode.Text & StringTable.LoadText045() & txtPhoneNumber.Text & StringTable.LoadText084() & txtTransaction.Text & StringTable.LoadText085() & txtFullComputerName.Text
                    If Not String.IsNullOrEmpty(txtLicenseType.Text) Then strMsgbody = strMsgbody & StringTable.LoadText086() & txtLicenseType.Text
                End If
                'Call the Default Mailer Application with custom build mail data
                Process.Start(strMsgbody)
                Cursor.Current = Cursors.Default
                Me.Close()
            Catch Ex As Exception
                ' Any failure building the text or starting the process falls back to the
                ' in-application mail dialog; its returned status is not used here.
                Call SendEMail()
                Cursor.Current = Cursors.Default
                Me.Close()
            End Try
        End If
    End Sub

    'Checks for the correct operation of the form
    Private Function CheckFormData() As Boolean
        'Check if the Contact Name field is blank
        If String.IsNullOrEmpty(Me.txtContactName.Text.Trim) Then
            ' The Japanese branch reads the message from the resource set, which the 1041
            ' constructor always loads; other languages use a fixed StringTable text.
            If lLanguageCode = 1041 Then
                ShowToolTip(resourceManager.GetString(StringTable.LoadText047()), Me.txtContactName, gstrProductShortName, ToolTipIcon.Info)
            Else
                ShowToolTip(StringTable.LoadText048(), Me.txtContactName, gstrProductShortName, ToolTipIcon.Info)
            End If
            ' Checks stop at the first failing field, so only one tooltip is shown at a time, in
            ' the on-screen order of these checks.
            Return False
        End If

        'Check if the Company Name field is blank
        If String.IsNullOrEmpty(Me.txtCompanyName.Text.Trim) Then
            If lLanguageCode = 1041 Then
                ShowToolTip(resourceManager.GetString(StringTable.LoadText049()), Me.txtCompanyName, gstrProductShortName, ToolTipIcon.Info)
            Else
                ShowToolTip(StringTable.LoadText050(), Me.txtCompanyName, gstrProductShortName, ToolTipIcon.Info)
            End If
            Return False
        End If

        'Check if the Email Name field is blank
        If String.IsNullOrEmpty(Me.txtEmail.Text.Trim) Then
            If lLanguageCode = 1041 Then
                ShowToolTip(resourceManager.GetString(StringTable.LoadText051()), Me.txtEmail, gstrProductShortName, ToolTipIcon.Info)
            Else
                ShowToolTip(StringTable.LoadText052(), Me.txtEmail, gstrProductShortName, ToolTipIcon.Info)
            End If
            Return False
        End If

        'Validate the Email Name field
        If Not IsValidMailID(Me.txtEmail.Text.Trim) Then
            If lLanguageCode = 1041 Then
                ShowToolTip(resourceManager.GetString(StringTable.LoadText053()), Me.txtEmail, gstrProductShortName, ToolTipIcon.Info)
            Else
                ShowToolTip(StringTable.LoadText054(), Me.txtEmail, gstrProductShortName, ToolTipIcon.Info)
            End If
            Return False
        End If

        'Check if the Country Code field is blank
        If String.IsNullOrEmpty(Me.txtCountryCode.Text.Trim) Then
            If lLanguageCode = 1041 Then
                ShowToolTip(resourceManager.GetString(StringTable.LoadText055()), Me.txtCountryCode, gstrProductShortName, ToolTipIcon.Info)
            Else
                ShowToolTip(StringTable.LoadText056(), Me.txtCountryCode, gstrProductShortName, ToolTipIcon.Info)
            End If
            Return False
        End If

        'Check if the Area Code field is blank
        If String.IsNullOrEmpty(Me.txtAreaCode.Text.Trim) Then
            If lLanguageCode = 1041 Then
                ShowToolTip(resourceManager.GetString(StringTable.LoadText057()), Me.txtAreaCode, gstrProductShortName, ToolTipIcon.Info)
            Else
                ShowToolTip(StringTable.LoadText058(), Me.txtAreaCode, gstrProductShortName, ToolTipIcon.Info)
            End If
            Return False
        End If

        'Check if the Phone Number field is blank
        If String.IsNullOrEmpty(Me.txtPhoneNumber.Text.Trim) Then
            If lLanguageCode = 1041 Then
                ShowToolTip(resourceManager.GetString(StringTable.LoadText059()), Me.txtPhoneNumber, gstrProductShortName, ToolTipIcon.Info)
            Else
                ShowToolTip(StringTable.LoadText060(), Me.txtPhoneNumber, gstrProductShortName, ToolTipIcon.Info)
            End If
            Return False
        End If

        'Check if the Transaction Id field is blank
        If String.IsNullOrEmpty(Me.txtTransaction.Text.Trim) Then
            If lLanguageCode = 1041 Then
                ShowToolTip(resourceManager.GetString(StringTable.LoadText061()), Me.txtTransaction, gstrProductShortName, ToolTipIcon.Info)
            Else
                ShowToolTip(StringTable.LoadText062(), Me.txtTransaction, gstrProductShortName, ToolTipIcon.Info)
            End If
            Return False
        End If

        'Check if the Computer Name field is blank
        If String.IsNullOrEmpty(Me.txtFullComputerName.Text.Trim) Then
            If lLanguageCode = 1041 Then
                ShowToolTip(resourceManager.GetString(StringTable.LoadText063()), Me.txtFullComputerName, gstrProductShortName, ToolTipIcon.Info)
            Else
                ShowToolTip(StringTable.LoadText064(), Me.txtFullComputerName, gstrProductShortName, ToolTipIcon.Info)
            End If

            Return False
        End If
        Return True
    End Function

    ' Send the support mail to the Mail Server
    Private Function SendEMail() As EMailStaus
        ' Copies the form data into a SendMailForm, shows it modally and, unless it was cancelled,
        ' keeps the server and addresses the user may have changed there.
        Dim eml As SendMailForm
        Dim eStatus As EMailStaus = EMailStaus.None
        Try
            eml = New SendMailForm(lLanguageCode)
            ' Libray input properties 
            With eml
                .ProductLongName = gstrProductLongName
                .ProductShortName = gstrProductShortName
                .ProductShortVersion = gstrProductVersion
                .SMTPServerName = mstrSMTPServerName
                .FromAddress = mstrFromAddress
                .ToAddress = strMailToAddress
                .Transaction = txtTransaction.Text
                .ContactName = txtContactName.Text
                .Email = txtEmail.Text
                ' The three phone boxes are joined with the same separator used in the message
                ' body built in cmdSubmit_Click.
                .PhoneNumber = txtCountryCode.Text & StringTable.LoadText045() & txtAreaCode.Text & StringTable.LoadText045() & txtPhoneNumber.Text
                .UserCompanyName = txtCompanyName.Text
                .LicenseType = txtLicenseType.Text
                .FullComputerName = txtFullComputerName.Text
                ' Any result other than Cancel counts as Success, including a dialog closed some
                ' other way.
                If .ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    eStatus = EMailStaus.Cancel
                Else
                    mstrSMTPServerName = .SMTPServerName
                    mstrFromAddress = .FromAddress
                    strMailToAddress = .ToAddress
                    eStatus = EMailStaus.Success
                End If
                ' A form shown with ShowDialog is not disposed when it closes, so it is released
                ' here; if ShowDialog throws, the Catch is reached without this call.
                eml.Dispose()
            End With
        Catch ex As Exception
            ' Exceptions are reported to the user and turned into a Failure status rather than
            ' passed to the caller.
            MessageBox.Show(ex.Message, gstrProductLongName & StringTable.LoadText046(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            eStatus = EMailStaus.Failure
        End Try
        Return eStatus
    End Function

    ' Display the Tooltip
    Private Sub ShowToolTip(ByVal strMessage As String, ByRef Handle As IWin32Window, Optional ByVal strTitle As String = "", Optional ByRef lIcon As ToolTipIcon = ToolTipIcon.None)
        ' All validation messages share one ToolTip component, so each Show replaces the previous
        ' message and RemoveAll clears it.
        With Me.ToolTip
            .ToolTipTitle = strTitle
            .ToolTipIcon = lIcon
            .ShowAlways = False
            .IsBalloon = False
            .BackColor = Color.AliceBlue
            ' Showing against the text box anchors the tip to that control instead of the form.
            .Show(strMessage, Handle)
        End With
    End Sub

    'Below codes will restrict specific text boxes to numeric input
    Private Sub txtCountryCode_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPhoneNumber.KeyDown, txtCountryCode.KeyDown, txtAreaCode.KeyDown
        ' Cleared on every key so an earlier rejection never carries over to the next keystroke.
        bIsNumeric = False
        ' A key is rejected only if it is outside both the top-row digits and the numeric-keypad
        ' digits and is not Backspace; for example, A fails both ranges and is not Back, so it is
        ' rejected, while NumPad5 is allowed.
        If (e.KeyCode < Keys.D0 OrElse e.KeyCode > Keys.D9) Then
            If (e.KeyCode < Keys.NumPad0 OrElse e.KeyCode > Keys.NumPad9) Then
                If (e.KeyCode <> Keys.Back) Then bIsNumeric = True
            End If
        End If
        ' When Shift alone is held even a digit key is rejected, so Shift+3 cannot enter a symbol;
        ' the test is an exact match, so other modifier combinations do not trigger it.
        If (Control.ModifierKeys = Keys.Shift) Then bIsNumeric = True
    End Sub

    Private Sub txtCountryCode_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPhoneNumber.KeyPress, txtCountryCode.KeyPress, txtAreaCode.KeyPress
        ' Marking the KeyPress handled stops the character from reaching the text box; keys that
        ' raise no KeyPress, such as Delete or arrows, are not affected.
        If bIsNumeric Then e.Handled = True
    End Sub

    Private Sub txtCompanyName_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles txtTransaction.MouseDown, txtPhoneNumber.MouseDown, txtCountryCode.MouseDown, txtCompanyName.MouseDown, txtContactName.MouseDown, txtEmail.MouseDown, txtLicenseType.MouseDown, txtAreaCode.MouseDown
        ' Clicking or typing in any listed box dismisses a pending validation tooltip so it does
        ' not linger after the user starts correcting input.
        Me.ToolTip.RemoveAll()
    End Sub

    Private Sub txtCompanyName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtTransaction.TextChanged, txtPhoneNumber.TextChanged, txtCountryCode.TextChanged, txtCompanyName.TextChanged, txtContactName.TextChanged, txtEmail.TextChanged, txtLicenseType.TextChanged, txtAreaCode.TextChanged
        Me.ToolTip.RemoveAll()
    End Sub

    Private Sub frmEmailSupport_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim strName As String = String.Empty
        Try
            ' Requests the DNS fully qualified computer name; the result is lowercased before
            ' display.
            strName = LicenseManager.GetDiffNameFormatForComputer(LicenseManager.COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)
            If Not String.IsNullOrEmpty(strName) Then
                txtFullComputerName.Text = strName.ToLower
                txtFullComputerName.ForeColor = Color.Black
            Else
                ' With no name returned, a StringTable text is shown in red; it is not blank, so
                ' the computer-name check in CheckFormData still passes.
                txtFullComputerName.Text = StringTable.LoadText044()
                txtFullComputerName.ForeColor = Color.Red
            End If
        Catch ex As Exception
        Finally
        End Try
    End Sub


End Class
End Namespace
