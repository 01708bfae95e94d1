Imports System.Globalization
Imports System.Resources
Imports System.Reflection.Assembly
Imports App.Licensing

Namespace ZalvaVik
Public Class Fennodex_LicEvaluation


#Region "Private Data Members"
    ''' <summary>
    ''' Evaluation length in days. GetExpirationPeriod sets it in IsEvalPeriodExpired, Evaluation,
    ''' EvaluationForModule and the subscription and maintenance checks. IsWithinEvalPeriod uses it
    ''' as an exclusive upper bound, so it must be loaded before CheckEvaluationDays runs; at 0,
    ''' every usage date fails the window test.
    ''' </summary>
    Private m_TotalEvalDays As Short                'maximum length for evaluation.
    ''' <summary>
    ''' Day difference between the first stored usage date and today, written by CheckEvaluationDays
    ''' through LicenseManager.GetDateDiffValues. UpdateLicenseInfo resets it to 0. Outside the
    ''' valid-from branch for the three dated license types, the current day number is m_ElapsedDays
    ''' + 1.
    ''' </summary>
    Private m_ElapsedDays As Short
    ''' <summary>
    ''' GetExpirationPeriod sets it to False on entry and to True when the period token is parsed;
    ''' another specific token clears it again. The final value is copied to the shared
    ''' LicenseManager.gbDateFlag only after the token loop completes.
    ''' </summary>
    Private m_DateFlag As Boolean
    ''' <summary>
    ''' One-based array of usage date strings taken from the license file. Index 0 is never written.
    ''' GetExpirationPeriod grows the array with ReDim Preserve to m_UsageCount each time it finds a
    ''' usage token, so the valid entries are 1 through m_UsageCount.
    ''' </summary>
    Private m_UsageDates() As String
    ''' <summary>
    ''' Count of usage dates held in m_UsageDates. GetExpirationPeriod stops adding once it reaches
    ''' 25000. CheckEvaluationDays and AreUsageDatesReached do their work only below that value; at
    ''' or above it they fall through and return False.
    ''' </summary>
    Private m_UsageCount As Short                   ' Maximum = 25000
    ''' <summary>
    ''' Set by SetNoExpiry or by a period token whose value matches the no-expiry text. When True,
    ''' Evaluation and EvaluationForModule skip the day-count check and return the evaluation flag
    ''' directly.
    ''' </summary>
    Private m_NoExpiry As Boolean
    ''' <summary>
    ''' Only the first non-empty title is kept. SetProductTitle and GetExpirationPeriod both assign
    ''' it only while it is empty. CheckStateForModule returns state 5 while it is still empty.
    ''' </summary>
    Private m_ProductTitle As String
    Private m_ModuleName As String
    Private m_CustomerName As String
    Private m_StartDay As Short
    Private m_StateFlag As Boolean
    Private m_Copyright As String
    Public strMsg As String
    ''' <summary>
    ''' Full path of the license file, built by SetAppPath from the application path and
    ''' LicenseManager.strLicenseFile. GetExpirationPeriod and IsModuleBased read this file, and
    ''' WriteUsageStamp writes to it.
    ''' </summary>
    Private m_LicenseFilePath As String
    ''' <summary>
    ''' Raw license type read from the license record. Many branches compare it with StringTable
    ''' values to choose expiry, upgrade and day-count rules.
    ''' </summary>
    Private m_LicenseType As String                 'License Type
    Private m_LicenseDisplayName As String
    Private m_LicenseDescription As String
    ''' <summary>
    ''' Number of licenses as read from the record; GetNumLicense returns it unchanged.
    ''' </summary>
    Private m_NumLicense As String                  'Number of licenses
    Private m_LicenseEdition As String              'License Edition
    Private m_ProductKey As String
    Private m_ProductState As String
    Private m_ProductInfo As String
    ''' <summary>
    ''' In module mode, ReadModuleLicenseInfo stores the record's product-info output here.
    ''' EvaluationForModule then overwrites it with LicenseManager.gstrModuleVersion before the read
    ''' happens.
    ''' </summary>
    Private m_ModuleVersion As String
    Private m_ExtraInfo As String
    Private m_ExtraText As String
    Private m_ExtraCount As Short
    Private m_TransactionID As String
    Private m_CustomerEmail As String
    Private m_PurchasedDate As String
    ''' <summary>
    ''' Valid-until date kept as the raw string from the record. The ValidUntilDate property
    ''' converts it to the current culture format on each read, and IsEvalPeriodExpired and
    ''' GetRemainingLicenseDays compare it with today.
    ''' </summary>
    Private m_ValidUntilDate As String
    Private m_ExtraValue As String
    ''' <summary>
    ''' Valid-from date as a raw string. A future value puts Evaluation into the prior-activation
    ''' state, forces IsEvalPeriodExpired to False and makes IsPriorActivated True.
    ''' </summary>
    Private m_ValidFromDate As String
    Private m_ValidUntilDisplayName As String
    Private m_ValidFromDisplayName As String
    Private m_UnitDisplayName As String
    Private m_TotalNumberOfUnits As String
    ''' <summary>
    ''' Text appended to messages shown by ShowMessage. MapDigits and ComputeCode set it on success;
    ''' IsItFirstTime, GetIDFromCFG and ConfigureMechine reset it to empty. ShowMessage adds a
    ''' StringTable prefix to it in place, so the field holds the prefixed form afterwards.
    ''' </summary>
    Private m_MessageSuffix As String
    Private m_ModuleDetails As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds the activation form created by RegisterProduct so the form stays reachable until the
    ''' next registration replaces it.
    ''' </summary>
    Private m_ActivationForm As ActivationForm
    ''' <summary>
    ''' Language selector. In the silent branch of RegisterProduct, the value 1041 is the only one
    ''' that passes m_resourceManger to ActivateProduct_common; any other value passes Nothing.
    ''' </summary>
    Private m_LanguageCode As Short
    ''' <summary>
    ''' Defaults to True. When False, the cancel messages in Evaluation and EvaluationForModule are
    ''' not shown, and RegisterProduct activates through LicenseManager.ActivateProduct_common
    ''' instead of opening ActivationForm.
    ''' </summary>
    Private m_ShowDialog As Boolean = True
    ''' <summary>
    ''' Maps module name to limit text. It is filled pairwise from m_ModuleList and m_ModuleLimits
    ''' after each license read. A key is added only when absent, so the first limit recorded for a
    ''' module wins and later reads never overwrite it.
    ''' </summary>
    Private m_LicenseLimit As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Parallel to m_ModuleLimits: element i of each list forms one entry of m_LicenseLimit. Each
    ''' license read replaces both lists together.
    ''' </summary>
    Private m_ModuleList As List(Of String) = New List(Of String)
    Private m_ModuleLimits As List(Of String) = New List(Of String)

#End Region

#Region "Events"
    ''' <summary>
    ''' Raised only by OnActivationComplete; this class never raises it on its own.
    ''' </summary>
    Public Event ActivationComplete()
#End Region

#Region "Properties"
    ''' <summary>
    ''' Stored in the shared LicenseManager.strPurchaseUrl, so every instance sees the same value.
    ''' InitializeDefaults resets it whenever an instance is constructed.
    ''' </summary>
    Public Property PurchaseUrl()
        Set(ByVal Value)
            LicenseManager.strPurchaseUrl = Value
        End Set
        Get
            Return LicenseManager.strPurchaseUrl
        End Get
    End Property

    ''' <summary>
    ''' An empty value is ignored, so the name set by InitializeDefaults stays in place.
    ''' </summary>
    Public Property ConfigFile()
        Set(ByVal Value)
            If Value <> "" Then
                LicenseManager.strConfigFileName = Value
            End If
        End Set
        Get
            Return LicenseManager.strConfigFileName
        End Get
    End Property

    ''' <summary>
    ''' As with ConfigFile, an empty value leaves the existing shared name unchanged.
    ''' </summary>
    Public Property ActinfoFile()
        Set(ByVal Value)
            If Value <> "" Then
                LicenseManager.strActInfoFileName = Value
            End If
        End Set
        Get
            Return LicenseManager.strActInfoFileName
        End Get
    End Property

    ''' <summary>
    ''' SetAppPath joins the shared LicenseManager.strLicenseFile to the application path to build
    ''' m_LicenseFilePath. Assign this before calling SetAppPath, or the path keeps the old file
    ''' name.
    ''' </summary>
    Public Property LicenseFile()
        Set(ByVal Value)
            If LicenseManager.strLicenseFile <> "" Then
                LicenseManager.strLicenseFile = Value
            End If
        End Set
        Get
            Return LicenseManager.strLicenseFile
        End Get
    End Property

    ''' <summary>
    ''' Wraps the shared LicenseManager.lstModules. LoadModules clears and refills that list in
    ''' place, so a reference obtained here reflects later loads.
    ''' </summary>
    Public Property Modules As List(Of String)
        Get
            Return LicenseManager.lstModules
        End Get

        Set(value As List(Of String))
            LicenseManager.lstModules = value
        End Set
    End Property

    ''' <summary>
    ''' Exposed per instance. Nothing else in this class reads it or fills it.
    ''' </summary>
    Public Property ModuleDetails As Generic.Dictionary(Of String, String)
        Get
            Return m_ModuleDetails
        End Get
        Set(ByVal value As Generic.Dictionary(Of String, String))
            m_ModuleDetails = value
        End Set
    End Property

    ''' <summary>
    ''' The write-only properties from here through ProductLogFilePath only forward values to shared
    ''' LicenseManager globals. Set them before Evaluation, EvaluationForModule or RegisterProduct,
    ''' because those methods read the globals rather than instance fields.
    ''' </summary>
    Public WriteOnly Property ProductLongName()
        Set(ByVal Value)
            LicenseManager.gstrProductLongName = Value
        End Set
    End Property

    ''' <summary>
    ''' In module-based mode, Evaluation refuses to continue while this shared name is empty.
    ''' EvaluationForModule, IsEligibleforUpgrade, GetExpirationPeriod and the state checks use it
    ''' to pick the module's section of the file.
    ''' </summary>
    Public WriteOnly Property ModuleName()
        Set(ByVal Value)
            LicenseManager.gstrModuleName = Value
        End Set
    End Property

    Public WriteOnly Property ProductShortName()
        Set(ByVal Value)
            LicenseManager.gstrProductShortName = Value
        End Set
    End Property

    ''' <summary>
    ''' RegisterProduct reads this global as the version for ActivateProduct_common and for the
    ''' license re-read that follows activation.
    ''' </summary>
    Public WriteOnly Property ProductVersion()
        Set(ByVal Value)
            LicenseManager.gstrProductVersion = Value
        End Set
    End Property

    Public WriteOnly Property ModuleVersion()
        Set(ByVal Value)
            LicenseManager.gstrModuleVersion = Value
        End Set
    End Property

    Public WriteOnly Property CurrentNumberOfUnits()
        Set(ByVal Value)
            LicenseManager.gstrCurrentNumberOfUnits = Value
        End Set
    End Property

    ''' <summary>
    ''' Every WriteToLogFile call in this class writes to this path, including those in Catch
    ''' blocks.
    ''' </summary>
    Public WriteOnly Property ProductLogFilePath()
        Set(ByVal Value)
            LicenseManager.gstrProductLogFilePath = Value
        End Set
    End Property

    ''' <summary>
    ''' This and the other read-only license properties return fields copied by UpdateLicenseInfo,
    ''' ReadLicenseInfo or ReadModuleLicenseInfo when called with an iOption other than 1 or 2.
    ''' Before such a read they return Nothing.
    ''' </summary>
    Public ReadOnly Property CustomerName() As String
        Get
            Return m_CustomerName
        End Get
    End Property

    Public ReadOnly Property LicenseType() As String
        Get
            Return m_LicenseType
        End Get
    End Property

    Public ReadOnly Property LicenseDisplayName() As String
        Get
            Return m_LicenseDisplayName
        End Get
    End Property

    Public ReadOnly Property LicenseDescription() As String
        Get
            Return m_LicenseDescription
        End Get
    End Property

    ''' <summary>
    ''' Reading this property has side effects: it reloads the period from the license file,
    ''' publishes it to gnTotal and, through CheckEvaluationDays, may write a usage stamp. Steps
    ''' that follow may overwrite the result, so the last applicable rule decides. A future
    ''' valid-from date is checked last and always gives False.
    ''' </summary>
    Public ReadOnly Property IsEvalPeriodExpired() As Boolean
        Get
            m_TotalEvalDays = GetExpirationPeriod()
            LicenseManager.gnTotal = m_TotalEvalDays  'Assigning maximum trial days to gnTotal
            ' gbExceed is set True by Evaluation when the day check fails and is cleared by
            ' UpdateLicenseInfo. While it is True, this property does not run a new day check.
            If LicenseManager.gbExceed = False Then
                ' CheckEvaluationDays returns False when any stored usage date falls outside the
                ' window, when the usage count has reached 25000, or when the stamp write fails.
                If CheckEvaluationDays() = True Then
                    If LicenseManager.gbExceed = False Then
                        IsEvalPeriodExpired = False
                    Else
                        IsEvalPeriodExpired = True
                    End If
                Else
                    IsEvalPeriodExpired = True
                End If

            Else
                IsEvalPeriodExpired = True
            End If
            ' For these two license types the day-count result is dropped. They are still subject
            ' to the valid-until check that follows, which can set True again.
            If m_LicenseType = StringTable.DecodeAt6134Len26() Or m_LicenseType = StringTable.DecodeAt4924Len28() Then
                IsEvalPeriodExpired = False
            End If

            ' Check if the license has expired
            If Not String.IsNullOrEmpty(m_ValidUntilDate) Then  'Checking valid until reached
                Dim blnIsValidUntilReached As Boolean
                blnIsValidUntilReached = LicenseManager.IsValidUntilReached(m_ValidUntilDate)
                If blnIsValidUntilReached Then
                    IsEvalPeriodExpired = True
                End If
            End If
            'For subscriptions valid until dates
            If m_LicenseType = StringTable.DecodeAt2468Len24() Then
                'Subscription files should have valid until date
                If Not String.IsNullOrEmpty(m_ValidUntilDate) Then
                    If LicenseManager.IsValidUntilReached(m_ValidUntilDate) Then
                        IsEvalPeriodExpired = True
                    End If
                Else
                    'Valid until date is mandatory for subscriptions
                    IsEvalPeriodExpired = False

                End If

            End If

            Dim dtmValidFrom As Date
            ' Runs last, so it overrides every earlier step. Example: valid-from is tomorrow and
            ' valid-until has passed; the property still returns False because the license is not
            ' yet in effect.
            If Not m_ValidFromDate = "" Then
                dtmValidFrom = LicenseManager.GetDateinCurrentCultureFormat(m_ValidFromDate)
                If Date.Compare(Date.Now.Date, dtmValidFrom.Date) < 0 Then
                    IsEvalPeriodExpired = False
                End If
            End If
        End Get

    End Property

    Public ReadOnly Property TransactionID() As String
        Get
            Return m_TransactionID
        End Get
    End Property

    Public ReadOnly Property CustomerEmail() As String
        Get
            Return m_CustomerEmail
        End Get
    End Property

    Public ReadOnly Property PurchasedDate() As String
        Get
            Return m_PurchasedDate
        End Get
    End Property

    ''' <summary>
    ''' The result is False unless a non-empty valid-from date has been reached according to
    ''' LicenseManager.IsValidFromStarted.
    ''' </summary>
    Public ReadOnly Property IsEvalPeriodStarted() As Boolean
        Get
            If m_LicenseType = StringTable.DecodeAt6134Len26() Or m_LicenseType = StringTable.DecodeAt4924Len28() Then
                IsEvalPeriodStarted = False
            End If

            If Not String.IsNullOrEmpty(m_ValidFromDate) Then
                Dim blnIsValidFromReached As Boolean
                blnIsValidFromReached = LicenseManager.IsValidFromStarted(m_ValidFromDate)
                If blnIsValidFromReached Then
                    IsEvalPeriodStarted = True
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Falls back to a StringTable default when the record gave no display name. The default is
    ''' cached in the field, so later reads skip the lookup until a license read replaces the field.
    ''' </summary>
    Public ReadOnly Property ValidUntilDisplayName() As String
        Get

            If m_ValidUntilDisplayName = "" Then
                m_ValidUntilDisplayName = StringTable.TextAt4258Len22()
            End If
            Return m_ValidUntilDisplayName
        End Get
    End Property

    ''' <summary>
    ''' Converts the raw stored date on each read with LicenseManager.GetDateinCurrentCultureFormat,
    ''' so the format follows the current culture at read time.
    ''' </summary>
    Public ReadOnly Property ValidUntilDate() As String
        Get
            Return LicenseManager.GetDateinCurrentCultureFormat(m_ValidUntilDate)
        End Get
    End Property

    ''' <summary>
    ''' Same lazy default as ValidUntilDisplayName, using a different StringTable entry.
    ''' </summary>
    Public ReadOnly Property ValidFromDisplayName() As String
        Get
            If m_ValidFromDisplayName = "" Then
                m_ValidFromDisplayName = StringTable.TextAt10666Len20()
            End If
            Return m_ValidFromDisplayName
        End Get
    End Property

    Public ReadOnly Property ValidFromDate() As String
        Get
            Return LicenseManager.GetDateinCurrentCultureFormat(m_ValidFromDate)
        End Get
    End Property

    Public ReadOnly Property LicenseEdition() As String
        Get
            Return m_LicenseEdition
        End Get
    End Property

    Public ReadOnly Property UnitDisplayName() As String
        Get
            Return m_UnitDisplayName
        End Get
    End Property

    Public ReadOnly Property TotalNumberOfUnits() As String
        Get
            Return m_TotalNumberOfUnits
        End Get
    End Property

    ''' <summary>
    ''' Two groups of license types are handled. Both read the upgrade token with IsUpgradeEligible
    ''' and compare it case-insensitively with StringTable.TextAt2884Len6. On a match, the first
    ''' group is eligible when maintenance has not expired and the second when the subscription has
    ''' not expired. A mismatched token or any other type returns the default False.
    ''' </summary>
    Public ReadOnly Property IsEligibleforUpgrade() As Boolean
        Get
            If m_LicenseType = StringTable.DecodeAt6134Len26() Or m_LicenseType = StringTable.DecodeAt4924Len28() Then

                Dim strUPgradeLimit As String = ""

                ' IsModuleBased re-reads and converts the license file on every call. In module
                ' mode the shared module name selects which config-file section the token is read
                ' from.
                If Me.IsModuleBased = True Then
                    strUPgradeLimit = IsUpgradeEligible(LicenseManager.gstrModuleName)
                Else
                    strUPgradeLimit = IsUpgradeEligible()
                End If

                ' InvariantCultureIgnoreCase means the casing of the token in the file does not
                ' change the outcome.
                If String.Equals(strUPgradeLimit, StringTable.TextAt2884Len6(), StringComparison.InvariantCultureIgnoreCase) Then
                    If IsModuleBased() Then
                        ' IsMaintenanceExpired also reloads usage dates through
                        ' GetExpirationPeriod and reports expired when any stored usage date is
                        ' later than today.
                        If IsMaintenanceExpired(LicenseManager.gstrModuleName) Then
                            Return False 'Not Eligible for Upgrade
                        Else
                            Return True 'Eligible for Upgrade
                        End If

                    Else
                        If IsMaintenanceExpired() Then
                            Return False 'Not Eligible for Upgrade
                        Else
                            Return True 'Eligible for Upgrade
                        End If
                    End If
                End If

            ElseIf m_LicenseType = StringTable.DecodeAt2804Len22() Or m_LicenseType = StringTable.DecodeAt6072Len36() Or m_LicenseType = StringTable.DecodeAt2468Len24() Then
                Dim strUPgradeLimit As String = ""

                If Me.IsModuleBased = True Then
                    strUPgradeLimit = IsUpgradeEligible(LicenseManager.gstrModuleName)
                Else
                    strUPgradeLimit = IsUpgradeEligible()
                End If

                If String.Equals(strUPgradeLimit, StringTable.TextAt2884Len6(), StringComparison.InvariantCultureIgnoreCase) Then
                    If IsModuleBased() Then
                        ' IsSubscriptionExpired returns False when the config text has no
                        ' valid-until token, so a subscription record without that token counts as
                        ' eligible here.
                        If IsSubscriptionExpired(LicenseManager.gstrModuleName) Then
                            Return False 'Not Eligible for Upgrade
                        Else
                            Return True 'Eligible for Upgrade
                        End If

                    Else
                        If IsSubscriptionExpired() Then
                            Return False 'Not Eligible for Upgrade
                        Else
                            Return True 'Eligible for Upgrade
                        End If
                    End If
                End If

            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the live dictionary, so callers see entries added by later license reads and can
    ''' change its contents.
    ''' </summary>
    Public ReadOnly Property LicenseLimit() As Generic.Dictionary(Of String, String)
        Get
            Return m_LicenseLimit
        End Get
    End Property

    ''' <summary>
    ''' True only when valid-from is later than today, comparing date parts only. Example:
    ''' valid-from two days ahead gives True; valid-from today or earlier, or an empty value, gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsPriorActivated() As Boolean
        Get
            If Not String.IsNullOrEmpty(m_ValidFromDate) Then
                Dim dtmValidFrom As Date
                dtmValidFrom = LicenseManager.GetDateinCurrentCultureFormat(m_ValidFromDate)
                ' Date.Compare on the Date parts ignores the time of day, so a valid-from of today
                ' never counts as prior.
                If Date.Compare(Date.Now.Date, dtmValidFrom.Date) < 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' RegisterProduct checks this value; see the field comment for the effect of 1041.
    ''' </summary>
    Public Property LanguageCode() As Short
        Get
            Return m_LanguageCode
        End Get
        Set(ByVal value As Short)
            m_LanguageCode = value
        End Set
    End Property

    ''' <summary>
    ''' Set to False before calling Evaluation or RegisterProduct to suppress the message boxes and
    ''' activation form described on m_ShowDialog.
    ''' </summary>
    Public WriteOnly Property ToShowDialog() As Boolean
        Set(ByVal value As Boolean)
            m_ShowDialog = value
        End Set
    End Property

    ''' <summary>
    ''' Created in the constructor. Evaluation, EvaluationForModule and ConfigureMechine check it
    ''' for Nothing and, when present, take message text from it with the key from StringTable;
    ''' otherwise they use StringTable fallback text.
    ''' </summary>
    Public m_resourceManger As ResourceManager

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Writes the shared LicenseManager.gbOkFlag, so the value is visible to all instances.
    ''' </summary>
    Private Sub SetOkFlag(ByVal bFlag As Boolean)
        LicenseManager.gbOkFlag = bFlag
    End Sub

    ''' <summary>
    ''' Used by GetExpirationPeriod when it meets the no-expiry token.
    ''' </summary>
    Private Sub SetNoExpiry()
        m_NoExpiry = True
    End Sub

    ''' <summary>
    ''' Resets shared LicenseManager state. Constructing any new instance therefore overwrites the
    ''' purchase URL, file names and full-version flag set earlier through another instance's
    ''' properties.
    ''' </summary>
    Private Sub InitializeDefaults()
        LicenseManager.gbActivateFullVersion = False
        LicenseManager.strPurchaseUrl = StringTable.TextAt40562Len28()
        LicenseManager.strConfigFileName = StringTable.TextAt28658Len14()
        LicenseManager.strActInfoFileName = StringTable.TextAt28244Len22()
        LicenseManager.strLicenseFile = StringTable.TextAt27918Len14()
    End Sub

