' Runs a license activation dialog that takes a key typed by the user, checks it, and records
' activation either for the whole product or for individual modules. The language-code constructor
' picks the resource set that InitializeForm, Load and the message branches read. Load fills the
' activation info box from a file, reads stored license details from the config file, and lays out
' the controls differently for module-based and product-based licensing. On OK, the key is cleaned
' and then activated module by module or for the product as a whole. Cancel and Load clear the
' shared bPasswordOk flag, and OK sets it.
Imports System.IO
Imports ZalvaVik

Namespace App.Licensing
Friend Class ActivationForm

    ''' <summary>
    ''' Load and every OK click each replace this with a new instance, and its IsModuleBased value
    ''' decides which branch each of them takes.
    ''' </summary>
    Private gobjZalvaVikEval As Fennodex_LicEvaluation
    ''' <summary>
    ''' Stays Nothing when only the parameterless constructor runs, which is why InitializeForm and
    ''' the OK handler test it before calling GetString.
    ''' </summary>
    Dim mResources As System.Resources.ResourceManager = Nothing
    ''' <summary>
    ''' Only the value 1041 selects the Japanese resource strings; any other value, including the
    ''' default 0, uses the English or StringTable text.
    ''' </summary>
    Dim iLanguageCode As Short 'Make Code Analysis Happy

    ''' <summary>
    ''' Sets neither mResources nor iLanguageCode, so the designer captions stay in place unless the
    ''' language overload is used.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

	''' <summary>
	''' Chains to the designer constructor first so the controls exist before InitializeForm sets
	''' their text. The Japanese title puts the product name before the resource caption, and the
	''' English title puts it after.
	''' </summary>
	Public Sub New(ByVal LanguageCode As Short)
        Me.New()

        If LanguageCode = 1041 Then
            mResources = New System.Resources.ResourceManager(StringTable.JapaneseResourceBaseName(), System.Reflection.Assembly.GetExecutingAssembly)
            Me.Text = gstrProductShortName & StringTable.TitleSeparator() & mResources.GetString(StringTable.LoadText143())
        Else
            mResources = New System.Resources.ResourceManager(StringTable.EnglishResourceBaseName(), System.Reflection.Assembly.GetExecutingAssembly)
            Me.Text = mResources.GetString(StringTable.LoadText143()) & StringTable.TitleSeparator() & gstrProductShortName
        End If

        ' Stored for Load and the click handlers, which branch on it again rather than on
        ' mResources.
        iLanguageCode = LanguageCode
        InitializeForm()
    End Sub

	''' <summary>
	''' Overwrites the label and button captions from the chosen resource set. A failed lookup is
	''' reported in a message box instead of propagating, so the constructor still finishes. Load
	''' later sets cmdOk and lblRegisterDesc again.
	''' </summary>
	Private Sub InitializeForm()

        Try
            If mResources Is Nothing = False Then

                lblRegisterDesc.Text = mResources.GetString(StringTable.LoadText153())
                lblSampleLicenseKey.Text = mResources.GetString(StringTable.LoadText166())
                lblPassword.Text = mResources.GetString(StringTable.LoadText002())
                cmdCancel.Text = mResources.GetString(StringTable.LoadText004())
                cmdOk.Text = mResources.GetString(StringTable.LoadText142())

            End If
        Catch ex As Exception
            MsgBox(ex.Message & StringTable.DecodeAt41986Len10(), MsgBoxStyle.Exclamation, gstrProductLongName)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Cleared before closing so a caller reading bPasswordOk after the dialog returns sees no
        ' activation.
        bPasswordOk = False
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Dim strLicenseKey As String
        Dim strActivationInfo As String
        Dim lAllowedUserNum As Integer
        Dim bSaveCFGFile As Boolean = True
        Dim strClientName As String = ""
        Dim dlgResult As DialogResult = DialogResult.None


        Try
            strLicenseKey = txtFirst.Text.Trim()
            ' A blank or whitespace-only key shows a prompt and keeps the dialog open by resetting
            ' DialogResult to None. In Japanese mode without resources, no prompt appears at all.
            If String.IsNullOrEmpty(strLicenseKey) Then
                If iLanguageCode = 1041 Then
                    If mResources Is Nothing = False Then
                        MessageBox.Show(mResources.GetString(StringTable.DecodeAt16184Len84()), gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Else
                    MessageBox.Show(StringTable.LoadText157(), gstrProductLongName, MessageBoxButtons.OK, _
                                   MessageBoxIcon.Information)
                End If
                Me.DialogResult = Windows.Forms.DialogResult.None
                Return
            End If


            ' Every occurrence of the marker substring is removed and the result trimmed again, so
            ' whitespace left around the removed text does not reach validation.
            If strLicenseKey.Contains(StringTable.LoadText158()) Then
                strLicenseKey = strLicenseKey.Replace(StringTable.LoadText158(), "").Trim()
            End If


            If strLicenseKey.Contains(StringTable.LoadText159()) Then
                strLicenseKey = strLicenseKey.Replace(StringTable.LoadText159(), "").Trim()
            End If


            ' A new evaluator is created on every click. Load replaces gobjZalvaVikEval the same
            ' way.
            gobjZalvaVikEval = New Fennodex_LicEvaluation()

            ' Module-based licensing activates per module. Otherwise the whole key goes to
            ' ActivateProduct_common.
            If gobjZalvaVikEval.IsModuleBased Then

                ' Cheap pre-check that the decoded key mentions at least one listed module before
                ' each module is validated and prompted for separately.
                If IsActivationCodeValidForAnyModule(strLicenseKey) Then

                    ' One key can activate several modules. Each module that passes validation
                    ' gets its own Yes/No prompt, and only a Yes leads to ActivateModules_common
                    ' for that module.
                    For Each strModule As String In lstModules
                        If Not String.IsNullOrEmpty(strModule) Then

                            ' The same version string is used both to validate and to activate, so
                            ' both work against the same module entry.
                            Dim strVersion As String = gobjZalvaVikEval.GetModuleVersion(strModule)

                            If IsActivationCodeValidForModule(strLicenseKey, strModule, strVersion) Then

                                If iLanguageCode = 1041 Then

                                    If mResources Is Nothing = False Then
                                        dlgResult = MessageBox.Show(mResources.GetString(StringTable.LoadText160()) & strModule & mResources.GetString(StringTable.LoadText161()), gstrProductLongName, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                                    End If
                                Else
                                    dlgResult = MessageBox.Show(StringTable.LoadText162() & strModule & StringTable.LoadText163(), gstrProductLongName, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                                End If

                                If dlgResult = Windows.Forms.DialogResult.Yes Then
                                    ' This test is iLanguageCode <> 0, not = 1041, so any nonzero
                                    ' code passes mResources through.
                                    If iLanguageCode <> 0 Then
                                        ActivateModules_common(bSaveCFGFile, gstrProductShortName, gstrProductVersion, strLicenseKey, strModule, strVersion, lAllowedUserNum, mResources, strClientName)
                                    Else
                                        ActivateModules_common(bSaveCFGFile, gstrProductShortName, gstrProductVersion, strLicenseKey, strModule, strVersion, lAllowedUserNum, Nothing, strClientName)
                                    End If
                                End If
                            End If
                        End If
                    Next strModule
                Else

                    ' No listed module matched the key. The warning is shown, no activation call
                    ' runs, and lAllowedUserNum keeps its initial 0, so the dialog stays open.
                    If iLanguageCode = 1041 Then
                        If mResources Is Nothing = False Then
                            MessageBox.Show(mResources.GetString(StringTable.LoadText164()) & StringTable.DecodeAt3468Len4() & mResources.GetString(StringTable.DecodeAt46272Len104()), gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    Else
                        MessageBox.Show(StringTable.DecodeAt44002Len266(), gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            Else
                ' Product path: resources are passed only in Japanese mode, and Nothing otherwise.
                If iLanguageCode = 1041 Then
                    ActivateProduct_common(bSaveCFGFile, gstrProductShortName, gstrProductVersion, strLicenseKey, lAllowedUserNum, mResources, strClientName)
                Else
                    ActivateProduct_common(bSaveCFGFile, gstrProductShortName, gstrProductVersion, strLicenseKey, lAllowedUserNum, Nothing, strClientName)
                End If
            End If

            ' The Integer is converted to Boolean, so any nonzero count, for example 5 or -1,
            ' closes the dialog with OK, while 0 leaves it open for another attempt.
            If lAllowedUserNum Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                Me.DialogResult = Windows.Forms.DialogResult.None
            End If
            ' Reached whenever the try body finishes without an exception, including when the
            ' count is 0 and the dialog stays open.
            bPasswordOk = True

        Catch ex As Exception
            ' On any exception the error is logged and shown, and DialogResult is left untouched,
            ' so the form remains open.
            Call WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText138(), StringTable.LoadText165())
            MessageBox.Show(ex.Message, gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strLicenseKey = Nothing
            strActivationInfo = Nothing
            lAllowedUserNum = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Opens LicenseForm modally in the same language, with the show option set before ShowDialog.
    ''' The option is set to the second value only after the dialog has closed.
    ''' </summary>
    Private Sub lblSampleLicenseKey_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblSampleLicenseKey.Click
        Dim frmSampleLicenseInput As New LicenseForm(iLanguageCode)

        frmSampleLicenseInput.gstrShowOption = StringTable.LoadText155()
        frmSampleLicenseInput.ShowDialog()
        frmSampleLicenseInput.Close()
        frmSampleLicenseInput.gstrShowOption = StringTable.LoadText156()
        frmSampleLicenseInput = Nothing
    End Sub


    Private Sub frmActivationForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim strActivationCode As String
        Dim strOnTime As String
        Dim strToDate As String
        Dim strToDate_SaaS As String
        Dim strLicenseID As String
        Dim strModule As String

        If iLanguageCode = 1041 Then
            cmdOk.Text = mResources.GetString(StringTable.LoadText142())
            Me.Text = mResources.GetString(StringTable.LoadText143()) & gstrProductLongName
        Else
            Me.Text = StringTable.LoadText144() & gstrProductLongName
            cmdOk.Text = StringTable.LoadText145()
        End If
        ' Reset on every load so reopening the form starts in the not-activated state.
        bPasswordOk = False
        ' The info text box is filled before any config lookups, so a missing file just leaves it
        ' empty.
        Call LoadActivateInfoFile(gstrActivateInfoFileName)
        Call SetAppPath_common(gszAppPath)

        ' Initialised to empty so the concatenation and comparisons below work on "" rather than
        ' Nothing if the lookups leave them unchanged.
        strActivationCode = ""
        strOnTime = ""
        strToDate_SaaS = ""
        strModule = ""
        strLicenseID = ""
        strToDate = ""
        gobjZalvaVikEval = New Fennodex_LicEvaluation()

        If gobjZalvaVikEval.IsModuleBased Then
            'Show types of licenses
            If iLanguageCode = 1041 Then
                txtLicenseType.Text = mResources.GetString(StringTable.DecodeAt34184Len52())
            Else
                txtLicenseType.Text = StringTable.LoadText146()
            End If

            ' Builds one summary line per module from the config entries, keyed by module name and
            ' the version that the evaluator reports.
            For Each strprdmodule As String In lstModules
                strModule = strprdmodule
                strLicenseID = gobjZalvaVikEval.GetModuleVersion(strprdmodule)
                GetORPutModuleLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6(), gstrConfigFileName, strModule, strLicenseID, _
                            "", "", "", "", "", "", strActivationCode, strOnTime, _
                            "", 0, "", "", "", "", "", _
                            "", "", "", "", "", Nothing, Nothing, strToDate_SaaS)


                ' The separator goes only between entries. With modules A and B and codes c1 and
                ' c2, the text becomes A, label, c1, separator, B, label, c2, appended to the
                ' license-type header.
                If strToDate <> "" Then
                    strToDate = strToDate + StringTable.LoadText147()
                End If
                strToDate = strToDate + strModule + StringTable.LoadText045() + strActivationCode
            Next strprdmodule

            txtLicenseType.Text = txtLicenseType.Text + strToDate
            ' The module layout uses a 28-pixel header, compared with 15 in the product layout, to
            ' fit the module list, and moves the other controls down to match.
            txtLicenseType.Top = 6 'Change it to the inner part
            txtLicenseType.Left = 3
            txtLicenseType.Width = 411
            txtLicenseType.Height = 28
            lblRegisterDesc.Top = 36 'label should be under Top description; change to height of top description
            lblRegisterDesc.Left = 3
            lblSampleLicenseKey.Top = 52  'move the word Sample Input down
            lblSampleLicenseKey.Left = 160
            lblPassword.Top = 75  'move the Input Here under "Sample Input"
            lblPassword.Left = 3
            txtFirst.Top = 75  'change where the input highlighting color show up
            txtFirst.Left = 6
            cmdOk.Top = 228
            cmdOk.Left = 275
            cmdCancel.Top = 228
            cmdCancel.Left = 347
        Else
            'Show types of licenses
            GetORPutLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6(), gstrConfigFileName, gstrProductShortName, gstrProductVersion, _
                                       "", "", "", "", "", "", strActivationCode, strOnTime, _
                                       "", 0, "", "", "", "", "", _
                                       "", "", "", "", "", Nothing, Nothing, strToDate_SaaS)
            If iLanguageCode = 1041 Then
                txtLicenseType.Text = mResources.GetString(StringTable.DecodeAt34184Len52())
            Else
                txtLicenseType.Text = StringTable.LoadText146()
            End If

            ' In product mode only strOnTime is appended to the header, not an activation code.
            txtLicenseType.Text = txtLicenseType.Text + strOnTime
            ' Same control set as the module layout but packed tighter under a one-line header.
            ' Any control added to one layout needs placing in both.
            txtLicenseType.Top = 6 'Change it to the inner part
            txtLicenseType.Left = 3
            txtLicenseType.Width = 411
            txtLicenseType.Height = 15
            lblRegisterDesc.Top = 25 'label should be under Top description; change to height of top description
            lblRegisterDesc.Left = 3
            lblSampleLicenseKey.Top = 40  'move the word Sample Input down
            lblSampleLicenseKey.Left = 160
            lblPassword.Top = 65  'move the Input Here under "Sample Input"
            lblPassword.Left = 3
            txtFirst.Top = 65  'change where the input highlighting color show up
            txtFirst.Left = 7
            cmdOk.Top = 220
            cmdOk.Left = 275
            cmdCancel.Top = 220
            cmdCancel.Left = 347
        End If


        ' In module mode strOnTime holds whatever the last loop iteration left in it.
        If strOnTime = "" Then
            If iLanguageCode = 1041 Then
                lblRegisterDesc.Text = mResources.GetString(StringTable.LoadText148())
            Else
                lblRegisterDesc.Text = StringTable.LoadText149()
            End If
        Else
            If iLanguageCode = 1041 Then
                lblRegisterDesc.Text = mResources.GetString(StringTable.LoadText150())
            Else
                lblRegisterDesc.Text = StringTable.LoadText151()
            End If
        End If
        ' A stored activation code equal to this table string gives the PID a fixed text.
        ' Otherwise the ID is read from the config file using the global module name and version,
        ' or the product name and version. These are not the loop values.
        If strActivationCode = StringTable.DecodeAt6134Len26() Then
            lblPID.Text = StringTable.LoadText152()
        Else

            If gobjZalvaVikEval.IsModuleBased Then
                lblPID.Text = GetIDFromCFG_common(gstrModuleName, gstrModuleVersion)
            Else
                lblPID.Text = GetIDFromCFG_common(gstrProductShortName, gstrProductVersion)
            End If
        End If
        ' The label is hidden and its text moved into a text box at the same left position, so the
        ' user can select the ID.
        lblPID.Visible = False
        txtPID.Text = lblPID.Text
        txtPID.Left = lblPID.Left


        ' The final caption for lblRegisterDesc depends only on the language.
        If iLanguageCode = 1041 Then
            lblRegisterDesc.Text = mResources.GetString(StringTable.LoadText153())
        Else
            lblRegisterDesc.Text = StringTable.LoadText154()
        End If
    End Sub


    ''' <summary>
    ''' Clears the box and makes it editable first. If the file is missing, the box stays empty,
    ''' editable and in its default colour. Otherwise the whole file is shown read-only on the
    ''' form's background. Errors are logged and shown in a message box.
    ''' </summary>
    Public Sub LoadActivateInfoFile(ByVal strFileName As String)
        Dim strText As String = String.Empty
        Dim readText As StreamReader
        Dim fileReader As FileStream

        Try

            Me.txtActivateInfo.ReadOnly = False
            Me.txtActivateInfo.Text = ""
            If File.Exists(strFileName) = False Then Exit Sub

            fileReader = File.OpenRead(strFileName)
            readText = New StreamReader(fileReader)
            strText = readText.ReadToEnd
            Me.txtActivateInfo.Text = strText
            readText.Close()
            fileReader.Close()
            Me.txtActivateInfo.ReadOnly = True
            Me.txtActivateInfo.BackColor = Me.BackColor
        Catch ex As Exception
            Call WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText138(), StringTable.LoadText141())
            MessageBox.Show(ex.Message, gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strText = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the key yields a non-empty activation code for this module and its
    ''' decoded text carries both the opening and the closing tag for the module name. An exception
    ''' is logged and shown, and the function's implicit Boolean value, False, is returned.
    ''' </summary>
    Private Function IsActivationCodeValidForModule(ByVal strLicenseKey As String, ByVal strModule As String, _
                                                     ByVal strVersion As String) As Boolean
        Dim strActivationInfo As String = String.Empty
        Dim strCustomInfo As String = ""
        Dim strKeyCustomInfo As String = ""
        Dim strTDay As String = ""
        Dim strKeyTDay As String = ""
        Dim strOnTime As String = ""
        Dim strKeyOnTime As String = ""
        Dim strActivationCode As String = ""
        Dim strActivationCodeExtracted As String = ""
        Dim strLicenseID As String = ""
        Dim strKeyLicenseID As String = ""
        Dim inOptions1_7 As Short

        Try
            Call GetORPutModuleLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6(), gstrConfigFileName, strModule, strVersion, _
                "", "", strCustomInfo, "", strTDay, _
                strOnTime, strActivationCode, "", "", _
                0, "", "", "", _
                "", "", "", strLicenseID, "", "", "", Nothing, Nothing, "")

            ' Same call shape as the config read above, but with LicenseKeySourceName as the
            ' source and the typed key in place of the config file name, so the values are pulled
            ' from the key itself.
            Call GetORPutModuleLicenseInfo(StringTable.LicenseKeySourceName(), StringTable.DecodeAt46068Len6(), strLicenseKey, strModule, strVersion, _
                "", "", strKeyCustomInfo, "", strKeyTDay, _
                strKeyOnTime, strActivationCodeExtracted, "", "", _
                inOptions1_7, "", "", "", _
                "", "", "", strKeyLicenseID, "", "", "", Nothing, Nothing, "")

            ' A key that gives no activation code for this module fails before any decoding is
            ' tried.
            If strActivationCodeExtracted = "" Then
                IsActivationCodeValidForModule = False
                Return IsActivationCodeValidForModule
            End If

            strActivationInfo = Deentinf(1, strLicenseKey)

            ' For a module named M, both ModuleTagStart & M & ModuleTagEnd and ModuleTagStart & M
            ' & ModuleCloseTagEnd must appear. A key that carries only one of the two is rejected.
            If (strActivationInfo.Contains(StringTable.ModuleTagStart() & strModule & StringTable.ModuleTagEnd()) = True) And (strActivationInfo.Contains(StringTable.ModuleTagStart() & strModule & StringTable.ModuleCloseTagEnd()) = True) Then
                IsActivationCodeValidForModule = True
            Else
                IsActivationCodeValidForModule = False
            End If

        Catch ex As Exception
            Call WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText138(), StringTable.LoadText140())
            MessageBox.Show(ex.Message, gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strActivationInfo = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns True on the first listed module whose tag pair appears in the decoded key. Empty or
    ''' Nothing module names are skipped, and an empty list gives False. Unlike the per-module
    ''' check, a failure here is only logged, with no message box, and returns False.
    ''' </summary>
    Private Function IsActivationCodeValidForAnyModule(ByVal strLicenseKey As String) As Boolean
        Dim strActivationInfo As String = String.Empty
        Try
            IsActivationCodeValidForAnyModule = False
            For Each strprdmodule As String In lstModules
                If Not String.IsNullOrEmpty(strprdmodule) Then

                    strActivationInfo = Deentinf(1, strLicenseKey)

                    If (strActivationInfo.Contains(StringTable.ModuleTagStart() & strprdmodule & StringTable.ModuleTagEnd()) = True) And (strActivationInfo.Contains(StringTable.ModuleTagStart() & strprdmodule & StringTable.ModuleCloseTagEnd()) = True) Then
                        IsActivationCodeValidForAnyModule = True
                        Exit Function
                    End If
                End If
            Next strprdmodule
        Catch ex As Exception
            Call WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText138(), StringTable.LoadText139())
            IsActivationCodeValidForAnyModule = False
        Finally
            strActivationInfo = Nothing
        End Try

    End Function
End Class
End Namespace
