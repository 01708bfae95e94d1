' Fills the About dialog's license labels with localized text from the form's resource manager
' and, for language id 1041, moves the computer-name and folder fields next to their labels.
' LocalizeSingleLicenseLabels fills the lblSingle* set of labels and LocalizeLicenseLabels fills
' the unprefixed set. Both finish with RealignComputerNameFields, so the layout changes happen
' after the label text is set. Both do nothing when _resourceManager is Nothing.
Imports App.Licensing

Namespace ZalvaVik.Dialogs

    Partial Public Class AboutDialog
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Several labels share one resource key; for example, the three license-type labels read
        ''' the same string. A key missing from the resources makes GetString return Nothing, which
        ''' leaves that label's text empty.
        ''' </summary>
        Private Sub LocalizeSingleLicenseLabels()
            Try
                If _resourceManager IsNot Nothing Then
                    lblModules.Text = _resourceManager.GetString(StringTable.TextAt32524Len50())
                    lblSingleEvalLicenseType.Text = _resourceManager.GetString(StringTable.TextAt24264Len58())
                    lblSingleEvalDescription.Text = _resourceManager.GetString(StringTable.TextAt39144Len72())
                    lblSingleCurrentDay.Text = _resourceManager.GetString(StringTable.TextAt36880Len56())
                    lblSingleEvalRemainingDays.Text = _resourceManager.GetString(StringTable.TextAt18526Len62())
                    lblSingleLicensedto.Text = _resourceManager.GetString(StringTable.TextAt32836Len56())
                    lblSingleLicenseType.Text = _resourceManager.GetString(StringTable.TextAt24264Len58())
                    lblSingleDescription.Text = _resourceManager.GetString(StringTable.TextAt39144Len72())
                    lblSingleSubscriptionOrMaintenance.Text = _resourceManager.GetString(StringTable.TextAt28054Len70())
                    lblSingleNFRCLicenseType.Text = _resourceManager.GetString(StringTable.TextAt24264Len58())
                    lblSingleNFRCLicensedTo.Text = _resourceManager.GetString(StringTable.TextAt32836Len56())
                    lblSingleNFRCDescription.Text = _resourceManager.GetString(StringTable.TextAt39144Len72())
                    lblSingleNFRCValidFrom.Text = _resourceManager.GetString(StringTable.LoadText011())
                    lblSingleNFRCValidTo.Text = _resourceManager.GetString(StringTable.LoadText010())
                    lblSingleNFRCRemainingDays.Text = _resourceManager.GetString(StringTable.TextAt18526Len62())
                    ' Runs after the text is set, so the label widths it reads are those of the
                    ' localized labels.
                    RealignComputerNameFields()
                End If
            Catch ex As Exception
                ' Any failure while loading strings is shown in a message box and not rethrown.
                ' Labels set before the failure keep their new text.
                MsgBox(ex.Message + StringTable.DecodeAt41986Len10(), MsgBoxStyle.Exclamation, LicenseManager.gstrProductLongName)
            End Try
        End Sub

        ''' <summary>
        ''' Same key mapping as the single-license version, except that lblModules uses a different
        ''' key.
        ''' </summary>
        Private Sub LocalizeLicenseLabels()
            Try
                If _resourceManager IsNot Nothing Then
                    lblModules.Text = _resourceManager.GetString(StringTable.TextAt31574Len48())
                    lblEvalLicenseType.Text = _resourceManager.GetString(StringTable.TextAt24264Len58())
                    lblEvalDescription.Text = _resourceManager.GetString(StringTable.TextAt39144Len72())
                    lblCurrentDay.Text = _resourceManager.GetString(StringTable.TextAt36880Len56())
                    lblEvalRemainingDays.Text = _resourceManager.GetString(StringTable.TextAt18526Len62())
                    lblLicensedto.Text = _resourceManager.GetString(StringTable.TextAt32836Len56())
                    lblLicenseType.Text = _resourceManager.GetString(StringTable.TextAt24264Len58())
                    lblDescription.Text = _resourceManager.GetString(StringTable.TextAt39144Len72())
                    lblSubscriptionOrMaintenance.Text = _resourceManager.GetString(StringTable.TextAt28054Len70())
                    lblNFRCLicenseType.Text = _resourceManager.GetString(StringTable.TextAt24264Len58())
                    lblNFRCLicenseto.Text = _resourceManager.GetString(StringTable.TextAt32836Len56())
                    lblNFRCDescription.Text = _resourceManager.GetString(StringTable.TextAt39144Len72())
                    lblNFRCValidFrom.Text = _resourceManager.GetString(StringTable.LoadText011())
                    lblNFRCValidTo.Text = _resourceManager.GetString(StringTable.LoadText010())
                    lblNFRCRemainingDays.Text = _resourceManager.GetString(StringTable.TextAt18526Len62())
                    RealignComputerNameFields()
                End If
            Catch ex As Exception
                MsgBox(ex.Message + StringTable.DecodeAt41986Len10(), MsgBoxStyle.Exclamation, LicenseManager.gstrProductLongName)
            End Try
        End Sub

        Private Sub RealignComputerNameFields()
            Dim labelLocation As Point
            Try
                ' Other language ids keep the layout set by the form designer.
                If _languageId = 1041 Then
                    labelLocation = lblComputerName.Location
                    ' Each text box is placed directly to the right of its label at the same Y, so
                    ' a wider localized label cannot overlap it.
                    txtComputerName.Location = New Point(labelLocation.X + lblComputerName.Width, labelLocation.Y)
                    labelLocation = lblFullComputerName.Location
                    txtFullComputerName.Location = New Point(labelLocation.X + lblFullComputerName.Width, labelLocation.Y)
                    labelLocation = Label1.Location
                    ProgramFilesBox.Location = New Point(labelLocation.X + Label1.Width, labelLocation.Y)
                    ' Each call narrows the box by another 15 pixels, and both localize methods
                    ' call this routine.
                    ProgramFilesBox.Width = ProgramFilesBox.Width - 15
                    labelLocation = Label2.Location
                    ' labelLocation still holds Label2's position from before the 2-pixel shift,
                    ' so the text box's X uses the old position. The text box and the button are
                    ' placed at Y 183, not at the label's Y.
                    Label2.Location = New Point(labelLocation.X + 2, labelLocation.Y)
                    ProgramDataTextBox.Location = New Point(labelLocation.X + Label2.Width, 183)
                    ProgramDataTextBox.Width = ProgramDataTextBox.Width - 15
                    cmdChangeAppDataFolder.Location = New Point(cmdChangeAppDataFolder.Location.X, 183)
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