#End Region

#Region "Constructor for the class"
    ''' <summary>
    ''' The resource set name is chosen from LanguageCode at construction, before any caller can set
    ''' it. IIf evaluates both StringTable calls before choosing one.
    ''' </summary>
    Sub New()
        m_resourceManger = New ResourceManager(IIf(LanguageCode = 1041, StringTable.JapaneseResourceName(), StringTable.DefaultResourceName()), GetExecutingAssembly)
        ' Runs after the resource manager is created, so the shared defaults are in place before
        ' any property setter is called on the new instance.
        InitializeDefaults()
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Only the first call made while the title is empty has any effect; later calls are ignored.
    ''' GetExpirationPeriod fills the same field under the same first-value rule, so whichever runs
    ''' first wins.
    ''' </summary>
    Public Sub SetProductTitle(ByVal strProductTitle As String, Optional ByRef bSpace As Boolean = False)
        If m_ProductTitle = "" Then
            m_ProductTitle = strProductTitle
        End If
    End Sub

    ''' <summary>
    ''' m_Copyright keeps the first non-empty value. The shared gstrCopyright is updated on every
    ''' call, and an empty argument falls back to the StringTable default text. The evaluation loops
    ''' call this again with m_Copyright to restore the global.
    ''' </summary>
    Public Sub SetCopyrightString(ByVal strCopyright As String)
        If m_Copyright = "" Then
            m_Copyright = strCopyright
        End If

        'Assign Default Copyright
        If strCopyright = "" Then
            LicenseManager.gstrCopyright = StringTable.TextAt16392Len122()
        Else
            LicenseManager.gstrCopyright = strCopyright
        End If
    End Sub
    ''' <summary>
    ''' Builds m_LicenseFilePath and the shared gstrLicenseFileName from the application path. A
    ''' path that does not end with the separator from StringTable.DecodeAt2158Len2 gets it
    ''' inserted, so the two forms of the same path give the same file paths. A null or empty path
    ''' leaves all three values untouched.
    ''' </summary>
    Public Sub SetAppPath(ByVal szAppPath As String)
        If String.IsNullOrEmpty(szAppPath) = False Then
            If szAppPath.EndsWith(StringTable.DecodeAt2158Len2()) = False Then
                m_LicenseFilePath = szAppPath & StringTable.DecodeAt2158Len2() & LicenseManager.strLicenseFile
                LicenseManager.gstrLicenseFileName = szAppPath & StringTable.TextAt2158Len24()
            Else
                m_LicenseFilePath = szAppPath & LicenseManager.strLicenseFile
                LicenseManager.gstrLicenseFileName = szAppPath & StringTable.DecodeAt2160Len22()
            End If
            ' CheckState, CheckStateForModule, IsModuleBased and IsItFirstTime call this method
            ' with the shared gszAppPath, so this assignment is what those later calls read back.
            LicenseManager.gszAppPath = szAppPath
        End If
    End Sub
    ''' <summary>
    ''' Short overload: passes empty user-data path and folder name, no tooltip and no callbacks.
    ''' The dialog is modal, so the method returns only after it closes.
    ''' </summary>
    Public Sub ShowAboutDialog(ByVal objOwnerForm As Object, ByVal loadAtStartup As Boolean, _
                  ByVal productLogo As Object, ByVal programFilesPath As String, ByVal appDataPath As String, ByVal sLanguageCode As Short)
        Dim objAbout As New Dialogs.AboutDialog(Me, loadAtStartup, productLogo, programFilesPath, appDataPath, "", "", False, Nothing, Nothing, Nothing, sLanguageCode)
        objAbout.ShowDialog(objOwnerForm)
        objAbout = Nothing
    End Sub
    ''' <summary>
    ''' Full overload. The three callbacks are handed to the about dialog, which decides when to
    ''' invoke them.
    ''' </summary>
    Public Sub ShowAboutDialog(ByVal objOwnerForm As Object, ByVal loadAtStartup As Boolean, _
                  ByVal productLogo As Object, ByVal programFilesPath As String, ByVal appDataPath As String, ByVal userDataPath As String, ByVal appDataFolderName As String, ByVal showAppDataFolderChangeTooltip As Boolean, ByVal handler As AppDataFolderChangeCallback, ByVal licenseActivationHandler As LicenseActivatedCallback, ByVal UpgradeHandler As UpgradeCallback, ByVal sLanguageCode As Short)
        Dim objAbout As New Dialogs.AboutDialog(Me, loadAtStartup, productLogo, programFilesPath, appDataPath, userDataPath, appDataFolderName, showAppDataFolderChangeTooltip, handler, licenseActivationHandler, UpgradeHandler, sLanguageCode)
        objAbout.ShowDialog(objOwnerForm)
        objAbout = Nothing
    End Sub

    ''' <summary>
    ''' Shows the activation form modally and closes it when the dialog result is OK. The license
    ''' fields are not re-read afterwards; RegisterProduct does that.
    ''' </summary>
    Public Sub ShowRegisterDialog()

        Dim objRegister As ActivationForm
        Dim objDialogRes As DialogResult
        objRegister = New ActivationForm()
        objRegister = New ActivationForm()
        objDialogRes = objRegister.ShowDialog()
        If objDialogRes = DialogResult.OK Then
            objRegister.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reads or writes the license record through LicenseManager, depending on strReadFromOption.
    ''' In module mode the shared module name and version replace szSrcProductName and
    ''' szSrcProductVersion. With iOption 1 or 2 the values go only to the ByRef parameters. Any
    ''' other option copies them into the instance and resets the exceed flag and usage counters,
    ''' which ReadLicenseInfo does not do.
    ''' </summary>
    Public Sub UpdateLicenseInfo(ByVal iOption As Short, _
                ByVal strReadFromOption As String, _
                ByVal szConfigFileName As String, _
                ByVal szSrcProductName As String, _
                ByVal szSrcProductVersion As String, _
                Optional ByRef szProductName As String = "", _
                Optional ByRef szMajorVersion As String = "", _
                Optional ByRef szMinorVersion As String = "", _
                Optional ByRef szLicenseType As String = "", _
                Optional ByRef iEvalPeriod As Short = 0, _
                Optional ByRef szActivationID As String = "")

        Dim szProductKey As String = String.Empty
        Dim szProductState As String = String.Empty
        Dim szReadProductName As String = String.Empty
        Dim szProductInfo As String = String.Empty
        Dim szReadMajorVersion As String = String.Empty
        Dim szReadMinorVersion As String = String.Empty
        Dim szReadLicenseType As String = String.Empty
        Dim szLicenseDisplayName As String = String.Empty
        Dim szLicenseDescription As String = String.Empty
        Dim iTotalPeriod As Short
        Dim szTransactionNumber As String = String.Empty
        Dim szCustomerName As String = String.Empty
        Dim szCustomerEmail As String = String.Empty
        Dim szNumLicense As String = String.Empty
        Dim szPurchasedDate As String = String.Empty
        Dim szValidUntilDate As String = String.Empty
        Dim szReadActivationID As String = String.Empty
        Dim szValidFromDate As String = String.Empty
        Dim szValidUntilDisplayName As String = String.Empty
        Dim szValidFromDisplayName As String = String.Empty
        Dim szNumberOfUnits As String = String.Empty
        Dim szunitDisplayName As String = String.Empty
        Dim szLicenseEdition As String = String.Empty
        Dim sLicensedInfo() As String
        Dim strModulesList As New List(Of String)
        Dim strModuleLimits As New List(Of String)

        Try
            ' The module check re-reads the license file, so the routing follows the file's
            ' current contents, not the state of an earlier call.
            If IsModuleBased() Then
                LicenseManager.GetORPutModuleLicenseInfo(strReadFromOption, _
                StringTable.DecodeAt46068Len6(), szConfigFileName, LicenseManager.gstrModuleName,
                LicenseManager.gstrModuleVersion,
                szProductKey, szProductState, szReadProductName, szProductInfo, szReadMajorVersion, szReadMinorVersion,
                szReadLicenseType, szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber,
                szCustomerName, szCustomerEmail, szNumLicense, szPurchasedDate, szValidUntilDate, szReadActivationID,
                szValidFromDate, szValidUntilDisplayName, szValidFromDisplayName, strModulesList, strModuleLimits, szLicenseEdition)
            Else
                LicenseManager.GetORPutLicenseInfo(strReadFromOption, _
                StringTable.DecodeAt46068Len6(), szConfigFileName, szSrcProductName, szSrcProductVersion, _
                szProductKey, szProductState, szReadProductName, szProductInfo, szReadMajorVersion, szReadMinorVersion,
                szReadLicenseType, szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber,
                szCustomerName, szCustomerEmail, szNumLicense, szPurchasedDate, szValidUntilDate, szReadActivationID,
                szValidFromDate, szValidUntilDisplayName, szValidFromDisplayName, strModulesList, strModuleLimits, szLicenseEdition)
            End If
            ' Options 1 and 2 are query-only: instance fields, gnTotal and m_LicenseLimit stay as
            ' they were.
            If iOption = 1 Or iOption = 2 Then
                szProductName = szReadProductName
                szMajorVersion = szReadMajorVersion
                szMinorVersion = szReadMinorVersion
                szLicenseType = szReadLicenseType
                szActivationID = szReadActivationID
                iEvalPeriod = iTotalPeriod
            Else
                m_ProductKey = szProductKey
                m_ProductState = szProductState
                m_ProductInfo = szProductInfo
                m_LicenseType = szReadLicenseType
                m_LicenseDisplayName = szLicenseDisplayName
                m_LicenseDescription = szLicenseDescription
                ' gnTotal is shared; GetTotalPeriod returns it until IsEvalPeriodExpired or
                ' Evaluation replaces it with the parsed period.
                LicenseManager.gnTotal = iTotalPeriod
                m_TransactionID = szTransactionNumber
                m_CustomerName = szCustomerName
                m_CustomerEmail = szCustomerEmail
                m_NumLicense = szNumLicense
                m_PurchasedDate = szPurchasedDate
                m_ValidUntilDate = szValidUntilDate
                ' In this branch the activation ID is also handed back through the ByRef
                ' parameter.
                szActivationID = szReadActivationID
                m_ValidFromDate = szValidFromDate
                m_ValidUntilDisplayName = szValidUntilDisplayName
                m_ValidFromDisplayName = szValidFromDisplayName
                m_ModuleLimits = strModuleLimits
                m_ModuleList = strModulesList
                m_LicenseEdition = szLicenseEdition
                ' Clearing these means the next GetExpirationPeriod refills m_UsageDates from
                ' index 1, since ReDim Preserve resizes the array to the new count, and the next
                ' IsEvalPeriodExpired runs a full day check.
                LicenseManager.gbExceed = False
                m_UsageCount = 0 'Iteration count
                m_ElapsedDays = 0 'Exceed days.


                Dim count As Integer = 0

                ' Entries are built only when both lists have the same length; a mismatch leaves
                ' m_LicenseLimit unchanged. Example: modules {A, B} and limits {5, 10} add A→5 and
                ' B→10, but an existing key A keeps its earlier limit.
                If m_ModuleLimits.Count = m_ModuleList.Count Then
                    count = m_ModuleLimits.Count
                    For i As Integer = 0 To count - 1
                        If m_LicenseLimit.ContainsKey(m_ModuleList(i).ToString) = False Then
                            m_LicenseLimit.Add(m_ModuleList(i).ToString, m_ModuleLimits(i).ToString)
                        End If
                    Next
                End If
            End If

        Catch objException As Exception
            ' Errors are logged, not rethrown. Fields assigned before the failure keep their new
            ' values, and the rest keep their old ones.
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
            StringTable.LoadText391(), StringTable.TextAt598Len34())
        Finally

            ' Clearing the locals has no effect on ByRef outputs, which were already assigned in
            ' the Try block.
            szProductKey = Nothing
            szProductState = Nothing
            szReadProductName = Nothing
            szProductInfo = Nothing
            szReadMajorVersion = Nothing
            szReadMinorVersion = Nothing
            szReadLicenseType = Nothing
            szLicenseDisplayName = Nothing
            szLicenseDescription = Nothing
            iTotalPeriod = Nothing
            szTransactionNumber = Nothing
            szCustomerName = Nothing
            szCustomerEmail = Nothing
            szNumLicense = Nothing
            szPurchasedDate = Nothing
            szValidUntilDate = Nothing
            szReadActivationID = Nothing
            szValidFromDate = Nothing
            szValidUntilDisplayName = Nothing
            szValidFromDisplayName = Nothing
            szNumberOfUnits = Nothing
            szunitDisplayName = Nothing
            szLicenseEdition = Nothing
            sLicensedInfo = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Lets code outside the class raise ActivationComplete for this instance's subscribers.
    ''' </summary>
    Public Sub OnActivationComplete()
        RaiseEvent ActivationComplete()
    End Sub

    ''' <summary>
    ''' Takes the module list from the converted config text returned by GetConfigFileText, not from
    ''' the szConfigFileName argument. It replaces the shared lstModules with the comma-separated
    ''' names from the first matching token that has a value. When no such token exists, lstModules
    ''' keeps its old contents.
    ''' </summary>
    Public Sub LoadModules(ByVal szConfigFileName As String)
        Dim i, count As Short
        Dim sLicensedInfo() As String
        Dim strModules() As String
        Dim strConfigFileText As String = GetConfigFileText()
        Dim sValue As String
        Dim strModuleNames As String
        Dim sResult As String
        Dim sChar() As Char

        sValue = strConfigFileText


        ' A one-element Char array is built so Split cuts only on
        ' LicenseManager.LICENSEINFO_SEPARATOR.
        ReDim sChar(0)
        sChar(0) = LicenseManager.LICENSEINFO_SEPARATOR
        sLicensedInfo = sValue.Split(sChar)
        For i = sLicensedInfo.GetLowerBound(0) To sLicensedInfo.GetUpperBound(0)
            sResult = sLicensedInfo(i)
            If sResult.Contains(StringTable.TextAt66Len24()) Then
                ' Drops a fixed 12-character prefix and keeps the rest. A matching token shorter
                ' than 12 characters makes Substring throw, and this method has no handler for
                ' that.
                sResult = sResult.Substring(12, (sResult.Length - 12))
                If sResult <> "" Then
                    strModuleNames = sResult
                    ' Names are not trimmed, so a space after a comma stays part of the next
                    ' module name.
                    sChar = New Char() {","c}
                    strModules = strModuleNames.Split(sChar)
                    ' Cleared only once a non-empty list is found, so a token with an empty value
                    ' cannot wipe the current list.
                    LicenseManager.lstModules.Clear()
                    For count = strModules.GetLowerBound(0) To strModules.GetUpperBound(0)
                        LicenseManager.lstModules.Add(strModules(count))
                    Next
                    Exit For
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Non-module read used to refresh the instance after Evaluation and RegisterProduct, always
    ''' with iOption 3 in this class. Unlike UpdateLicenseInfo it always calls GetORPutLicenseInfo
    ''' and does not reset gbExceed or the usage counters, so a refresh does not undo the results of
    ''' a day check.
    ''' </summary>
    Private Function ReadLicenseInfo(ByVal iOption As Short, ByVal strReadFromOption As String, ByVal szConfigFileName As String, ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, Optional ByRef szProductName As String = "", Optional ByRef szMajorVersion As String = "", Optional ByRef szMinorVersion As String = "", Optional ByRef szLicenseType As String = "", Optional ByRef iEvalPeriod As Short = 0, Optional ByRef szActivationID As String = "") As Short

        Dim szProductKey As String = String.Empty
        Dim szProductState As String = String.Empty
        Dim szReadProductName As String = String.Empty
        Dim szProductInfo As String = String.Empty
        Dim szReadMajorVersion As String = String.Empty
        Dim szReadMinorVersion As String = String.Empty
        Dim szReadLicenseType As String = String.Empty
        Dim szLicenseDisplayName As String = String.Empty
        Dim szLicenseDescription As String = String.Empty
        Dim iTotalPeriod As Short = 0
        Dim szTransactionNumber As String = String.Empty
        Dim szCustomerName As String = String.Empty
        Dim szCustomerEmail As String = String.Empty
        Dim szNumLicense As String = String.Empty
        Dim szPurchasedDate As String = String.Empty
        Dim szValidUntilDate As String = String.Empty
        Dim szReadActivationID As String = String.Empty
        Dim szValidFromDate As String = String.Empty
        Dim szValidUntilDisplayName As String = String.Empty
        Dim szValidFromDisplayName As String = String.Empty
        Dim szNumberOfUnits As String = String.Empty
        Dim szunitDisplayName As String = String.Empty
        Dim szLicenseEdition As String = String.Empty
        Dim sLicensedInfo() As String
        Dim strModules As List(Of String) = New List(Of String)
        Dim strModuleNames As List(Of String) = New List(Of String)

        Try
            ' The two lists are passed in the module-list and module-limit positions, then
            ' assigned to m_ModuleList and m_ModuleLimits below, keeping the same pairing as
            ' UpdateLicenseInfo.
            LicenseManager.GetORPutLicenseInfo(strReadFromOption, _
                              StringTable.DecodeAt46068Len6(), szConfigFileName, szSrcProductName, szSrcProductVersion, _
                              szProductKey, szProductState, szReadProductName, szProductInfo, szReadMajorVersion, szReadMinorVersion,
                              szReadLicenseType, szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber,
                              szCustomerName, szCustomerEmail, szNumLicense, szPurchasedDate, szValidUntilDate, szReadActivationID,
                              szValidFromDate, szValidUntilDisplayName, szValidFromDisplayName, strModules, strModuleNames, szLicenseEdition)

            If iOption = 1 Or iOption = 2 Then
                szProductName = szReadProductName
                szMajorVersion = szReadMajorVersion
                szMinorVersion = szReadMinorVersion
                szLicenseType = szReadLicenseType
                szActivationID = szReadActivationID
                iEvalPeriod = iTotalPeriod
            Else
                m_ProductKey = szProductKey
                m_ProductState = szProductState
                m_ProductInfo = szProductInfo
                m_LicenseType = szReadLicenseType
                m_LicenseDisplayName = szLicenseDisplayName
                m_LicenseDescription = szLicenseDescription
                LicenseManager.gnTotal = iTotalPeriod
                m_TransactionID = szTransactionNumber
                m_CustomerName = szCustomerName
                m_CustomerEmail = szCustomerEmail
                m_NumLicense = szNumLicense
                m_PurchasedDate = szPurchasedDate
                m_ValidUntilDate = szValidUntilDate
                szActivationID = szReadActivationID
                m_ValidFromDate = szValidFromDate
                m_ValidUntilDisplayName = szValidUntilDisplayName
                m_ValidFromDisplayName = szValidFromDisplayName
                m_ModuleList = strModules
                m_ModuleLimits = strModuleNames
                m_LicenseEdition = szLicenseEdition
                Dim count As Integer = 0

                ' Same pairing rule as in UpdateLicenseInfo: entries are added only when the lists
                ' have equal length, and an existing key is never replaced.
                If m_ModuleLimits.Count = m_ModuleList.Count Then
                    count = m_ModuleLimits.Count
                    For i As Integer = 0 To count - 1
                        If m_LicenseLimit.ContainsKey(m_ModuleList(i).ToString) = False Then
                            m_LicenseLimit.Add(m_ModuleList(i).ToString, m_ModuleLimits(i).ToString)
                        End If
                    Next
                End If
            End If

        Catch objException As Exception

            ' Logged with a different StringTable source label than UpdateLicenseInfo, which tells
            ' the two read paths apart in the log.
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
             StringTable.LoadText391(), StringTable.TextAt416Len28())
        Finally

            szProductKey = Nothing
            szProductState = Nothing
            szReadProductName = Nothing
            szProductInfo = Nothing
            szReadMajorVersion = Nothing
            szReadMinorVersion = Nothing
            szReadLicenseType = Nothing
            szLicenseDisplayName = Nothing
            szLicenseDescription = Nothing
            iTotalPeriod = Nothing
            szTransactionNumber = Nothing
            szCustomerName = Nothing
            szCustomerEmail = Nothing
            szNumLicense = Nothing
            szPurchasedDate = Nothing
            szValidUntilDate = Nothing
            szReadActivationID = Nothing
            szValidFromDate = Nothing
            szValidUntilDisplayName = Nothing
            szValidFromDisplayName = Nothing
            szNumberOfUnits = Nothing
            szunitDisplayName = Nothing
            szLicenseEdition = Nothing
            sLicensedInfo = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Module counterpart of ReadLicenseInfo, using GetORPutModuleLicenseInfo. EvaluationForModule
    ''' calls it with the shared module name and version as the source.
    ''' </summary>
    Private Function ReadModuleLicenseInfo(ByVal iOption As Short, ByVal strReadFromOption As String, ByVal szConfigFileName As String, ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, Optional ByRef szProductName As String = "", Optional ByRef szMajorVersion As String = "", Optional ByRef szMinorVersion As String = "", Optional ByRef szLicenseType As String = "", Optional ByRef iEvalPeriod As Short = 0, Optional ByRef szActivationID As String = "") As Short

        Dim szProductKey As String = String.Empty
        Dim szProductState As String = String.Empty
        Dim szReadProductName As String = String.Empty
        Dim szProductInfo As String = String.Empty
        Dim szReadMajorVersion As String = String.Empty
        Dim szReadMinorVersion As String = String.Empty
        Dim szReadLicenseType As String = String.Empty
        Dim szLicenseDisplayName As String = String.Empty
        Dim szLicenseDescription As String = String.Empty
        Dim iTotalPeriod As Short = 0
        Dim szTransactionNumber As String = String.Empty
        Dim szCustomerName As String = String.Empty
        Dim szCustomerEmail As String = String.Empty
        Dim szNumLicense As String = String.Empty
        Dim szPurchasedDate As String = String.Empty
        Dim szValidUntilDate As String = String.Empty
        Dim szReadActivationID As String = String.Empty
        Dim szValidFromDate As String = String.Empty
        Dim szValidUntilDisplayName As String = String.Empty
        Dim szValidFromDisplayName As String = String.Empty
        Dim szNumberOfUnits As String = String.Empty
        Dim szunitDisplayName As String = String.Empty
        Dim szLicenseEdition As String = String.Empty
        Dim sLicensedInfo() As String
        Dim strModules As List(Of String) = New List(Of String)
        Dim strModuleNames As List(Of String) = New List(Of String)

        Try
            LicenseManager.GetORPutModuleLicenseInfo(strReadFromOption, _
                                  StringTable.DecodeAt46068Len6(), szConfigFileName, szSrcProductName, szSrcProductVersion, _
                                  szProductKey, szProductState, szReadProductName, szProductInfo, szReadMajorVersion, szReadMinorVersion,
                                  szReadLicenseType, szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber,
                                  szCustomerName, szCustomerEmail, szNumLicense, szPurchasedDate, szValidUntilDate, szReadActivationID,
                                  szValidFromDate, szValidUntilDisplayName, szValidFromDisplayName, strModules, strModuleNames, szLicenseEdition)

            If iOption = 1 Or iOption = 2 Then
                szProductName = szReadProductName
                szMajorVersion = szReadMajorVersion
                szMinorVersion = szReadMinorVersion
                szLicenseType = szReadLicenseType
                szActivationID = szReadActivationID
                iEvalPeriod = iTotalPeriod
            Else
                m_ProductKey = szProductKey
                m_ProductState = szProductState
                ' In module mode the product-info output is kept as the module version;
                ' m_ProductInfo is left as it was.
                m_ModuleVersion = szProductInfo
                m_LicenseType = szReadLicenseType
                m_LicenseDisplayName = szLicenseDisplayName
                m_LicenseDescription = szLicenseDescription
                LicenseManager.gnTotal = iTotalPeriod
                m_TransactionID = szTransactionNumber
                m_CustomerName = szCustomerName
                m_CustomerEmail = szCustomerEmail
                m_NumLicense = szNumLicense
                m_PurchasedDate = szPurchasedDate
                m_ValidUntilDate = szValidUntilDate
                szActivationID = szReadActivationID
                m_ValidFromDate = szValidFromDate
                m_ValidUntilDisplayName = szValidUntilDisplayName
                m_ValidFromDisplayName = szValidFromDisplayName
                m_ModuleList = strModules
                m_ModuleLimits = strModuleNames
                m_LicenseEdition = szLicenseEdition
                Dim count As Integer = 0

                If m_ModuleLimits.Count = m_ModuleList.Count Then
                    count = m_ModuleLimits.Count
                    For i As Integer = 0 To count - 1
                        If m_LicenseLimit.ContainsKey(m_ModuleList(i).ToString) = False Then
                            m_LicenseLimit.Add(m_ModuleList(i).ToString, m_ModuleLimits(i).ToString)
                        End If
                    Next
                End If
            End If

        Catch objException As Exception

            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
             StringTable.LoadText391(), StringTable.TextAt21404Len40())
        Finally

            szProductKey = Nothing
            szProductState = Nothing
            szReadProductName = Nothing
            szProductInfo = Nothing
            szReadMajorVersion = Nothing
            szReadMinorVersion = Nothing
            szReadLicenseType = Nothing
            szLicenseDisplayName = Nothing
            szLicenseDescription = Nothing
            iTotalPeriod = Nothing
            szTransactionNumber = Nothing
            szCustomerName = Nothing
            szCustomerEmail = Nothing
            szNumLicense = Nothing
            szPurchasedDate = Nothing
            szValidUntilDate = Nothing
            szReadActivationID = Nothing
            szValidFromDate = Nothing
            szValidUntilDisplayName = Nothing
            szValidFromDisplayName = Nothing
            szNumberOfUnits = Nothing
            szunitDisplayName = Nothing
            szLicenseEdition = Nothing
            sLicensedInfo = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns the evaluation period in days from the license file and, as side effects, sets
    ''' m_NoExpiry, m_DateFlag, m_ProductTitle and appends usage dates. The file text goes through
    ''' LicenseManager.Deentinf. In module mode it is narrowed to the shared module's section before
    ''' parsing. It returns 0 when the file is absent, cannot be read, or has no numeric period
    ''' token.
    ''' </summary>
    Private Function GetExpirationPeriod() As Short

        Dim count As Short
        Dim strTokens() As String
        Dim strConfigFileText As String = ""
        Dim sValue As String = ""
        Dim strModuleNames As String = ""
        Dim strModuleAPI As String = ""
        Dim intExpirationPeriod As Short = 0 '' Variable Not Used

        Try

            ' Both flags start False, so a file without a period token leaves gbDateFlag False.
            m_DateFlag = False
            LicenseManager.gbDateFlag = False

            ' With no license file, the function returns 0 and m_NoExpiry and the usage data keep
            ' their previous values.
            If (System.IO.File.Exists(m_LicenseFilePath) = False) Then
                Exit Function
            End If

            Dim objFileStream As System.IO.FileStream
            Dim sr As IO.StreamReader

            Try
                ' FileShare.Read allows other readers while the file is open, but not writers.
                objFileStream = New System.IO.FileStream(m_LicenseFilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                sr = New IO.StreamReader(objFileStream)
                Dim Fl As String
                Fl = sr.ReadToEnd()
                strConfigFileText = Fl
                sr.Close()
                objFileStream.Close()

            Catch objException As Exception

                LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                 StringTable.LoadText391(), StringTable.TextAt45118Len36())
                Exit Function
            End Try

            ' All parsing below works on the text converted by LicenseManager.Deentinf with mode
            ' 1, never on the raw file contents.
            strModuleAPI = LicenseManager.Deentinf(1, strConfigFileText)


            If IsModuleBased() Then
                ' In module mode the title is taken from the whole text before the module section
                ' is cut out, because the title token may sit outside that section.
                strTokens = strModuleAPI.Split(LicenseManager.LICENSEINFO_SEPARATOR)

                For count = strTokens.GetLowerBound(0) To strTokens.GetUpperBound(0)
                    sValue = strTokens(count)
                    If sValue.Contains(StringTable.DecodeAt18264Len30()) Then
                        ' Drops a 15-character prefix and one trailing character. Example: a
                        ' 40-character token keeps characters 15 through 38, which is 24
                        ' characters.
                        sValue = sValue.Substring(15, sValue.Length - 16)
                        If sValue <> "" And m_ProductTitle = "" Then
                            m_ProductTitle = sValue.Trim
                        End If
                    End If
                    sValue = ""
                Next
                strTokens = Nothing
                Dim iStartIndex As Integer
                Dim iEndIndex As Integer
                ' The section starts after the module start marker plus one separator character;
                ' the search uses ModuleStartMarker but the skip length uses
                ' ModuleStartMarkerText. When the marker is absent, IndexOf returns -1 and the
                ' resulting Substring can throw, which the outer Catch logs and shows, returning
                ' 0.
                iStartIndex = strModuleAPI.IndexOf(StringTable.ModuleTagOpen() & LicenseManager.gstrModuleName & StringTable.ModuleStartMarker()) + (StringTable.ModuleTagOpen() & LicenseManager.gstrModuleName & StringTable.ModuleStartMarkerText()).Length + 1
                ' LastIndexOf makes the section run up to the last end marker for this module.
                iEndIndex = strModuleAPI.LastIndexOf(StringTable.ModuleTagOpen() & LicenseManager.gstrModuleName & StringTable.ModuleEndMarker())
                strModuleAPI = strModuleAPI.Substring(iStartIndex, iEndIndex - iStartIndex)
                ' Pipe characters left at either end of the section are trimmed so the first and
                ' last tokens split cleanly.
                strModuleAPI = strModuleAPI.Trim("|"c)
            End If

            strTokens = strModuleAPI.Split(LicenseManager.LICENSEINFO_SEPARATOR)

            For count = strTokens.GetLowerBound(0) To strTokens.GetUpperBound(0)
                sValue = strTokens(count)

                ' The tests use ElseIf, so each token matches at most one kind, in the order
                ' listed.
                If sValue.Contains(StringTable.TextAt5754Len32()) Then
                    sValue = sValue.Substring(12, sValue.Length - 13)
                    ' Marks the license as not expiring; the trimmed value is not used further.
                    SetNoExpiry()
                ElseIf sValue.Contains(StringTable.DecodeAt4488Len40()) Then
                    ' Drops a 20-character prefix and one trailing character. A value equal to the
                    ' no-expiry text, compared in lowercase, sets m_NoExpiry. Any other non-empty
                    ' value is converted with CShort: "30" returns 30, while a non-numeric value
                    ' or one above 32767 throws, and the Catch logs it, shows it and returns 0.
                    sValue = sValue.Substring(20, sValue.Length - 21)
                    If sValue.ToLower = StringTable.TextAt3472Len18() Then
                        m_NoExpiry = True
                    ElseIf sValue <> "" Then
                        GetExpirationPeriod = CShort(sValue)
                    End If
                    ' Set whenever a period token is found, even when its value was empty or meant
                    ' no expiry.
                    m_DateFlag = True
                ElseIf sValue.Contains(StringTable.TextAt2858Len34()) Then
                    m_DateFlag = False
                ElseIf sValue.Contains(StringTable.DecodeAt18264Len30()) Then
                    sValue = sValue.Substring(15, sValue.Length - 16)
                    If sValue <> "" And m_ProductTitle = "" Then
                        m_ProductTitle = sValue.Trim
                    End If
                ElseIf sValue.Contains(StringTable.TextAt13754Len16()) Then
                    ' Usage tokens beyond the 25000th are skipped. Note that m_UsageCount is not
                    ' reset here, so dates append to whatever count is already held.
                    If m_UsageCount < 25000 Then
                        m_UsageCount = m_UsageCount + 1
                        ReDim Preserve m_UsageDates(m_UsageCount)
                        ' Drops an 8-character prefix and one trailing character to leave the date
                        ' text that IsWithinEvalPeriod and IsDateReached parse.
                        m_UsageDates(m_UsageCount) = sValue.Substring(8, sValue.Length - 9)
                    End If
                End If

                sValue = ""
            Next

            ' Runs only when the loop finishes; an exception leaves gbDateFlag at the False set on
            ' entry.
            LicenseManager.gbDateFlag = m_DateFlag
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
            StringTable.LoadText391(), StringTable.TextAt13320Len26())
            ' The error is shown in a message box even when m_ShowDialog is False.
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.TextAt12742Len12(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            intExpirationPeriod = Nothing
            strConfigFileText = Nothing
            sValue = Nothing
            count = Nothing
            strModuleNames = Nothing
            strModuleAPI = Nothing
            strTokens = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Records a usage stamp for today in the license file. It is skipped, returning False, while
    ''' the shared prior-activation flag is set, so no stamps are written before the valid-from
    ''' date. It returns True once the LicenseManager call completes without an exception; an
    ''' exception is logged, shown, and gives False.
    ''' </summary>
    Private Function WriteUsageStamp() As Boolean

        Dim szLookup As String = String.Empty
        Dim szCurrentDateString As String = String.Empty
        Dim dtmCurrentDate As DateTime = Nothing

        Try
            If (LicenseManager.blnInPriorActivationDate = False) Then
                dtmCurrentDate = Date.Now
                ' InvariantInfo keeps the stamp text independent of the user's regional date
                ' settings, so stamps written under different cultures compare consistently.
                szCurrentDateString = dtmCurrentDate.ToString(StringTable.TextAt120Len2(), DateTimeFormatInfo.InvariantInfo)
                ' The lookup wraps the date in the same usage-token prefix that
                ' GetExpirationPeriod later searches for, so a written stamp becomes one more
                ' entry in m_UsageDates on the next read.
                szLookup = StringTable.TextAt13754Len16() & szCurrentDateString & StringTable.DecodeAt596Len2()
                Dim strOption As String = StringTable.DecodeAt12440Len32()
                Dim szGroup As String = StringTable.DecodeAt11758Len6()

                If IsModuleBased() Then
                    Dim szConfigFileName As String = m_LicenseFilePath
                    ' Module mode names the record with m_ModuleName, which EvaluationForModule
                    ' sets; the non-module branch passes empty name and version.
                    Dim szSrcModuleName As String = m_ModuleName
                    Dim szSrcModuleVersion As String = ""
                    Dim szProductState As String = ""
                    Dim szProdName As String = ""
                    Dim szProductInfo As String = ""
                    Dim szMajorVersion As String = ""
                    Dim szMinorVersion As String = ""
                    Dim szLicenseType As String = ""
                    Dim szLicenseDisplayName As String = ""
                    Dim szLicenseDescription As String = ""
                    Dim iTotalPeriod As Short = 0
                    Dim szTransactionNumber As String = ""
                    Dim szCustomerName As String = ""
                    Dim szCustomerEmail As String = ""
                    Dim szNumLicense As String = ""
                    Dim szPurchasedDate As String = ""
                    Dim szValidUntilDate As String = ""
                    Dim szActivationID As String = ""
                    Dim szValidFromDate As String = ""
                    Dim szValidUntilDisplayName As String = ""
                    Dim szValidFromDisplayName As String = ""
                    Dim strModules As List(Of String) = Nothing
                    Dim strModuleLimits As List(Of String) = Nothing
                    Dim szLicenseEdition As String = ""

                    LicenseManager.GetORPutModuleLicenseInfo(strOption, szGroup, szConfigFileName, szSrcModuleName, szSrcModuleVersion,
                        szLookup, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                        szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                        szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                        szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)

                Else
                    Dim szCurrentProductName As String = ""
                    Dim szCurrentProductVersion As String = ""
                    Dim szProductState As String = ""
                    Dim szProdName As String = ""
                    Dim szProductInfo As String = ""
                    Dim szMajorVersion As String = ""
                    Dim szMinorVersion As String = ""
                    Dim szLicenseType As String = ""
                    Dim szLicenseDisplayName As String = ""
                    Dim szLicenseDescription As String = ""
                    Dim iTotalPeriod As Short = 0
                    Dim szTransactionNumber As String = ""
                    Dim szCustomerName As String = ""
                    Dim szCustomerEmail As String = ""
                    Dim szNumLicense As String = ""
                    Dim szPurchasedDate As String = ""
                    Dim szValidUntilDate As String = ""
                    Dim szActivationID As String = ""
                    Dim szValidFromDate As String = ""
                    Dim szValidUntilDisplayName As String = ""
                    Dim szValidFromDisplayName As String = ""
                    Dim strModules As List(Of String) = Nothing
                    Dim strModuleLimits As List(Of String) = Nothing
                    Dim szLicenseEdition As String = ""

                    ' The stamp text goes in the product-key argument, with the option and group
                    ' strings declared above, against m_LicenseFilePath rather than the shared
                    ' config file name.
                    LicenseManager.GetORPutLicenseInfo(strOption, szGroup, m_LicenseFilePath, szCurrentProductName, szCurrentProductVersion,
                        szLookup, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                        szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                        szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                        szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)
                End If


                WriteUsageStamp = True
            Else
                Return False
            End If
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
             StringTable.LoadText391(), StringTable.TextAt47162Len18())

            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.TextAt46390Len10(), MessageBoxButtons.OK, MessageBoxIcon.Information)


        Finally

            szLookup = Nothing
            szCurrentDateString = Nothing
            dtmCurrentDate = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks the usage history against the evaluation window, sets the shared day number gnStart,
    ''' then writes today's stamp. It returns False as soon as any stored date falls outside the
    ''' window, and also when the usage count is 25000 or more, since that branch assigns nothing.
    ''' </summary>
    Private Function CheckEvaluationDays() As Boolean
        Dim nDay1 As Integer
        If m_UsageCount < 25000 Then
            Dim tmpDate As Date
            ' With no stamps yet, the loop and day difference are skipped and m_ElapsedDays keeps
            ' its current value, which is 0 after UpdateLicenseInfo, so gnStart becomes 1.
            If m_UsageCount <> 0 Then
                If m_UsageCount > 0 Then
                    Dim ic_count As Short
                    For ic_count = 1 To m_UsageCount
                        ' IsWithinEvalPeriod needs m_TotalEvalDays already loaded; a single
                        ' out-of-window date ends the check with False.
                        If IsWithinEvalPeriod(m_UsageDates(ic_count)) = False Then
                            Exit Function
                        End If
                    Next
                End If
                ' The first stamp in file order is the reference date for the elapsed-day count.
                Dim dt1 As String = m_UsageDates(1)
                Dim Date2 As String = StringTable.TodayText()

                LicenseManager.GetDateDiffValues(dt1, Date2, m_ElapsedDays)

            End If

            If m_ValidFromDate <> "" Then
                tmpDate = LicenseManager.GetDateinCurrentCultureFormat(m_ValidFromDate)
                ' For these three license types with a valid-from date, the day number counts from
                ' valid-from: today gives 1, a future date gives 0, and a past one gives the
                ' difference plus 1. Example: valid-from nine days ago and a reported difference
                ' of 9 give gnStart 10. Other types use m_ElapsedDays + 1.
                If m_LicenseType = StringTable.DecodeAt6072Len36() Or m_LicenseType = StringTable.DecodeAt2804Len22() Or m_LicenseType = StringTable.DecodeAt2468Len24() Then
                    If Date.Compare(Date.Now.Date, tmpDate.Date) = 0 Then
                        LicenseManager.gnStart = 1
                    ElseIf Date.Compare(Date.Now.Date, tmpDate.Date) < 0 Then
                        LicenseManager.gnStart = 0
                    Else
                        LicenseManager.GetDateDiffValues(m_ValidFromDate, StringTable.TodayText(), nDay1)
                        LicenseManager.gnStart = nDay1 + 1
                    End If
                Else
                    LicenseManager.gnStart = m_ElapsedDays + 1
                End If
            Else
                LicenseManager.gnStart = m_ElapsedDays + 1
            End If

            ' Each successful check writes another stamp, so every evaluation run adds a usage
            ' record to the file.
            If WriteUsageStamp() = True Then
                Return True
            Else
                Return False
            End If

        End If
    End Function
    ''' <summary>
    ''' True when the day difference from szDate to today satisfies 0 &lt;= nDay &lt;
    ''' m_TotalEvalDays. Example with 30 days: a stamp 29 days old passes, one 30 days old fails. A
    ''' stamp dated in the future gives a negative difference and fails. On failure a stamp is still
    ''' written, and the function returns its default False.
    ''' </summary>
    Private Function IsWithinEvalPeriod(ByVal szDate As String) As Boolean
        IsWithinEvalPeriod = False
        Dim nDay As Short
        Dim nyear As Short, nmonth As Short
        Dim nweek As Integer, nhours As Integer

        ' Only nDay is used here; the other outputs of GetDateDiffValues are received and ignored.
        LicenseManager.GetDateDiffValues(szDate, StringTable.TodayText(), nDay, nyear, nmonth, nweek, nhours)

        If nDay < m_TotalEvalDays And nDay >= 0 Then
            Return True
        Else
            If WriteUsageStamp() = True Then
                'ok.
            End If
        End If

    End Function

    ''' <summary>
    ''' Maps each character of the input, lowercased, through groups of StringTable values. A
    ''' character matching a group appends that group's replacement, and characters matching no
    ''' group are dropped, so the output can be shorter than the input. The result is returned as
    ''' Object holding a string, or "" after an error.
    ''' </summary>
    Private Function MapDigits(ByVal szInput As String) As Object
        MapDigits = ""
        Dim szOutput As String = ""
        Dim ns2 As Short
        Try
            For ns2 = 1 To szInput.ToString.Length
                Select Case szInput.ToString.Substring(ns2 - 1, 1).ToLower
                    Case StringTable.TextAt8Len2(), StringTable.TextAt100Len2(), StringTable.TextAt180Len2()
                        szOutput = szOutput & StringTable.TextAt412Len2()
                    Case StringTable.TextAt56Len2(), StringTable.TextAt46Len2(), StringTable.TextAt14Len2()
                        szOutput = szOutput & StringTable.TextAt1414Len2()
                    Case StringTable.TextAt34Len2(), StringTable.TextAt50Len2(), StringTable.TextAt58Len2()
                        szOutput = szOutput & StringTable.TextAt2072Len2()
                    Case StringTable.TextAt30Len2(), StringTable.TextAt12Len2(), StringTable.TextAt9394Len2()
                        szOutput = szOutput & StringTable.TextAt322Len2()
                    Case StringTable.CodeCharZero(), StringTable.TextAt134Len2(), StringTable.TextAt10Len2()
                        szOutput = szOutput & StringTable.TextAt7242Len2()
                    Case StringTable.TextAt28Len2(), StringTable.TextAt8806Len2(), StringTable.TextAt16Len2()
                        szOutput = szOutput & StringTable.TextAt326Len2()
                    Case StringTable.TextAt26Len2(), StringTable.TextAt136Len2()
                        szOutput = szOutput & StringTable.TextAt324Len2()
                    Case StringTable.TextAt4Len2(), StringTable.TextAt380Len2()
                        szOutput = szOutput & StringTable.TextAt822Len2()
                    Case StringTable.TextAt2Len2(), StringTable.TextAt164Len2()
                        szOutput = szOutput & StringTable.TextAt3756Len2()
                    Case StringTable.TextAt1084Len2(), StringTable.TextAt174Len2()
                        szOutput = szOutput & StringTable.TextAt7270Len2()
                End Select
            Next
            MapDigits = szOutput
            ' On success the message suffix is set, and ShowMessage appends it to the next message
            ' unless a caller clears it first.
            m_MessageSuffix = StringTable.TextAt7122Len48()
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
             StringTable.LoadText391(), StringTable.TextAt7122Len48())
            MapDigits = ""
        Finally
            szOutput = Nothing
            ns2 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Derives a code from an ID: takes one character each at positions 0, 2, 4, 6 and 8 and maps
    ''' them with MapDigits. Each mapped digit 0–9 becomes a StringTable value, and each resulting
    ''' character becomes its uppercase Asc code in decimal. IsItFirstTime compares the final string
    ''' with LicenseManager.szPassword. Any failure returns "".
    ''' </summary>
    Private Function ComputeCode(ByVal szID2 As String) As String
        ComputeCode = ""
        Dim tmpS_1 As String = ""
        Dim tmpS_2 As String = ""
        Dim tmpS_3 As String = ""
        Dim ND3 As Object
        Dim lCount3 As Short

        Try
            Dim sTmpcount() As String
            ReDim sTmpcount(4)
            sTmpcount(0) = LicenseManager.ExtractSubstring(szID2, 0, 1)
            sTmpcount(1) = LicenseManager.ExtractSubstring(szID2, 2, 1)
            sTmpcount(2) = LicenseManager.ExtractSubstring(szID2, 4, 1)
            sTmpcount(3) = LicenseManager.ExtractSubstring(szID2, 6, 1)
            sTmpcount(4) = LicenseManager.ExtractSubstring(szID2, 8, 1)
            ' Five single characters joined; an ID shorter than nine characters depends on how
            ' ExtractSubstring handles positions past the end.
            tmpS_1 = String.Concat(sTmpcount)
            ND3 = MapDigits(tmpS_1)
            For lCount3 = 1 To CShort(ND3.ToString.Length)
                ' Each mapped character must parse as a Short. A non-digit makes CShort throw, and
                ' the Catch returns "".
                Select Case CShort(ND3.ToString.Substring(lCount3 - 1, 1))
                    Case 0
                        tmpS_2 = tmpS_2 & StringTable.CodeCharZero()
                    Case 1
                        tmpS_2 = tmpS_2 & StringTable.TextAt50Len2()
                    Case 2
                        tmpS_2 = tmpS_2 & StringTable.TextAt10Len2()
                    Case 3
                        tmpS_2 = tmpS_2 & StringTable.TextAt14Len2()
                    Case 4
                        tmpS_2 = tmpS_2 & StringTable.TextAt8Len2()
                    Case 5
                        tmpS_2 = tmpS_2 & StringTable.TextAt56Len2()
                    Case 6
                        tmpS_2 = tmpS_2 & StringTable.TextAt34Len2()
                    Case 7
                        tmpS_2 = tmpS_2 & StringTable.TextAt28Len2()
                    Case 8
                        tmpS_2 = tmpS_2 & StringTable.TextAt26Len2()
                    Case 9
                        tmpS_2 = tmpS_2 & StringTable.TextAt30Len2()
                End Select
            Next
            For lCount3 = 1 To tmpS_2.Length
                ' Asc codes are appended as decimal text, so each character adds two or more
                ' digits. Example: "AB" becomes "6566".
                tmpS_3 = tmpS_3 & Asc(tmpS_2.Substring(lCount3 - 1, 1).ToUpper)
            Next
            ' Moves the last character to the front and drops the first and last characters.
            ' Example: "656667" becomes "7" + "5666" = "75666", one character shorter. Fewer than
            ' two characters make Substring throw, which returns "".
            tmpS_3 = tmpS_3.Substring(tmpS_3.Length - 1) & tmpS_3.Substring(1, tmpS_3.Length - 2)
            ComputeCode = tmpS_3
            m_MessageSuffix = StringTable.TextAt40942Len32()
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
             StringTable.LoadText391(), StringTable.TextAt40942Len32())
            ComputeCode = ""
        Finally
            ND3 = Nothing
            tmpS_1 = Nothing
            tmpS_2 = Nothing
            tmpS_3 = Nothing
            lCount3 = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Shows a message with m_MessageSuffix appended and returns the dialog result as a Short. The
    ''' suffix is first prefixed with a StringTable separator and stored back, so a non-empty suffix
    ''' gains another prefix on every call until a caller resets it.
    ''' </summary>
    Private Function ShowMessage(ByVal szMessage As String, Optional ByRef szTitle As String = "", _
                          Optional ByRef iStyle As MessageBoxIcon = MessageBoxIcon.Exclamation) As Short

        If m_MessageSuffix IsNot Nothing AndAlso m_MessageSuffix.Length > 0 Then
            m_MessageSuffix = StringTable.TextAt1872Len8() & m_MessageSuffix
        End If
        If IsNothing(iStyle) And IsNothing(szTitle) Then
            ShowMessage = MessageBox.Show(szMessage & m_MessageSuffix)
        ElseIf IsNothing(iStyle) And Not IsNothing(szTitle) Then
            ShowMessage = MessageBox.Show(szMessage & m_MessageSuffix, szTitle, MessageBoxButtons.OK)
        ElseIf Not IsNothing(iStyle) And IsNothing(szTitle) Then
            ShowMessage = MessageBox.Show(szMessage & m_MessageSuffix, szTitle, MessageBoxButtons.OK, iStyle)
        Else
            ShowMessage = MessageBox.Show(szMessage & m_MessageSuffix, szTitle, MessageBoxButtons.OK, iStyle)
        End If

    End Function

    ''' <summary>
    ''' True when every stored usage date is today or earlier, or when there are none. Returns False
    ''' at the first date later than today, and also when the count is 25000 or more, because that
    ''' branch assigns nothing. The subscription and maintenance checks treat False as expired.
    ''' </summary>
    Private Function AreUsageDatesReached() As Boolean
        'If total limit exceed total number of days then Check Date 
        If m_UsageCount < 25000 Then
            'loop for checking the date 
            Dim i As Short
            If m_UsageCount <> 0 Then
                If m_UsageCount > 0 Then
                    For i = 1 To m_UsageCount
                        If IsDateReached(m_UsageDates(i)) = False Then
                            Exit Function
                        End If
                    Next
                End If
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Compares date parts only: a stamp dated today counts as reached, and one dated tomorrow does
    ''' not.
    ''' </summary>
    Private Function IsDateReached(ByVal szDate As String) As Boolean
        Dim tmpDate As Date
        tmpDate = LicenseManager.GetDateinCurrentCultureFormat(szDate)
        If Date.Compare(Date.Now.Date, tmpDate.Date) >= 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "New Functions"
    ''' <summary>
    ''' Returns the days left until m_ValidUntilDate, or 0 once it has passed. The raw string is
    ''' converted implicitly for Date.Compare, so an empty or unparsable value throws and nothing
    ''' here catches it. The difference from GetDateDiffValues is increased by one, so a still-valid
    ''' license never shows 0.
    ''' </summary>
    Public Function GetRemainingLicenseDays() As Short
        Dim result As Integer = 0
        Dim nDay As Short = 0

        ' The comparison uses Date.Now including the time of day, while the day difference below
        ' uses StringTable.CurrentDateText.
        result = Date.Compare(Date.Now, m_ValidUntilDate)

        If result < 0 Then

            LicenseManager.GetDateDiffValues(m_ValidUntilDate, StringTable.CurrentDateText(), nDay)
            nDay = nDay + 1
        Else
            nDay = 0
        End If

        Return nDay

    End Function

    ''' <summary>
    ''' Shows the activation form modally, then takes the result from the shared
    ''' LicenseManager.gcrRegdReturnValue. It re-reads the license with option 3 so the instance
    ''' properties reflect any newly activated license.
    ''' </summary>
    Public Function RegisterProduct() As Fennodex_LicEvaluation.CReturn

        m_ActivationForm = New ActivationForm
        m_ActivationForm.ShowDialog()
        m_ActivationForm.Close()
        ' The return value is captured before the re-read, so the re-read cannot change what the
        ' caller receives.
        RegisterProduct = LicenseManager.gcrRegdReturnValue
        Me.ReadLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion)

    End Function

    ''' <summary>
    ''' When m_ShowDialog is True this behaves like the parameterless overload and ignores every
    ''' argument. Otherwise it activates silently through ActivateProduct_common with the key file
    ''' path, and the result text comes back through strActionResultMessage. Only
    ''' strLicenseKeyFilePath is passed on; the two text arguments are not used.
    ''' </summary>
    Public Function RegisterProduct(ByVal strLicenseKeyFilePath As String, ByVal strDestConfigFileText As String, ByVal strDestLicenseFileText As String, ByRef strActionResultMessage As String) As Fennodex_LicEvaluation.CReturn

        If m_ShowDialog = True Then

            m_ActivationForm = New ActivationForm()
            m_ActivationForm.ShowDialog()
            m_ActivationForm.Close()
            RegisterProduct = LicenseManager.gcrRegdReturnValue
            Me.ReadLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion)

        Else
            Dim intReturnValue As Integer = 0
            If m_LanguageCode = 1041 Then
                LicenseManager.ActivateProduct_common(m_ShowDialog, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion, strLicenseKeyFilePath, intReturnValue, m_resourceManger, strActionResultMessage)
            Else
                LicenseManager.ActivateProduct_common(m_ShowDialog, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion, strLicenseKeyFilePath, intReturnValue, Nothing, strActionResultMessage)
            End If

            ' As in the dialog path, the result is read from the shared global first, then the
            ' license is re-read to refresh the instance fields.
            RegisterProduct = LicenseManager.gcrRegdReturnValue
            Me.ReadLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion)
        End If


    End Function

    ''' <summary>
    ''' Returns the shared gnTotal from the most recent period load or license read, whichever came
    ''' last.
    ''' </summary>
    Public Function GetTotalPeriod() As Short


        GetTotalPeriod = LicenseManager.gnTotal

    End Function

    ''' <summary>
    ''' Returns the shared day number set by CheckEvaluationDays; it is 0 before the valid-from date
    ''' for the three dated license types.
    ''' </summary>
    Public Function GetNthDay() As Short

        GetNthDay = LicenseManager.gnStart

    End Function

    ''' <summary>
    ''' Day number counted from valid-from, starting at 1. Example: valid-from four days ago gives
    ''' 5. The ValidFromDate property already returns converted text, and it is converted again
    ''' here. An empty date or any exception leaves the default 0, and exceptions are swallowed
    ''' without logging.
    ''' </summary>
    Public Function GetNthDayforConsultingLicense() As Short
        Try
            Dim strValidFromDateDate As String = ValidFromDate
            If Not String.IsNullOrEmpty(strValidFromDateDate) Then
                Dim dtmValidFromDate As Date
                dtmValidFromDate = LicenseManager.GetDateinCurrentCultureFormat(strValidFromDateDate)
                GetNthDayforConsultingLicense = Math.Round((Date.Now.Date.Subtract(dtmValidFromDate).TotalDays))
                GetNthDayforConsultingLicense = GetNthDayforConsultingLicense + 1

            End If
        Catch ex As Exception

        End Try

    End Function

    Public Function GetNumLicense() As String

        GetNumLicense = m_NumLicense

    End Function

    ''' <summary>
    ''' Main license check for a product. Module-based installs go to EvaluationForModule, which
    ''' needs a module name. Otherwise the method reads the license and classifies it with
    ''' CheckState. States 3–6 give AppCancel with a message; state 2 gives the full flag. States 0
    ''' and 1 run the evaluation-period path and finish with a refresh.
    ''' </summary>
    Public Function Evaluation(ByVal szProductName As String, ByVal szVersion As String, ByVal iCallerId As Short) As Fennodex_LicEvaluation.CReturn

        Dim dtmValidFrom As Date
        Dim iState As Short
        Dim szMessage As String = ""
        Dim iStyle As MessageBoxButtons
        Dim iIcon As MessageBoxIcon

        If IsModuleBased() Then

            ' Without a module name the message is built and optionally shown, and Exit Function
            ' returns the default CReturn value 0, which is AppCancel.
            If String.IsNullOrEmpty(LicenseManager.gstrModuleName) Then
                If m_resourceManger IsNot Nothing Then
                    szMessage = m_resourceManger.GetString(StringTable.TextAt2182Len56()) & LicenseManager.gstrProductLongName & m_resourceManger.GetString(StringTable.TextAt2182Len74())
                    iStyle = MessageBoxButtons.OK
                    iIcon = MessageBoxIcon.Exclamation
                Else
                    szMessage = StringTable.TextAt23444Len72() & LicenseManager.gstrProductLongName & StringTable.TextAt16652Len18()
                    iStyle = MessageBoxButtons.OK
                    iIcon = MessageBoxIcon.Exclamation
                End If

                If m_ShowDialog = True Then
                    MessageBox.Show(szMessage, LicenseManager.gstrProductLongName, iStyle, iIcon)
                End If
                Exit Function
            End If
            Return EvaluationForModule(szProductName, szVersion, iCallerId)
        End If
        ' SetAppPath_common refreshes the shared config paths before the read, so
        ' gstrConfigFileName points at the current application folder.
        LicenseManager.SetAppPath_common(LicenseManager.gszAppPath)
        Me.ReadLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, szProductName, szVersion)

        ' A future valid-from sets the shared prior-activation flag, which makes WriteUsageStamp
        ' skip stamping. An empty valid-from clears it.
        If String.IsNullOrEmpty(m_ValidFromDate) = False Then
            dtmValidFrom = LicenseManager.GetDateinCurrentCultureFormat(m_ValidFromDate)
            If Date.Compare(Date.Now.Date, dtmValidFrom.Date) < 0 Then
                LicenseManager.blnInPriorActivationDate = True
            End If
        Else
            LicenseManager.blnInPriorActivationDate = False
        End If
        ' State codes from CheckState: 0 and 1 continue to the evaluation path, 2 means fully
        ' licensed, and 3–6 cancel.
        iState = CheckState(szProductName, szVersion)
        If iState = 3 Or iState = 4 Or iState = 5 Or iState = 6 Then
            Evaluation = Fennodex_LicEvaluation.CReturn.AppCancel

            Select Case iState
                ' Each cancel state logs its text and then takes the message from the resource
                ' manager when one exists, otherwise from the StringTable fallback.
                Case 3
                    LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, StringTable.LoadText424(), _
                        StringTable.LoadText391(), StringTable.TextAt2206Len20())
                    If m_resourceManger IsNot Nothing Then
                        szMessage = m_resourceManger.GetString(StringTable.LoadText016())
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    Else
                        szMessage = StringTable.LoadText424()
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    End If
                Case 4
                    LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, StringTable.LoadText426() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt12496Len138(), _
                    StringTable.LoadText391(), StringTable.TextAt2206Len20())
                    If m_resourceManger IsNot Nothing Then
                        szMessage = m_resourceManger.GetString(StringTable.LoadText015())
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    Else
                        szMessage = StringTable.LoadText426() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt12496Len138()
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    End If
                Case 5
                    LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, StringTable.TextAt30870Len92() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt12496Len138(), _
                    StringTable.LoadText391(), StringTable.TextAt2206Len20())
                    If m_resourceManger IsNot Nothing Then
                        szMessage = m_resourceManger.GetString(StringTable.LoadText014())
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    Else
                        szMessage = StringTable.TextAt30870Len92() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt12496Len138()
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    End If
                Case 6

                    LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, StringTable.TextAt15682Len124() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt25492Len130(), _
                    StringTable.LoadText391(), StringTable.TextAt2206Len20())
                    If m_resourceManger IsNot Nothing Then
                        szMessage = m_resourceManger.GetString(StringTable.LoadText013())
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    Else
                        szMessage = StringTable.TextAt15682Len124() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt25492Len130()
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    End If

            End Select
            ' The log entry is written in every case; only the message box depends on
            ' m_ShowDialog.
            If m_ShowDialog = True Then
                MessageBox.Show(szMessage, LicenseManager.gstrProductLongName, iStyle, iIcon)
            End If
        Else
            ' Publishes the license type globally before any flag is computed from it.
            LicenseManager.gstrProductLicenseType = m_LicenseType
            If iState = 2 Then
                ' GetEvalFlag_common turns the license type and base flag into the final CReturn.
                Evaluation = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.AppFull)
            Else
                ' State 0 first writes the machine record through ConfigureMechine, after
                ' refreshing the shared paths.
                If iState = 0 Then
                    LicenseManager.SetAppPath_common(LicenseManager.gszAppPath)
                    ConfigureMechine(szProductName, szVersion)
                End If
                ' The activation ID is read after any ConfigureMechine write, so it reflects the
                ' updated record.
                LicenseManager.gszActivationID = GetIDFromCFG(szProductName, szVersion)

                ' The period must be loaded before CheckEvaluationDays, because IsWithinEvalPeriod
                ' compares each usage date with m_TotalEvalDays.
                m_TotalEvalDays = GetExpirationPeriod()
                LicenseManager.gnTotal = m_TotalEvalDays
                If m_NoExpiry = False Then
                    If CheckEvaluationDays() = True Then
                        ' While the shared gbActivateFullVersion stays False, the first pass
                        ' returns the evaluation flag and leaves the loop.
                        Do While LicenseManager.gbActivateFullVersion = False
                            If m_Copyright <> "" Then
                                SetCopyrightString(m_Copyright)
                            End If

                            If LicenseManager.gbActivateFullVersion = False Then
                                Evaluation = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.Appeval)
                                Exit Do
                            ElseIf LicenseManager.gbActivateFullVersion = True Then
                                If IsItFirstTime(szProductName, szVersion, LicenseManager.gszAppPath) = False Then
                                    Evaluation = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.AppFull)
                                    Exit Do
                                End If
                                Evaluation = Fennodex_LicEvaluation.CReturn.AppCancel
                                LicenseManager.gbActivateFullVersion = False
                            Else
                                Evaluation = Fennodex_LicEvaluation.CReturn.AppCancel
                                Exit Do
                            End If
                        Loop

                    Else
                        ' The day check failed: gbExceed is set, which IsEvalPeriodExpired reads,
                        ' and while the full-version flag is False the loop leaves with AppCancel.
                        LicenseManager.gbExceed = True
                        Do While LicenseManager.gbActivateFullVersion = False
                            If m_Copyright <> "" Then
                                SetCopyrightString(m_Copyright)
                            End If
                            If LicenseManager.gbActivateFullVersion = True Then
                                If IsItFirstTime(szProductName, szVersion, LicenseManager.gszAppPath) = False Then
                                    Evaluation = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.AppFull)
                                    Exit Do
                                End If
                                Evaluation = Fennodex_LicEvaluation.CReturn.AppCancel
                                LicenseManager.gbActivateFullVersion = False
                            Else
                                Evaluation = Fennodex_LicEvaluation.CReturn.AppCancel
                                Exit Do
                            End If

                        Loop
                    End If
                Else
                    ' With no expiry, no day check or stamp is done and the evaluation flag is
                    ' returned directly.
                    Evaluation = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.Appeval)
                End If
                ' Re-read so the instance fields reflect any records written by ConfigureMechine,
                ' WriteUsageStamp or IsItFirstTime.
                Me.ReadLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, szProductName, szVersion)


                ' Any result other than AppCancel, including AppFull from the loop, is recomputed
                ' from the refreshed license type with the Appeval base.
                If Evaluation <> Fennodex_LicEvaluation.CReturn.AppCancel Then
                    Evaluation = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.Appeval)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Classifies the stored license for a product and version. 4: no license type. 5: stored
    ''' product name empty or different. 6: major version empty or different from the first dot
    ''' segment of szVersion. 2: one of two license types or the third status. 0 or 1: the first and
    ''' second status. An unknown status or an exception gives 0.
    ''' </summary>
    Public Function CheckState(ByVal szProductName As String, ByVal szVersion As String) As Short
        Dim szStatus As String = ""
        Dim szLicType As String = ""
        Dim szMajorVer As String = ""
        Dim szProdName As String = ""
        Dim StrArray() As String

        Try

            ' Refreshes m_LicenseFilePath from the shared app path before reading.
            SetAppPath(LicenseManager.gszAppPath)

            Dim szOption As String = StringTable.DecodeAt47092Len30()
            Dim szGroup As String = StringTable.DecodeAt46068Len6()
            Dim szConfig As String = LicenseManager.gstrConfigFileName
            Dim szProduct As String = szProductName
            Dim szVer As String = szVersion

            Dim szProductKey As String = ""
            Dim szProductInfo As String = ""
            Dim szMinorVersion As String = ""
            Dim szLicenseDisplayName As String = ""
            Dim szLicenseDescription As String = ""
            Dim iTotalPeriod As Short = 0
            Dim szTransactionNumber As String = ""
            Dim szCustomerName As String = ""
            Dim szCustomerEmail As String = ""
            Dim szNumLicense As String = ""
            Dim szPurchasedDate As String = ""
            Dim szValidUntilDate As String = ""
            Dim szActivationID As String = ""
            Dim szValidFromDate As String = ""
            Dim szValidUntilDisplayName As String = ""
            Dim szValidFromDisplayName As String = ""
            Dim strModules As List(Of String) = Nothing
            Dim strModuleLimits As List(Of String) = Nothing
            Dim szLicenseEdition As String = ""

            LicenseManager.GetORPutLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                szProductKey, szStatus, szProdName, szProductInfo, szMajorVer, szMinorVersion, szLicType,
                szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)

            If szLicType <> "" Then

                If szProdName <> "" Then
                    If szProductName = szProdName Then
                        If szMajorVer <> "" Then
                            ' Split always returns at least one element, so the bound check passes
                            ' even for a version without dots. Example: "7.2" gives "7", which
                            ' must equal the stored major version.
                            StrArray = szVersion.Split("."c)
                            If StrArray.GetUpperBound(0) >= 0 Then
                                If StrArray(0) = szMajorVer Then
                                    ' These two license types count as fully licensed whatever the
                                    ' status; for other types the lowercased status text decides.
                                    If szLicType = StringTable.DecodeAt6134Len26() Or szLicType = StringTable.DecodeAt4924Len28() Then
                                        CheckState = 2
                                    ElseIf szStatus.ToLower = StringTable.LoadText420() Then
                                        CheckState = 0
                                    ElseIf szStatus.ToLower = StringTable.LoadText421() Then
                                        CheckState = 1
                                    ElseIf szStatus.ToLower = StringTable.LoadText422() Then
                                        CheckState = 2
                                    End If
                                Else
                                    CheckState = 6
                                End If
                            End If
                        Else
                            CheckState = 6
                        End If
                    Else
                        CheckState = 5
                    End If
                Else
                    CheckState = 5
                End If

            Else
                CheckState = 4
            End If
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
            StringTable.LoadText391(), StringTable.TextAt6436Len20())
            ' A failed read returns 0, which Evaluation treats like a first run and sends through
            ' ConfigureMechine.
            CheckState = 0
        Finally
            szStatus = Nothing
            szProdName = Nothing
            szMajorVer = Nothing
            szLicType = Nothing
            StrArray = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Decides from the stored status whether activation still has to be completed. True means not
    ''' yet, or failure; False means done. For the first two statuses, a ComputeCode of the
    ''' activation ID that matches szPassword writes a record and returns False; a mismatch shows a
    ''' message and returns True. The third status returns False, and any exception returns True.
    ''' </summary>
    Public Function IsItFirstTime(ByVal szProductName As String, ByVal szVersion As String, ByVal szPath As String) As Boolean
        Dim strsidPrmt As Integer
        Dim szResultStr As String = String.Empty
        Dim szPNAME As String = String.Empty

        Try
            SetAppPath(szPath)

            ' The status output buffer starts as 255 spaces before it is passed to the read.
            szResultStr = szResultStr.PadRight(255)
            If (System.IO.File.Exists(LicenseManager.gstrConfigFileName) = True) Then
                Dim szOption As String = StringTable.DecodeAt47092Len30()
                Dim szGroup As String = StringTable.DecodeAt46068Len6()
                Dim szConfig As String = LicenseManager.gstrConfigFileName
                Dim szProduct As String = szProductName
                Dim szVer As String = szVersion

                Dim szProductKey As String = ""
                Dim szProdName As String = ""
                Dim szProductInfo As String = ""
                Dim szMajorVersion As String = ""
                Dim szMinorVersion As String = ""
                Dim szLicenseType As String = ""
                Dim szLicenseDisplayName As String = ""
                Dim szLicenseDescription As String = ""
                Dim iTotalPeriod As Short = 0
                Dim szTransactionNumber As String = ""
                Dim szCustomerName As String = ""
                Dim szCustomerEmail As String = ""
                Dim szNumLicense As String = ""
                Dim szPurchasedDate As String = ""
                Dim szValidUntilDate As String = ""
                Dim szActivationID As String = ""
                Dim szValidFromDate As String = ""
                Dim szValidUntilDisplayName As String = ""
                Dim szValidFromDisplayName As String = ""
                Dim strModules As List(Of String) = Nothing
                Dim strModuleLimits As List(Of String) = Nothing
                Dim szLicenseEdition As String = ""

                LicenseManager.GetORPutLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                    szProductKey, szResultStr, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                    szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                    szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                    szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)
            Else
                ' Error 100 raises a VB runtime error, which the Catch below logs before returning
                ' True.
                Error 100
            End If
            If strsidPrmt > 0 Then
                If szResultStr.Length > strsidPrmt Then
                    szPNAME = LicenseManager.Deentinf(1, szResultStr.Substring(0, strsidPrmt))
                Else
                    szPNAME = LicenseManager.Deentinf(1, szResultStr)
                End If
            Else
                Error 100
            End If
            ' The three statuses are the same LoadText420, 421 and 422 values that CheckState maps
            ' to states 0, 1 and 2.
            If szPNAME.ToLower = StringTable.LoadText420() Then
                ' The first status writes the machine record before checking the password, and
                ' IsItFirstTime is set True so the default stays "not done" if the check below
                ' fails.
                Me.ConfigureMechine(szProductName, szVersion)
                IsItFirstTime = True
                If LicenseManager.bPasswordOk Then
                    ' The password must already be flagged OK in the shared state. The code from
                    ' ComputeCode must then match the shared password exactly.
                    If ComputeCode(Me.GetIDFromCFG(szProductName, szVersion)) = LicenseManager.szPassword Then
                        Dim szOption As String = StringTable.DecodeAt47092Len30()
                        Dim szGroup As String = StringTable.DecodeAt17928Len12()
                        Dim szConfig As String = LicenseManager.gstrConfigFileName
                        Dim szProduct As String = szProductName
                        Dim szVer As String = szVersion

                        ' Writes under a different group from the machine record, with fixed key
                        ' and state values from StringTable.
                        Dim szProductKey As String = StringTable.TextAt17668Len34()
                        Dim szProductState As String = StringTable.TextAt17122Len44()
                        Dim szProdName As String = ""
                        Dim szProductInfo As String = ""
                        Dim szMajorVersion As String = ""
                        Dim szMinorVersion As String = ""
                        Dim szLicenseType As String = ""
                        Dim szLicenseDisplayName As String = ""
                        Dim szLicenseDescription As String = ""
                        Dim iTotalPeriod As Short = 0
                        Dim szTransactionNumber As String = ""
                        Dim szCustomerName As String = ""
                        Dim szCustomerEmail As String = ""
                        Dim szNumLicense As String = ""
                        Dim szPurchasedDate As String = ""
                        Dim szValidUntilDate As String = ""
                        Dim szActivationID As String = ""
                        Dim szValidFromDate As String = ""
                        Dim szValidUntilDisplayName As String = ""
                        Dim szValidFromDisplayName As String = ""
                        Dim strModules As List(Of String) = Nothing
                        Dim strModuleLimits As List(Of String) = Nothing
                        Dim szLicenseEdition As String = ""

                        LicenseManager.GetORPutLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                            szProductKey, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                            szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                            szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                            szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)
                        ' False tells the Evaluation loops that activation succeeded, so they
                        ' return the full flag.
                        IsItFirstTime = False
                    Else
                        ' The suffix is cleared so the failure message is shown without any text
                        ' left by ComputeCode.
                        m_MessageSuffix = ""
                        ShowMessage(StringTable.TextAt16112Len32(), StringTable.TextAt15550Len14(), MessageBoxIcon.Exclamation)
                        IsItFirstTime = True
                    End If
                Else
                    IsItFirstTime = True
                End If

            ElseIf szPNAME.ToLower = StringTable.LoadText421() Then
                ' The second status runs the same password check without writing the machine
                ' record first; its record uses a different key value than the first status.
                If LicenseManager.bPasswordOk Then
                    If ComputeCode(Me.GetIDFromCFG(szProductName, szVersion)) = LicenseManager.szPassword Then
                        Dim szOption As String = StringTable.DecodeAt47092Len30()
                        Dim szGroup As String = StringTable.DecodeAt17928Len12()
                        Dim szConfig As String = LicenseManager.gstrConfigFileName
                        Dim szProduct As String = szProductName
                        Dim szVer As String = szVersion

                        Dim szProductKey As String = StringTable.TextAt14676Len34()
                        Dim szProductState As String = StringTable.TextAt17122Len44()
                        Dim szProdName As String = ""
                        Dim szProductInfo As String = ""
                        Dim szMajorVersion As String = ""
                        Dim szMinorVersion As String = ""
                        Dim szLicenseType As String = ""
                        Dim szLicenseDisplayName As String = ""
                        Dim szLicenseDescription As String = ""
                        Dim iTotalPeriod As Short = 0
                        Dim szTransactionNumber As String = ""
                        Dim szCustomerName As String = ""
                        Dim szCustomerEmail As String = ""
                        Dim szNumLicense As String = ""
                        Dim szPurchasedDate As String = ""
                        Dim szValidUntilDate As String = ""
                        Dim szActivationID As String = ""
                        Dim szValidFromDate As String = ""
                        Dim szValidUntilDisplayName As String = ""
                        Dim szValidFromDisplayName As String = ""
                        Dim strModules As List(Of String) = Nothing
                        Dim strModuleLimits As List(Of String) = Nothing
                        Dim szLicenseEdition As String = ""

                        LicenseManager.GetORPutLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                            szProductKey, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                            szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                            szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                            szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)

                        IsItFirstTime = False
                    Else
                        m_MessageSuffix = ""
                        ShowMessage(StringTable.TextAt16112Len32(), StringTable.TextAt15550Len14(), MessageBoxIcon.Exclamation)
                        IsItFirstTime = True
                    End If
                Else
                    IsItFirstTime = True
                End If
            ElseIf szPNAME.ToLower = StringTable.LoadText422() Then
                IsItFirstTime = False
            End If
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
            StringTable.LoadText391(), StringTable.TextAt13904Len26())
            ' Any exception counts as not activated.
            IsItFirstTime = True
        Finally
            strsidPrmt = Nothing
            szResultStr = Nothing
            szPNAME = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the activation ID from the stored record, using the module read in module mode. It
    ''' returns "" after a logged exception.
    ''' </summary>
    Public Function GetIDFromCFG(ByVal szProductName As String, ByVal szVersion As String) As String

        Dim szActivationID As String = String.Empty

        Try


            If IsModuleBased() Then

                Dim szOption As String = StringTable.DecodeAt47092Len30()
                Dim szGroup As String = StringTable.DecodeAt46068Len6()
                Dim szConfig As String = LicenseManager.gstrConfigFileName
                Dim szProduct As String = szProductName
                Dim szVer As String = szVersion

                Dim szProductKey As String = ""
                Dim szProductState As String = ""
                Dim szProdName As String = ""
                Dim szProductInfo As String = ""
                Dim szMajorVersion As String = ""
                Dim szMinorVersion As String = ""
                Dim szLicenseType As String = ""
                Dim szLicenseDisplayName As String = ""
                Dim szLicenseDescription As String = ""
                Dim iTotalPeriod As Short = 0
                Dim szTransactionNumber As String = ""
                Dim szCustomerName As String = ""
                Dim szCustomerEmail As String = ""
                Dim szNumLicense As String = ""
                Dim szPurchasedDate As String = ""
                Dim szValidUntilDate As String = ""
                Dim szValidFromDate As String = ""
                Dim szValidUntilDisplayName As String = ""
                Dim szValidFromDisplayName As String = ""
                Dim strModules As List(Of String) = Nothing
                Dim strModuleLimits As List(Of String) = Nothing
                Dim szLicenseEdition As String = ""

                LicenseManager.GetORPutModuleLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                    szProductKey, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                    szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                    szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                    szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)
            Else

                Dim szOption As String = StringTable.DecodeAt47092Len30()
                Dim szGroup As String = StringTable.DecodeAt46068Len6()
                Dim szConfig As String = LicenseManager.gstrConfigFileName
                Dim szProduct As String = szProductName
                Dim szVer As String = szVersion


                Dim szProductKey As String = ""
                Dim szProductState As String = ""
                Dim szProdName As String = ""
                Dim szProductInfo As String = ""
                Dim szMajorVersion As String = ""
                Dim szMinorVersion As String = ""
                Dim szLicenseType As String = ""
                Dim szLicenseDisplayName As String = ""
                Dim szLicenseDescription As String = ""
                Dim iTotalPeriod As Short = 0
                Dim szTransactionNumber As String = ""
                Dim szCustomerName As String = ""
                Dim szCustomerEmail As String = ""
                Dim szNumLicense As String = ""
                Dim szPurchasedDate As String = ""
                Dim szValidUntilDate As String = ""
                Dim szValidFromDate As String = ""
                Dim szValidUntilDisplayName As String = ""
                Dim szValidFromDisplayName As String = ""
                Dim strModules As List(Of String) = Nothing
                Dim strModuleLimits As List(Of String) = Nothing
                Dim szLicenseEdition As String = ""

                LicenseManager.GetORPutLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                    szProductKey, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                    szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                    szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                    szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)
            End If

            m_MessageSuffix = ""
            ' Return captures the string before Finally runs, so setting szActivationID to Nothing
            ' there does not change the value returned.
            Return szActivationID

        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
            StringTable.LoadText391(), StringTable.TextAt28880Len24())


            GetIDFromCFG = ""
        Finally

            szActivationID = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Writes two records for the product or module: first the machine name, from
    ''' Environment.MachineName, in the activation-ID position under the same group WriteUsageStamp
    ''' uses, then a record with fixed key and state values under a second group. It returns True
    ''' when both calls complete, and False after a logged and displayed exception.
    ''' </summary>
    Public Function ConfigureMechine(ByVal szProductName As String, ByVal szVersion As String) As Boolean
        Dim szMachineName As String

        Try

            szMachineName = Environment.MachineName

            If IsModuleBased() Then
                Dim szOption As String = StringTable.DecodeAt47092Len30()
                Dim szGroup As String = StringTable.DecodeAt11758Len6()
                Dim szConfig As String = LicenseManager.gstrConfigFileName
                Dim szProduct As String = szProductName
                Dim szVer As String = szVersion

                Dim szProductKey As String = ""
                Dim szProductState As String = ""
                Dim szProdName As String = ""
                Dim szProductInfo As String = ""
                Dim szMajorVersion As String = ""
                Dim szMinorVersion As String = ""
                Dim szLicenseType As String = ""
                Dim szLicenseDisplayName As String = ""
                Dim szLicenseDescription As String = ""
                Dim iTotalPeriod As Short = 0
                Dim szTransactionNumber As String = ""
                Dim szCustomerName As String = ""
                Dim szCustomerEmail As String = ""
                Dim szNumLicense As String = ""
                Dim szPurchasedDate As String = ""
                Dim szValidUntilDate As String = ""
                Dim szActivationID As String = ""
                Dim szValidFromDate As String = ""
                Dim szValidUntilDisplayName As String = ""
                Dim szValidFromDisplayName As String = ""
                Dim strModules As List(Of String) = Nothing
                Dim strModuleLimits As List(Of String) = Nothing
                Dim szLicenseEdition As String = ""

                LicenseManager.GetORPutModuleLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                    szProductKey, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                    szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                    szNumLicense, szPurchasedDate, szValidUntilDate, szMachineName, szValidFromDate, szValidUntilDisplayName,
                    szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)

                ' Every argument is reassigned before the second call, so nothing carries over
                ' from the first one.
                szOption = StringTable.DecodeAt47092Len30()
                szGroup = StringTable.DecodeAt17928Len12()
                szConfig = LicenseManager.gstrConfigFileName
                szProduct = szProductName
                szVer = szVersion


                szProductKey = StringTable.TextAt17668Len34()
                szProductState = StringTable.TextAt14676Len34()
                szProdName = ""
                szProductInfo = ""
                szMajorVersion = ""
                szMinorVersion = ""
                szLicenseType = ""
                szLicenseDisplayName = ""
                szLicenseDescription = ""
                iTotalPeriod = 0
                szTransactionNumber = ""
                szCustomerName = ""
                szCustomerEmail = ""
                szNumLicense = ""
                szPurchasedDate = ""
                szValidUntilDate = ""
                szActivationID = ""
                szValidFromDate = ""
                szValidUntilDisplayName = ""
                szValidFromDisplayName = ""
                strModules = Nothing
                strModuleLimits = Nothing
                szLicenseEdition = ""

                LicenseManager.GetORPutModuleLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                    szProductKey, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                    szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                    szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                    szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)


            Else

                Dim szOption As String = StringTable.DecodeAt47092Len30()
                Dim szGroup As String = StringTable.DecodeAt11758Len6()
                Dim szConfig As String = LicenseManager.gstrConfigFileName
                Dim szProduct As String = szProductName
                Dim szVer As String = szVersion


                Dim szProductKey As String = ""
                Dim szProductState As String = ""
                Dim szProdName As String = ""
                Dim szProductInfo As String = ""
                Dim szMajorVersion As String = ""
                Dim szMinorVersion As String = ""
                Dim szLicenseType As String = ""
                Dim szLicenseDisplayName As String = ""
                Dim szLicenseDescription As String = ""
                Dim iTotalPeriod As Short = 0
                Dim szTransactionNumber As String = ""
                Dim szCustomerName As String = ""
                Dim szCustomerEmail As String = ""
                Dim szNumLicense As String = ""
                Dim szPurchasedDate As String = ""
                Dim szValidUntilDate As String = ""
                Dim szActivationID As String = ""
                Dim szValidFromDate As String = ""
                Dim szValidUntilDisplayName As String = ""
                Dim szValidFromDisplayName As String = ""
                Dim strModules As List(Of String) = Nothing
                Dim strModuleLimits As List(Of String) = Nothing
                Dim szLicenseEdition As String = ""

                ' The non-module branch makes the same two writes through GetORPutLicenseInfo.
                LicenseManager.GetORPutLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                    szProductKey, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                    szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                    szNumLicense, szPurchasedDate, szValidUntilDate, szMachineName, szValidFromDate, szValidUntilDisplayName,
                    szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)


                szOption = StringTable.DecodeAt47092Len30()
                szGroup = StringTable.DecodeAt17928Len12()
                szConfig = LicenseManager.gstrConfigFileName
                szProduct = szProductName
                szVer = szVersion


                szProductKey = StringTable.TextAt17668Len34()
                szProductState = StringTable.TextAt14676Len34()
                szProdName = ""
                szProductInfo = ""
                szMajorVersion = ""
                szMinorVersion = ""
                szLicenseType = ""
                szLicenseDisplayName = ""
                szLicenseDescription = ""
                iTotalPeriod = 0
                szTransactionNumber = ""
                szCustomerName = ""
                szCustomerEmail = ""
                szNumLicense = ""
                szPurchasedDate = ""
                szValidUntilDate = ""
                szActivationID = ""
                szValidFromDate = ""
                szValidUntilDisplayName = ""
                szValidFromDisplayName = ""
                strModules = Nothing
                strModuleLimits = Nothing
                szLicenseEdition = ""


                LicenseManager.GetORPutLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                    szProductKey, szProductState, szProdName, szProductInfo, szMajorVersion, szMinorVersion, szLicenseType,
                    szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                    szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                    szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)


            End If

            m_MessageSuffix = ""
            Return True
        Catch objException As Exception
            ' Extra StringTable text is appended to the exception message in the log entry.
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message & StringTable.TextAt12928Len82(), _
            StringTable.LoadText391(), StringTable.TextAt11172Len32())
            If m_resourceManger IsNot Nothing Then
                ' The message box appears even when m_ShowDialog is False, and any suffix still
                ' set is appended by ShowMessage.
                ShowMessage(m_resourceManger.GetString(StringTable.LoadText016()), StringTable.TextAt44658Len4(), MessageBoxIcon.Exclamation)
            Else
                ShowMessage(StringTable.LoadText424(), StringTable.TextAt44658Len4(), MessageBoxIcon.Exclamation)
            End If
            Return False
        Finally
            szMachineName = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Module counterpart of Evaluation. It records the shared module name and version, refreshes
    ''' lstModules, reads the module's license and classifies it with CheckStateForModule. State
    ''' handling matches Evaluation, except that a passing day check clears gbExceed here.
    ''' IsItFirstTime still receives the product name and version, not the module's.
    ''' </summary>
    Public Function EvaluationForModule(ByVal szProductName As String, ByVal szVersion As String, ByVal iCallerId As Short) As Fennodex_LicEvaluation.CReturn
        Dim dtmValidFrom As Date
        Dim iState As Short
        Dim szMessage As String = ""
        Dim iStyle As MessageBoxButtons
        Dim iIcon As MessageBoxIcon

        ' WriteUsageStamp reads m_ModuleName, so it must be set before CheckEvaluationDays runs.
        m_ModuleName = LicenseManager.gstrModuleName
        m_ModuleVersion = LicenseManager.gstrModuleVersion

        LicenseManager.SetAppPath_common(LicenseManager.gszAppPath)

        ' Loads the shared module list before the module read, so Modules reflects the current
        ' config file.
        LoadModules(LicenseManager.gstrConfigFileName)

        Me.ReadModuleLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, LicenseManager.gstrModuleName, LicenseManager.gstrModuleVersion)

        If String.IsNullOrEmpty(m_ValidFromDate) = False Then
            dtmValidFrom = LicenseManager.GetDateinCurrentCultureFormat(m_ValidFromDate)
            If Date.Compare(Date.Now.Date, dtmValidFrom.Date) < 0 Then
                LicenseManager.blnInPriorActivationDate = True
            End If
        Else
            LicenseManager.blnInPriorActivationDate = False
        End If
        ' Both arguments are the shared module name and version, not this method's szProductName
        ' and szVersion.
        iState = CheckStateForModule(LicenseManager.gstrModuleName, LicenseManager.gstrModuleVersion)
        If iState = 3 Or iState = 4 Or iState = 5 Or iState = 6 Then
            EvaluationForModule = Fennodex_LicEvaluation.CReturn.AppCancel

            Select Case iState
                Case 3
                    ' Uses the same messages as Evaluation but logs them under a different
                    ' StringTable source label.
                    LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, StringTable.LoadText424(), _
                       StringTable.LoadText391(), StringTable.LoadText425())
                    If m_resourceManger IsNot Nothing Then
                        szMessage = m_resourceManger.GetString(StringTable.LoadText016())
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    Else
                        szMessage = StringTable.LoadText424()
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    End If

                Case 4
                    LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, StringTable.LoadText426() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt12496Len138(), _
                    StringTable.LoadText391(), StringTable.LoadText425())
                    If m_resourceManger IsNot Nothing Then
                        szMessage = m_resourceManger.GetString(StringTable.LoadText015())
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    Else
                        szMessage = StringTable.LoadText426() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt12496Len138()
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    End If

                Case 5
                    LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, StringTable.TextAt30870Len92() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt12496Len138(), _
                    StringTable.LoadText391(), StringTable.LoadText425())
                    If m_resourceManger IsNot Nothing Then
                        szMessage = m_resourceManger.GetString(StringTable.LoadText014())
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    Else
                        szMessage = StringTable.TextAt30870Len92() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt12496Len138()
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    End If
                Case 6

                    LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, StringTable.TextAt15682Len124() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt25492Len130(), _
                    StringTable.LoadText391(), StringTable.LoadText425())
                    If m_resourceManger IsNot Nothing Then
                        szMessage = m_resourceManger.GetString(StringTable.LoadText013())
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    Else
                        szMessage = StringTable.TextAt15682Len124() & Environment.NewLine & StringTable.TextAt26862Len96() & Environment.NewLine & StringTable.TextAt25492Len130()
                        iStyle = MessageBoxButtons.OK
                        iIcon = MessageBoxIcon.Exclamation
                    End If
            End Select
            If m_ShowDialog = True Then
                MessageBox.Show(szMessage, LicenseManager.gstrProductLongName, iStyle, iIcon)
            End If
        Else
            LicenseManager.gstrProductLicenseType = m_LicenseType
            If iState = 2 Then
                EvaluationForModule = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.AppFull)
            Else
                If iState = 0 Then
                    LicenseManager.SetAppPath_common(LicenseManager.gszAppPath)
                    ' The machine record is written under the module name and version.
                    ConfigureMechine(LicenseManager.gstrModuleName, LicenseManager.gstrModuleVersion)
                End If
                LicenseManager.gszActivationID = GetIDFromCFG(LicenseManager.gstrModuleName, LicenseManager.gstrModuleVersion)

                m_TotalEvalDays = GetExpirationPeriod()
                LicenseManager.gnTotal = m_TotalEvalDays
                If m_NoExpiry = False Then
                    If CheckEvaluationDays() = True Then
                        ' Cleared here so an earlier failed check does not keep
                        ' IsEvalPeriodExpired reporting True after a later check passes.
                        LicenseManager.gbExceed = False
                        Do While LicenseManager.gbActivateFullVersion = False
                            If m_Copyright <> "" Then
                                SetCopyrightString(m_Copyright)
                            End If

                            If LicenseManager.gbActivateFullVersion = False Then
                                EvaluationForModule = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.Appeval)
                                Exit Do
                            ElseIf LicenseManager.gbActivateFullVersion = True Then
                                ' IsItFirstTime reads the product-level record with the caller's
                                ' product name and version.
                                If IsItFirstTime(szProductName, szVersion, LicenseManager.gszAppPath) = False Then
                                    EvaluationForModule = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.AppFull)
                                    Exit Do
                                End If
                                EvaluationForModule = Fennodex_LicEvaluation.CReturn.AppCancel
                                LicenseManager.gbActivateFullVersion = False
                            Else
                                EvaluationForModule = Fennodex_LicEvaluation.CReturn.AppCancel
                                Exit Do
                            End If
                        Loop

                    Else
                        LicenseManager.gbExceed = True
                        Do While LicenseManager.gbActivateFullVersion = False
                            If m_Copyright <> "" Then
                                SetCopyrightString(m_Copyright)
                            End If
                            If LicenseManager.gbActivateFullVersion = True Then
                                If IsItFirstTime(szProductName, szVersion, LicenseManager.gszAppPath) = False Then
                                    EvaluationForModule = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.AppFull)
                                    Exit Do
                                End If
                                EvaluationForModule = Fennodex_LicEvaluation.CReturn.AppCancel
                                LicenseManager.gbActivateFullVersion = False
                            Else
                                EvaluationForModule = Fennodex_LicEvaluation.CReturn.AppCancel
                                Exit Do
                            End If
                        Loop

                    End If
                Else
                    EvaluationForModule = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.Appeval)
                End If

                ' The refresh uses the module read, and as in Evaluation any result other than
                ' AppCancel is recomputed with the Appeval base.
                Me.ReadModuleLicenseInfo(3, StringTable.DecodeAt47092Len30(), LicenseManager.gstrConfigFileName, LicenseManager.gstrModuleName, LicenseManager.gstrModuleVersion)
                If EvaluationForModule <> Fennodex_LicEvaluation.CReturn.AppCancel Then
                    EvaluationForModule = LicenseManager.GetEvalFlag_common(m_LicenseType, LicenseManager.CReturn.Appeval)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same state codes as CheckState, with two differences. The name-presence test uses
    ''' m_ProductTitle instead of the stored name, so the title must be set through SetProductTitle
    ''' or GetExpirationPeriod first, or the result is 5. szModuleName must equal the stored name.
    ''' </summary>
    Public Function CheckStateForModule(ByVal szModuleName As String, ByVal szVersion As String) As Short
        Dim szStatus As String = ""
        Dim szLicType As String = ""
        Dim szMajorVer As String = ""
        Dim szProdName As String = ""
        Dim StrArray() As String
        Try


            SetAppPath(LicenseManager.gszAppPath)

            Dim szOption As String = StringTable.DecodeAt47092Len30()
            Dim szGroup As String = StringTable.DecodeAt46068Len6()
            Dim szConfig As String = LicenseManager.gstrConfigFileName
            Dim szProduct As String = szModuleName
            Dim szVer As String = szVersion

            Dim szProductKey As String = ""
            Dim szProductInfo As String = ""
            Dim szMinorVersion As String = ""
            Dim szLicenseDisplayName As String = ""
            Dim szLicenseDescription As String = ""
            Dim iTotalPeriod As Short = 0
            Dim szTransactionNumber As String = ""
            Dim szCustomerName As String = ""
            Dim szCustomerEmail As String = ""
            Dim szNumLicense As String = ""
            Dim szPurchasedDate As String = ""
            Dim szValidUntilDate As String = ""
            Dim szActivationID As String = ""
            Dim szValidFromDate As String = ""
            Dim szValidUntilDisplayName As String = ""
            Dim szValidFromDisplayName As String = ""
            Dim strModules As List(Of String) = Nothing
            Dim strModuleLimits As List(Of String) = Nothing
            Dim szLicenseEdition As String = ""

            LicenseManager.GetORPutModuleLicenseInfo(szOption, szGroup, szConfig, szProduct, szVer,
                szProductKey, szStatus, szProdName, szProductInfo, szMajorVer, szMinorVersion, szLicType,
                szLicenseDisplayName, szLicenseDescription, iTotalPeriod, szTransactionNumber, szCustomerName, szCustomerEmail,
                szNumLicense, szPurchasedDate, szValidUntilDate, szActivationID, szValidFromDate, szValidUntilDisplayName,
                szValidFromDisplayName, strModules, strModuleLimits, szLicenseEdition)

            If szLicType <> "" Then

                If m_ProductTitle <> "" Then
                    If szModuleName = szProdName Then

                        If szMajorVer <> "" Then
                            StrArray = szVersion.Split("."c)
                            If StrArray.GetUpperBound(0) >= 0 Then
                                ' Example: szVersion "3.1" with stored major version "3" passes,
                                ' while "4" gives state 6.
                                If StrArray(0) = szMajorVer Then
                                    If szLicType = StringTable.DecodeAt6134Len26() Or szLicType = StringTable.DecodeAt4924Len28() Then
                                        CheckStateForModule = 2
                                    ElseIf szStatus.ToLower = StringTable.LoadText420() Then
                                        CheckStateForModule = 0
                                    ElseIf szStatus.ToLower = StringTable.LoadText421() Then
                                        CheckStateForModule = 1
                                    ElseIf szStatus.ToLower = StringTable.LoadText422() Then
                                        CheckStateForModule = 2
                                    End If
                                Else
                                    CheckStateForModule = 6
                                End If
                            End If
                        Else
                            CheckStateForModule = 6
                        End If

                    Else
                        CheckStateForModule = 5
                    End If
                Else
                    CheckStateForModule = 5
                End If

            Else
                CheckStateForModule = 4
            End If
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
            StringTable.LoadText391(), StringTable.LoadText423())
            CheckStateForModule = 0
        Finally
            szStatus = Nothing
            szProdName = Nothing
            szMajorVer = Nothing
            szLicType = Nothing
            StrArray = Nothing
        End Try


    End Function

    ''' <summary>
    ''' True when the license file declares module-based licensing. The converted tokens are scanned
    ''' in order and the first token holding either marker decides. A missing or unreadable file, or
    ''' no marker, returns the default False. The file is re-read on every call, and many methods
    ''' call this repeatedly.
    ''' </summary>
    Public Function IsModuleBased() As Boolean
        Dim i As Short
        Dim szFileText As String = String.Empty
        Dim szResultStr As String = String.Empty
        Dim szSubStrs() As String
        Dim szToken As String = String.Empty
        Try
            ' SetAppPath refreshes m_LicenseFilePath from the shared app path first, so the result
            ' follows gszAppPath.
            SetAppPath(LicenseManager.gszAppPath)
            If (System.IO.File.Exists(m_LicenseFilePath) = False) Then Exit Function
            Dim objFileStream As System.IO.FileStream
            Dim sr As IO.StreamReader
            Try
                objFileStream = New System.IO.FileStream(m_LicenseFilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                sr = New IO.StreamReader(objFileStream)
                Dim Fl As String
                Fl = sr.ReadToEnd()
                szFileText = Fl
                sr.Close()
                objFileStream.Close()
            Catch objException As Exception
                LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                        StringTable.LoadText391(), StringTable.LoadText415())
                Exit Function
            End Try
            ' Same Deentinf mode 1 conversion as GetExpirationPeriod, so the marker text is
            ' matched in the converted form.
            szResultStr = LicenseManager.Deentinf(1, szFileText)
            szSubStrs = szResultStr.Split(LicenseManager.LICENSEINFO_SEPARATOR)

            For i = szSubStrs.GetLowerBound(0) To szSubStrs.GetUpperBound(0)
                szToken = szSubStrs(i)
                If szToken.Contains(StringTable.LoadText416()) Then
                    Return True  'Module Based
                ElseIf szToken.Contains(StringTable.LoadText417()) Then
                    Return False 'Not Module based
                End If
                szToken = ""
            Next
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                    StringTable.LoadText391(), StringTable.LoadText418())
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.LoadText419(),
                  MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            szFileText = Nothing
            szToken = Nothing
            i = Nothing
            szResultStr = Nothing
            szSubStrs = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the version value of a module from the config file, not the license file. It cuts
    ''' out the module's section, then returns the first non-empty value after a 14-character
    ''' prefix. Absent markers make the Substring throw, which is logged and shown, and "" is
    ''' returned.
    ''' </summary>
    Public Function GetModuleVersion(ByVal szSrcModuleName As String) As String
        GetModuleVersion = ""
        Dim i As Short
        Dim szToken As String
        Dim szSubStrs() As String
        Dim iStartIndex As Integer
        Dim iEndIndex As Integer
        Dim strModuleAPI As String
        Try
            strModuleAPI = GetConfigFileText()
            iStartIndex = strModuleAPI.IndexOf(StringTable.ModuleTagOpen() & szSrcModuleName & StringTable.ModuleStartMarker()) + (StringTable.ModuleTagOpen() & szSrcModuleName & StringTable.ModuleStartMarkerText()).Length + 1
            iEndIndex = strModuleAPI.LastIndexOf(StringTable.ModuleTagOpen() & szSrcModuleName & StringTable.ModuleEndMarker())
            strModuleAPI = strModuleAPI.Substring(iStartIndex, iEndIndex - iStartIndex)
            strModuleAPI = strModuleAPI.Trim("|"c)
            szSubStrs = strModuleAPI.Split(LicenseManager.LICENSEINFO_SEPARATOR)

            For i = szSubStrs.GetLowerBound(0) To szSubStrs.GetUpperBound(0)
                szToken = szSubStrs(i)
                If szToken.Contains(StringTable.LoadText412()) Then
                    szToken = szToken.Substring(14, szToken.Length - 14)
                    If szToken <> "" Then
                        Return szToken
                    End If
                End If
            Next

        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                    StringTable.LoadText391(), StringTable.LoadText413())
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.LoadText414(),
                 MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strModuleAPI = Nothing
            szSubStrs = Nothing
            i = Nothing
            szToken = Nothing

        End Try
    End Function


    ''' <summary>
    ''' Checks the subscription valid-until date in the config text, using ModuleName's section in
    ''' module mode. The last non-empty valid-until token wins because the loop does not exit early.
    ''' With no such token it returns the default False.
    ''' </summary>
    Public Function IsSubscriptionExpired(Optional ByVal ModuleName As String = "") As Boolean
        Dim dtmValidUntilDate As Date
        Dim iStartIndex, iEndIndex As Integer
        Dim strModuleAPI As String
        Dim SubscriptionFound As Boolean = False
        Dim count As Short
        Dim strTokens() As String
        Dim sResult As String
        '1. Get config file
        Try
            strModuleAPI = GetConfigFileText()
            If IsModuleBased() Then
                iStartIndex = strModuleAPI.IndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarker()) + (StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarkerText()).Length + 1
                iEndIndex = strModuleAPI.LastIndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleEndMarker())
                strModuleAPI = strModuleAPI.Substring(iStartIndex, iEndIndex - iStartIndex)
                strModuleAPI = strModuleAPI.Trim("|"c)
            End If
            strTokens = strModuleAPI.Split(LicenseManager.LICENSEINFO_SEPARATOR)

            For count = strTokens.GetLowerBound(0) To strTokens.GetUpperBound(0)
                sResult = strTokens(count)
                If sResult.Contains(StringTable.DecodeAt2006Len22()) Then
                    ' Drops an 11-character prefix; the rest is converted to a date with
                    ' GetDateinCurrentCultureFormat.
                    sResult = sResult.Substring(11, sResult.Length - 11)
                    If sResult <> "" Then
                        dtmValidUntilDate = LicenseManager.GetDateinCurrentCultureFormat(sResult)
                        SubscriptionFound = True
                    End If
                End If
            Next

            If SubscriptionFound Then

                ' Called for its side effects: it refills m_UsageDates, which AreUsageDatesReached
                ' checks next, and replaces m_TotalEvalDays.
                m_TotalEvalDays = GetExpirationPeriod()

                ' A usage date later than today, which would mean the clock is behind a recorded
                ' stamp, counts as expired.
                If AreUsageDatesReached() Then
                    IsSubscriptionExpired = False
                Else
                    IsSubscriptionExpired = True
                    Exit Function
                End If

                ' Expiry starts the day after the valid-until date. Example: until the 10th, today
                ' the 10th gives False; the 11th gives True.
                If Date.Compare(Date.Now.Date, dtmValidUntilDate.Date) > 0 Then
                    'Expired
                    Return True
                Else
                    Return False
                End If
            End If

        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                    StringTable.LoadText391(), StringTable.LoadText410())
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.LoadText411(),
            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strModuleAPI = Nothing
            strTokens = Nothing
            dtmValidUntilDate = CType(Nothing, Date)
            count = Nothing
            sResult = Nothing
        End Try


    End Function
    ''' <summary>
    ''' Returns the raw text of the first non-empty valid-until value, without conversion, or ""
    ''' when absent or on error. IsSubscriptionExpired differs in that it uses the last such value.
    ''' </summary>
    Public Function GetSubscriptionExpiryDate(Optional ByVal ModuleName As String = "") As String
        Dim strValidUntil As String = ""
        Dim iStartIndex, iEndIndex As Integer
        Dim strModuleAPI As String
        Dim strTokens() As String
        Dim count As Short
        Dim sResult As String
        '1. Get config file
        Try
            strModuleAPI = GetConfigFileText()
            If IsModuleBased() Then
                iStartIndex = strModuleAPI.IndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarker()) + (StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarkerText()).Length + 1
                iEndIndex = strModuleAPI.LastIndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleEndMarker())
                strModuleAPI = strModuleAPI.Substring(iStartIndex, iEndIndex - iStartIndex)
                strModuleAPI = strModuleAPI.Trim("|"c)
            End If
            strTokens = strModuleAPI.Split(LicenseManager.LICENSEINFO_SEPARATOR)
            For count = strTokens.GetLowerBound(0) To strTokens.GetUpperBound(0)
                sResult = strTokens(count)
                If sResult.Contains(StringTable.DecodeAt2006Len22()) Then
                    sResult = sResult.Substring(11, sResult.Length - 11)
                    If sResult <> "" Then
                        strValidUntil = sResult
                        Exit For
                    End If
                End If
            Next
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                    StringTable.LoadText391(), StringTable.LoadText408())
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.LoadText409(),
            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strModuleAPI = Nothing
            strTokens = Nothing
            count = Nothing
            sResult = Nothing
        End Try
        Return strValidUntil
    End Function

    ''' <summary>
    ''' Like IsSubscriptionExpired, but for the maintenance end date. A token qualifies when it
    ''' holds the maintenance marker and its text before the last LoadText399 equals LoadText403. A
    ''' qualifying token missing LoadText399 makes Substring(0, -1) throw, which is logged, shown,
    ''' and returns False.
    ''' </summary>
    Public Function IsMaintenanceExpired(Optional ByVal ModuleName As String = "") As Boolean
        Dim dtmValidFromDate As Date
        Dim iStartIndex, iEndIndex As Integer
        Dim strModuleAPI, strValue As String
        Dim strTokens() As String
        Dim MaintenanceFound As Boolean
        Dim count As Short
        Dim strTempValue As String
        '1. Get config file
        MaintenanceFound = False
        Try
            strModuleAPI = GetConfigFileText()
            If IsModuleBased() Then
                iStartIndex = strModuleAPI.IndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarker()) + (StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarkerText()).Length + 1
                iEndIndex = strModuleAPI.LastIndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleEndMarker())
                strModuleAPI = strModuleAPI.Substring(iStartIndex, iEndIndex - iStartIndex)
                strModuleAPI = strModuleAPI.Trim("|"c)
            End If
            strTokens = strModuleAPI.Split(LicenseManager.LICENSEINFO_SEPARATOR)

            For count = strTokens.GetLowerBound(0) To strTokens.GetUpperBound(0)                'Trying to read the token value
                strValue = strTokens(count)
                If strValue.Contains(StringTable.DecodeAt46022Len38()) Then

                    strTempValue = strValue.Substring(0, strValue.LastIndexOf(StringTable.LoadText399()))
                    If strTempValue.Equals(StringTable.LoadText403()) Then
                        ' Drops a 19-character prefix to leave the date. The last qualifying token
                        ' wins.
                        strValue = strValue.Substring(19, strValue.Length - 19)
                        If strValue <> "" Then
                            dtmValidFromDate = LicenseManager.GetDateinCurrentCultureFormat(strValue)
                            MaintenanceFound = True
                        End If
                    End If
                End If

            Next

            If MaintenanceFound Then
                ' Reloads usage dates for the future-stamp check, as in IsSubscriptionExpired.
                m_TotalEvalDays = GetExpirationPeriod()

                If AreUsageDatesReached() Then
                    IsMaintenanceExpired = False
                Else
                    IsMaintenanceExpired = True
                    Exit Function
                End If
                ' Maintenance counts as expired from the day after the stored date, comparing date
                ' parts only.
                If Date.Compare(Date.Now.Date, dtmValidFromDate.Date) > 0 Then
                    'Expired
                    Return True
                Else
                    Return False
                End If
            End If

        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                    StringTable.LoadText391(), StringTable.LoadText406())
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.LoadText407(),
            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strModuleAPI = Nothing
            strTokens = Nothing
            dtmValidFromDate = CType(Nothing, Date)
            count = Nothing
            strValue = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Raw text of the first qualifying maintenance end date, with the same token rule as
    ''' IsMaintenanceExpired, or "" when absent.
    ''' </summary>
    Public Function GetMaintenanceExpiryDate(Optional ByVal ModuleName As String = "") As String
        Dim strTempValue As String = ""
        Dim iStartIndex, iEndIndex As Integer
        Dim strModuleAPI As String
        Dim strTokens() As String
        Dim count As Short
        Dim sResult As String
        GetMaintenanceExpiryDate = ""
        '1. Get config file
        Try
            strModuleAPI = GetConfigFileText()
            If IsModuleBased() Then
                iStartIndex = strModuleAPI.IndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarker()) + (StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarkerText()).Length + 1
                iEndIndex = strModuleAPI.LastIndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleEndMarker())
                strModuleAPI = strModuleAPI.Substring(iStartIndex, iEndIndex - iStartIndex)
                strModuleAPI = strModuleAPI.Trim("|"c)
            End If
            strTokens = strModuleAPI.Split(LicenseManager.LICENSEINFO_SEPARATOR)

            For count = strTokens.GetLowerBound(0) To strTokens.GetUpperBound(0)                'Trying to read the token value
                sResult = strTokens(count)
                If sResult.Contains(StringTable.DecodeAt46022Len38()) Then

                    strTempValue = sResult.Substring(0, sResult.LastIndexOf(StringTable.LoadText399()))

                    If strTempValue.Equals(StringTable.LoadText403()) Then
                        sResult = sResult.Substring(19, sResult.Length - 19)
                        If sResult <> "" Then
                            GetMaintenanceExpiryDate = sResult
                            Exit Function
                        End If
                    End If
                End If

            Next

            Return GetMaintenanceExpiryDate

        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                    StringTable.LoadText391(), StringTable.LoadText404())
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.LoadText405(),
            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strModuleAPI = Nothing
            strTokens = Nothing
            count = Nothing
            sResult = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same scheme as GetMaintenanceExpiryDate, but with the start marker, the LoadText400 name and
    ''' a 21-character prefix.
    ''' </summary>
    Public Function GetMaintenanceStartDate(Optional ByVal ModuleName As String = "") As String
        Dim strTempValue As String
        Dim iStartIndex, iEndIndex As Integer
        Dim strModuleAPI As String
        Dim strTokens() As String
        Dim count As Short
        Dim sResult As String
        GetMaintenanceStartDate = ""
        '1. Get config file
        Try
            strModuleAPI = GetConfigFileText()
            If IsModuleBased() Then
                iStartIndex = strModuleAPI.IndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarker()) + (StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarkerText()).Length + 1
                iEndIndex = strModuleAPI.LastIndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleEndMarker())
                strModuleAPI = strModuleAPI.Substring(iStartIndex, iEndIndex - iStartIndex)
                strModuleAPI = strModuleAPI.Trim("|"c)
            End If
            strTokens = strModuleAPI.Split(LicenseManager.LICENSEINFO_SEPARATOR)

            For count = strTokens.GetLowerBound(0) To strTokens.GetUpperBound(0)                'Trying to read the token value
                sResult = strTokens(count)
                If sResult.Contains(StringTable.DecodeAt41092Len42()) Then

                    strTempValue = sResult.Substring(0, sResult.LastIndexOf(StringTable.LoadText399()))

                    If strTempValue.Equals(StringTable.LoadText400()) Then
                        sResult = sResult.Substring(21, sResult.Length - 21)
                        If sResult <> "" Then
                            GetMaintenanceStartDate = sResult
                            Exit Function
                        End If
                    End If
                End If

            Next
            GetMaintenanceStartDate = GetMaintenanceStartDate
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                    StringTable.LoadText391(), StringTable.LoadText401())
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.LoadText402(),
            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strModuleAPI = Nothing
            strTokens = Nothing
            count = Nothing
            sResult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw upgrade value after a 16-character prefix, from the first token with a
    ''' non-empty value, or "" when absent or on error. IsEligibleforUpgrade compares it with
    ''' StringTable.TextAt2884Len6, ignoring case.
    ''' </summary>
    Public Function IsUpgradeEligible(Optional ByVal ModuleName As String = "") As String
        Dim strModuleAPI As String
        Dim iStartIndex, iEndIndex As Integer
        Dim strTokens() As String
        Dim count As Short
        Dim sResult As String
        IsUpgradeEligible = ""
        Try
            strModuleAPI = GetConfigFileText()
            If IsModuleBased() Then
                iStartIndex = strModuleAPI.IndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarker()) + (StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleStartMarkerText()).Length + 1
                iEndIndex = strModuleAPI.LastIndexOf(StringTable.ModuleTagOpen() & ModuleName & StringTable.ModuleEndMarker())
                strModuleAPI = strModuleAPI.Substring(iStartIndex, iEndIndex - iStartIndex)
                strModuleAPI = strModuleAPI.Trim("|"c)
            End If
            strTokens = strModuleAPI.Split(LicenseManager.LICENSEINFO_SEPARATOR)

            For count = strTokens.GetLowerBound(0) To strTokens.GetUpperBound(0)
                sResult = strTokens(count)
                If sResult.Contains(StringTable.LoadText396()) Then
                    sResult = sResult.Substring(16, sResult.Length - 16)
                    If sResult <> "" Then
                        IsUpgradeEligible = sResult
                        Exit For
                    End If
                End If
            Next

        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
                    StringTable.LoadText391(), StringTable.LoadText397())
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.LoadText398(),
            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strModuleAPI = Nothing
            strTokens = Nothing
            count = Nothing
            sResult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Whole days from today to strDate: positive for future dates, 0 today, negative once passed.
    ''' Example: five days ahead gives 5, yesterday gives -1. The Double from Math.Round is
    ''' converted to Integer on assignment. An exception is logged with the date text, and 0 is
    ''' returned.
    ''' </summary>
    Public Function GetRemainingMaintenanceOrSubscriptionPeriod(ByVal strDate As String) As Integer
        Try

            Dim dtmDate As Date
            dtmDate = LicenseManager.GetDateinCurrentCultureFormat(strDate)
            GetRemainingMaintenanceOrSubscriptionPeriod = Math.Round(dtmDate.Date.Subtract(Date.Now.Date).TotalDays)

        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message & StringTable.LoadText394() & strDate, _
           StringTable.LoadText391(), StringTable.LoadText395())
        End Try
    End Function

    ''' <summary>
    ''' Reads the shared config file and returns its text converted with Deentinf mode 1.
    ''' SetAppPath_common runs first so the shared file name follows gszAppPath. A missing file or
    ''' any exception returns "", and exceptions are also logged and shown.
    ''' </summary>
    Public Function GetConfigFileText() As String 'Open and Read Config File..
        Dim strConfigFileText As String = ""
        Dim strFileVal As String
        Try
            Dim sr As IO.StreamReader
            'Validatings Config File Path & File Name
            LicenseManager.SetAppPath_common(LicenseManager.gszAppPath)
            'Checks Config file existence is true
            If (System.IO.File.Exists(LicenseManager.gstrConfigFileName) = True) Then
                'Opens and Read Config File
                Dim objFileStream As System.IO.FileStream = System.IO.File.OpenRead(LicenseManager.gstrConfigFileName)
                sr = New IO.StreamReader(objFileStream)
                Dim Fl As String
                Fl = sr.ReadToEnd()
                sr.Close()
                objFileStream.Close()
                strFileVal = LicenseManager.Deentinf(1, Fl)
                ' The Finally block still runs after this Return, but clearing strFileVal there
                ' does not change the value already returned.
                Return strFileVal
            End If
        Catch objException As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, objException.Message, _
           StringTable.LoadText391(), StringTable.LoadText392())
            MessageBox.Show(objException.Message, LicenseManager.gstrProductLongName & StringTable.LoadText393(),
            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            strFileVal = Nothing
        End Try
        Return strConfigFileText
    End Function

#End Region

#Region "Types"
    ''' <summary>
    ''' Callback type the about dialog receives for reporting an application-data folder change from
    ''' the old path to the new one.
    ''' </summary>
    Public Delegate Sub AppDataFolderChangeCallback(ByVal oldAppDataPath As String, ByVal newAppDataPath As String)

    ''' <summary>
    ''' Result of the evaluation and registration calls. AppCancel is 0, the default of the enum, so
    ''' any path that assigns no result returns AppCancel. This class assigns AppCancel directly;
    ''' the other values come from LicenseManager.GetEvalFlag_common or gcrRegdReturnValue.
    ''' </summary>
    Public Enum CReturn As Integer
        AppCancel = 0
        Appeval = 1
        AppFull = 2
        AppNFRLicense = 3
        AppMultiServer = 4
        AppConsultingLicense = 5
    End Enum

    ''' <summary>
    ''' Callback type passed to the about dialog for reporting the activated license type and
    ''' whether the evaluation limit must be reset.
    ''' </summary>
    Public Delegate Sub LicenseActivatedCallback(ByVal activatedLicenseType As Fennodex_LicEvaluation.CReturn, ByVal blnIsNeedToResetEvalLimit As Boolean)

    ''' <summary>
    ''' Callback type passed to the about dialog for reporting whether an upgrade is allowed.
    ''' </summary>
    Public Delegate Sub UpgradeCallback(ByVal blnCanUpgrade As Boolean)
#End Region

End Class
End Namespace
