Imports System.Resources
Imports App.Licensing

Namespace ZalvaVik.Dialogs
Partial Public Class AboutDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The string fields start as "" and the two lists are created here, so none of them is Nothing
    ''' when RefreshLicenseState passes them to the LicenseManager lookups.
    ''' </summary>
    Private _licenseCode As String = ""
    Private _productNameSuffix As String = ""
    Private LicenseCode As String = ""
    Private ProductName As String = ""
    Private _description As String = ""
    Private _licensedTo As String = ""
    Private _validToDate As String = ""
    Private _validFromDate As String = ""
    Private _licenseMode As String = ""
    Private _licenseCounter As String = ""
    Private _licenseNumber As String = ""
    Private _licenseFlags As String = ""
    Private _licenseProfile As String = ""
    Private _maintenanceStartDate As String = ""
    Private _maintenanceEndDate As String = ""
    Private _maintenanceStatusText As String = ""
    Private _maintenanceKey As String = ""
    Private _maintenanceCode As String = ""
    Private _licenseEdition As String = ""
    Private _programFilesPath As String = ""
    Private _appDataPath As String = ""
    Private _appDataFolder As String = ""
    Private _isLoaded As Boolean = False
    Private _appDataFolderName As String = ""
    Private _licenseWarnings As New List(Of String)
    Private _licenseErrors As New List(Of String)

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        MyBase.New()
        InitializeComponent()

    End Sub


    Public Sub New(ByVal objEval As Fennodex_LicEvaluation, loadAtStartup As Boolean, ByVal productLogo As Object,
                     ByVal programFilesPath As String, ByVal appDataPath As String, userDataPath As String, ByVal appDataFolderName As String, ByVal showAppDataFolderChangeTooltip As Boolean,
                     ByVal handler As Fennodex_LicEvaluation.AppDataFolderChangeCallback, ByVal licenseActivationHandler As Fennodex_LicEvaluation.LicenseActivatedCallback,
                     ByVal ProductUpgradeHandler As Fennodex_LicEvaluation.UpgradeCallback, ByVal LanguageCode As Int16)
        ' Me.New runs InitializeComponent first, so PictureBox1, cmdClose and the text boxes exist
        ' before any line below touches them.
        Me.New()
        _appDataFolderChangeCallback = handler
        _upgradeCallback = ProductUpgradeHandler
        ' The activation handler is assigned to LicenseManager, not to this form instance.
        LicenseManager.gobjLicenseActivationHandler = licenseActivationHandler
        _appDataFolder = userDataPath
        _isLoaded = showAppDataFolderChangeTooltip
        _appDataFolderName = appDataFolderName
        _evaluation = objEval
        'License files are saved in the appDataPath
        _programFilesPath = programFilesPath
        _appDataPath = appDataPath
        ' The evaluation object gets appDataPath before any license query below; userDataPath is
        ' only displayed, in ProgramDataTextBox.
        _evaluation.SetAppPath(appDataPath)
        Try
            ' productLogo is typed Object, so a value that cannot be used as an Image throws here;
            ' the exception is caught and the dialog opens without a logo.
            PictureBox1.Image = productLogo
        Catch ex As Exception

        End Try

        ' Code 1041 selects the Japanese resource set; any other value falls back to the default
        ' set. The code is also kept in _languageId for the later 1041 checks.
        If LanguageCode = 1041 Then
            _resourceManager = New ResourceManager(StringTable.JapaneseResourceName(), System.Reflection.Assembly.GetExecutingAssembly())

        Else
            _resourceManager = New ResourceManager(StringTable.DefaultResourceName(), System.Reflection.Assembly.GetExecutingAssembly())

        End If

        _languageId = LanguageCode

        ' Both calls come after _resourceManager and _languageId are set, because LoadDetails
        ' builds the title from both.
        ApplyResourceText()
        LoadDetails()
        ' The close button is relabelled and bolded only when the dialog opens at startup and the
        ' evaluation period has not expired. Japanese takes the label from the "<form
        ' name>.cancel" resource key; other languages take it from the string table.
        If loadAtStartup = True Then
            If _evaluation.IsEvalPeriodExpired = False Then
                If _languageId = 1041 Then
                    Me.cmdClose.Text = _resourceManager.GetString(Me.Name & ".cancel")
                Else
                    Me.cmdClose.Text = StringTable.DecodeAt41736Len12()
                End If
                Me.cmdClose.Font = New Font(Me.Font, System.Drawing.FontStyle.Bold)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Resource keys are built from Me.Name, so renaming the form changes which ".Title" and
    ''' ".cancel" entries are looked up.
    ''' </summary>
    Public Sub LoadDetails()
        Dim hostName As String = String.Empty
        Dim strFullComputerName As String = String.Empty

        Try
            Dim productDesc As String = ""
            ' In the module-based branch, product info is queried by module name. The title still
            ' uses the product short name, and the banner shows the long name without a version.
            If _evaluation.IsModuleBased() = True Then
                Dim moduleName As String = LicenseManager.gstrModuleName
                Call LicenseManager.GetProductCommonInfo(moduleName, "", "", "", "", 0, productDesc, "", "")
                If _languageId = 1041 Then
                    ' Japanese puts the product name before the resource title, while English puts
                    ' the title first, both joined by TitleSeparator.
                    Me.Text = LicenseManager.gstrProductShortName + StringTable.TitleSeparator() + _resourceManager.GetString(Me.Name & ".Title")

                Else
                    Me.Text = _resourceManager.GetString(Me.Name & ".Title") + StringTable.TitleSeparator() + LicenseManager.gstrProductShortName

                End If
                Me.lblProductBanner.Text = LicenseManager.gstrProductLongName & _productNameSuffix
                Me.txtProductBanner.Text = LicenseManager.gstrProductLongName & _productNameSuffix

            Else
                ' In the core branch, the title uses the description returned by
                ' GetProductCommonInfo for the short name, and the banner adds the version. For
                ' example, long name "Suite", empty suffix and version "2.1" give "Suite", a new
                ' line, the version label, then "2.1".
                Dim coreProdName As String = LicenseManager.gstrProductShortName
                Call LicenseManager.GetProductCommonInfo(coreProdName, "", "", "", "", 0, productDesc, "", "")

                If _languageId = 1041 Then
                    Me.Text = productDesc + StringTable.TitleSeparator() + _resourceManager.GetString(Me.Name & ".Title")
                Else
                    Me.Text = _resourceManager.GetString(Me.Name & ".Title") + StringTable.TitleSeparator() + productDesc
                End If
                Me.lblProductBanner.Text = LicenseManager.gstrProductLongName & _productNameSuffix & Environment.NewLine & StringTable.LogHeaderVersionLabel() & LicenseManager.gstrProductVersion
                Me.txtProductBanner.Text = StringTable.TitleSeparator() & LicenseManager.gstrProductLongName & _productNameSuffix & StringTable.DecodeAt20Len4() & LicenseManager.gstrProductVersion
            End If

            Me.lblCopyRight.Text = LicenseManager.gstrCopyright
            Me.ProgramFilesBox.Text = _programFilesPath
            Me.ProgramDataTextBox.Text = _appDataFolder

            ' Two name formats are fetched: the NetBIOS name for txtComputerName and the fully
            ' qualified DNS name for txtFullComputerName. Each is handled on its own, so one can
            ' be shown while the other falls back.
            hostName = LicenseManager.GetDiffNameFormatForComputer(LicenseManager.COMPUTER_NAME_FORMAT.ComputerNameNetBIOS)
            strFullComputerName = LicenseManager.GetDiffNameFormatForComputer(LicenseManager.COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)

            ' An empty or null name shows LoadText044 in red; otherwise the name is shown
            ' lower-cased in black.
            If Not String.IsNullOrEmpty(hostName) Then
                Me.txtComputerName.Text = hostName.ToLower()
                Me.txtComputerName.ForeColor = Color.Black
            Else
                Me.txtComputerName.Text = StringTable.LoadText044()
                Me.txtComputerName.ForeColor = Color.Red
            End If
            If Not String.IsNullOrEmpty(strFullComputerName) Then
                Me.txtFullComputerName.Text = strFullComputerName.ToLower()
                Me.txtFullComputerName.ForeColor = Color.Black
            Else
                Me.txtFullComputerName.Text = StringTable.LoadText044()
                Me.txtFullComputerName.ForeColor = Color.Red
            End If

        Catch ex As Exception
        Finally
            ' Any exception in the display code above is caught and dropped. RefreshLicenseState
            ' still runs from Finally, so the license area is filled even if the banner or name
            ' lookup fails.
            RefreshLicenseState()
        End Try

    End Sub

    ''' <summary> Loads the license status string from CLI Evalutation layer object and 
    '''   sets it to appropriate texbox controls.  </summary>
    Private Sub RefreshLicenseState()
        Dim sFontBold As Drawing.Font

        Dim sFont As Drawing.Font
        sFont = Me.cmdLicenseAgreement.Font
        sFontBold = New Font(sFont, FontStyle.Bold)

        ' Both branches first call UpdateLicenseInfo with the same arguments and then pass this
        ' class's license fields and warning and error lists to the lookup. Only the lookup and
        ' the follow-up display routine differ.
        Try
            Dim strLicInfo As String = ""

            ' Both branches key on DecodeAt47092Len30 and DecodeAt46068Len6, as AboutDialog.ModuleTabs
            ' does; the module branch passes the module name and version, the core branch the product's.
            If Me._evaluation.IsModuleBased = True Then
                Me._evaluation.UpdateLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion, "", "", "", "", 0, "")
                LicenseManager.GetORPutModuleLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6(), LicenseManager.gstrConfigFileName, LicenseManager.gstrModuleName, LicenseManager.gstrModuleVersion,
                            "", "", _licenseCode, _licenseNumber, _licenseFlags, _licenseProfile, LicenseCode, ProductName, _description, _evalDurationDays, "", _licensedTo, "", "", "", _validToDate, "", _validFromDate, _licenseMode, _licenseCounter, _licenseWarnings, _licenseErrors, _licenseEdition)
                ' Module licenses are shown by PopulateLicenseDetails, and core licenses by
                ' RefreshLicenseDisplay. Both receive strLicInfo, which is still "" here.
                Call PopulateLicenseDetails(strLicInfo)
            Else
                Me._evaluation.UpdateLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion, "", "", "", "", 0, "")

                LicenseManager.GetORPutLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6(), LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion, "", "", _licenseCode, _licenseNumber, _licenseFlags, _licenseProfile, LicenseCode, ProductName, _description, _evalDurationDays, "", _licensedTo, "", "", "", _validToDate, "", _validFromDate, _licenseMode, _licenseCounter, _licenseWarnings, _licenseErrors, _licenseEdition)
                Call RefreshLicenseDisplay(strLicInfo)
            End If

        Catch ex As Exception
            ' On any failure the expiration panel is brought to the front. txtLicenseInfo then
            ' gets a fixed message and two line breaks in the normal text colour, followed by the
            ' exception message in red.
            Me.pnlExpiration.Visible = True
            Me.pnlExpiration.BringToFront()
            ' Setting SelectionColor before SelectedText gives the inserted text that colour, so
            ' the two assignments must stay in this order for each piece.
            Me.txtLicenseInfo.SelectionColor = System.Drawing.Color.FromKnownColor(Drawing.KnownColor.ControlText)
            Me.txtLicenseInfo.SelectedText = StringTable.TextAt41134Len126() & Environment.NewLine & Environment.NewLine
            Me.txtLicenseInfo.SelectionColor = System.Drawing.Color.Red
            Me.txtLicenseInfo.SelectedText = ex.Message
        End Try
    End Sub

End Class
End Namespace
