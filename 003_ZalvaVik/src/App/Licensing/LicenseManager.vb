Option Strict Off
Option Explicit On
Imports ZalvaVik
Namespace App.Licensing
''' <summary>
''' Keeps the shared license state for the application and implements product-level and module-level
''' activation on top of an encrypted, separator-delimited license format. ActivateProduct_common
''' and ActivateModules_common read the installed config file and the entered license string through
''' GetORPutLicenseInfo or GetORPutModuleLicenseInfo. They compare product name, major version,
''' activation ID and valid-from date, then persist through SaveCFG_common or SaveCFG_Modules and
''' report through DisplayMsg_wiModuleName. Every file and license string passes through Deentinf,
''' which encrypts in mode 0 and decrypts otherwise. SetAppPath_common must run first because it
''' builds the config paths, and xu is assigned only by the two activation functions, so any code
''' that reaches xu.IsModuleBased needs one of them to have run. Date helpers, mail-address checks,
''' directory-services helpers and a log writer share gstrProductLogFilePath and the product-name
''' globals.
''' </summary>
Module LicenseManager
    ''' <summary>
    ''' Declared without a body because DllImport binds it to the Windows GetLocaleInfo export: the
    ''' text is written into lpLCData, and cchData caps how many characters are written.
    ''' GetDateDiffValues and GetDateinCurrentCultureFormat call it with a 10-character buffer and
    ''' read only the first character, so a separator longer than one character is cut to its first
    ''' character.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, EntryPoint:="GetLocaleInfo")> Public Function GetLocaleInfo(ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As System.Text.StringBuilder, ByVal cchData As Integer) As Integer
    End Function

    'Global Variables used while uninstalling
    Public gbOkFlag As Boolean

    Public gbActivateFullVersion As Boolean
    Public gbDateFlag As Boolean
    Public gnStart As Short
    Public gnTotal As Short
    Public gbExceed As Boolean

    Public gstrLicenseFileName As String
    ''' <summary>
    ''' Holds the folder that SetAppPath_common stored last. SaveCFG_common and SaveCFG_Modules join
    ''' it with a separator and strLicenseFile to locate the license file, so it keeps its initial
    ''' Nothing until SetAppPath_common receives a non-empty path.
    ''' </summary>
    Public gszAppPath As String
    Public gszActivationID As String

    ''' <summary>
    ''' Both full paths are derived by SetAppPath_common from the folder and the bare names in
    ''' strActInfoFileName and strConfigFileName. The config path names the file that activation
    ''' reads with the file option and that SaveCFG_common and SaveCFG_Modules overwrite.
    ''' </summary>
    Public gstrActivateInfoFileName As String
    Public gstrConfigFileName As String

    'The following veriables needed for uninstall application
    Public bPasswordOk As Boolean
    Public szPassword As String
    Public strPurchaseUrl As String
    ''' <summary>
    ''' These are bare file names with no folder. SetAppPath_common combines the first two with the
    ''' application path at the moment it runs, so changing them afterwards does not update
    ''' gstrConfigFileName or gstrActivateInfoFileName. strLicenseFile, by contrast, is combined
    ''' with gszAppPath again at every save.
    ''' </summary>
    Public strConfigFileName As String  ' configuration file name
    Public strActInfoFileName As String ' Licence information file
    Public strLicenseFile As String     ' License settings

    ''' <summary>
    ''' Only ActivateProduct_common and ActivateModules_common assign this field, while
    ''' GetIDFromCFG_common and DisplayMsg_wiModuleName read it. Without an earlier activation call,
    ''' those reads meet Nothing.
    ''' </summary>
    Private xu As ZalvaVik.Fennodex_LicEvaluation

    Public gstrProductLongName As String
    Public gstrProductShortName As String
    Public gstrProductVersion As String

    Public gstrModuleName As String
    Public gstrModuleVersion As String

    ''' <summary>
    ''' Both activation functions set this to their final CReturn, including on the early exit taken
    ''' when the valid-from date lies in the future, so it always equals the last activation result.
    ''' </summary>
    Public gcrRegdReturnValue As Fennodex_LicEvaluation.CReturn
    ''' <summary>
    ''' Appended to the entered license string before that string is parsed in read-from-string
    ''' mode. The text that Deentinf decrypts is therefore the license string followed by this name,
    ''' while SaveCFG_common and SaveCFG_Modules receive the license string without it.
    ''' </summary>
    Public gstrProductDestConfigFileName As String
    Public gstrProductLicenseType As String
    Public gstrCurrentNumberOfUnits As String
    Public gstrCopyright As String
    ''' <summary>
    ''' Both activation functions invoke this callback with the resulting flag and
    ''' blnInPriorActivationDate once the names and major versions match, whether or not the
    ''' activation-ID and date checks then pass. It is skipped while Nothing, and it is not reached
    ''' after a name or version mismatch or after the future valid-from exit.
    ''' </summary>
    Public gobjLicenseActivationHandler As Fennodex_LicEvaluation.LicenseActivatedCallback
    ''' <summary>
    ''' Every method here hands this log path to WriteToLogFile. When it is empty or blank,
    ''' WriteToLogFile writes nothing, so the errors these methods log are not recorded anywhere.
    ''' </summary>
    Public gstrProductLogFilePath As String
    Public Const REPORT_FIELD_LEN As Short = 90


    ''' <summary>
    ''' Passed unchanged to gobjLicenseActivationHandler. No method in this module assigns it, so
    ''' its value comes from the code that sets the globals.
    ''' </summary>
    Public blnInPriorActivationDate As Boolean
    ''' <summary>
    ''' Marks the boundary between license entries. Writers place it before each entry, but the
    ''' parsers split with CChar of it, which keeps only its first character, so reading matches on
    ''' that first character alone.
    ''' </summary>
    Public LICENSEINFO_SEPARATOR As String = StringTable.DecodeAt5086Len2()
    Public lstModules As New List(Of String)

    ''' <summary>
    ''' Result codes of GetEvalFlag_common and of both activation functions. AppCancel is 0, which
    ''' is also the default of an unassigned CReturn, so a license type that GetEvalFlag_common does
    ''' not recognise comes back as AppCancel.
    ''' </summary>
    Public Enum CReturn
        AppCancel = 0
        Appeval = 1 'other than commercial license, Current License is Eval.
        AppFull = 2 'CommercialLicense etc
        AppNFRLicense = 3
        AppMultiServer = 4
        AppConsultingLicense = 5
        AppFreeLicense = 6
    End Enum

    ''' <summary>
    ''' Ordinal values 0 to 8 in the order of the Windows computer-name formats.
    ''' GetDiffNameFormatForComputer returns a name only for ComputerNameNetBIOS and
    ''' ComputerNameDnsFullyQualified, and an empty string for every other member.
    ''' </summary>
    Public Enum COMPUTER_NAME_FORMAT
        ComputerNameNetBIOS
        ComputerNameDnsHostname
        ComputerNameDnsDomain
        ComputerNameDnsFullyQualified
        ComputerNamePhysicalNetBIOS
        ComputerNamePhysicalDnsHostname
        ComputerNamePhysicalDnsDomain
        ComputerNamePhysicalDnsFullyQualified
        ComputerNameMax
    End Enum

    Private MAX_PATH As Short = 260
    Private Const BIF_RETURNONLYFSDIRS As Short = 1
    ''' <summary>
    ''' Windows locale constants: LOCALE_SDATE and LOCALE_STIME ask GetLocaleInfo for the date and
    ''' time separators, and LOCALE_USER_DEFAULT (&amp;H400) selects the current user's locale. The
    ''' two date helpers pass them as shown.
    ''' </summary>
    Private LOCALE_SDATE As Short = 29
    Private LOCALE_STIME As Short = 30
    Private LOCALE_USER_DEFAULT As Short = &H400S
    ''' <summary>
    ''' Returns two fixed strings from StringTable through the ByRef arguments. Deentinf converts
    ''' them into the two byte arrays that build its DES object, so every stored config and license
    ''' file depends on these exact values. Changing either one changes how text written earlier is
    ''' read back.
    ''' </summary>
    Public Sub GetHomeServer(ByRef keysr As String, ByRef insr As String)
        keysr = StringTable.DecodeAt24382Len48()
        insr = StringTable.DecodeAt23370Len16()

    End Sub
    ''' <summary>
    ''' Builds the config and activation-info paths from the given folder and the names in
    ''' strConfigFileName and strActInfoFileName. The StringTable separator is inserted only when
    ''' the folder does not already end with it, so a folder given with or without a trailing
    ''' separator yields the same paths. An empty folder leaves all three globals unchanged.
    ''' </summary>
    Public Sub SetAppPath_common(ByVal szAppPath As String)
        If szAppPath <> "" Then
            If Not szAppPath.EndsWith(StringTable.DecodeAt2158Len2()) Then
                gstrConfigFileName = szAppPath & StringTable.DecodeAt2158Len2() & strConfigFileName
                gstrActivateInfoFileName = szAppPath & StringTable.DecodeAt2158Len2() & strActInfoFileName
            Else
                gstrConfigFileName = szAppPath & strConfigFileName
                gstrActivateInfoFileName = szAppPath & strActInfoFileName
            End If
            gszAppPath = szAppPath
        End If
    End Sub

    ''' <summary>
    ''' Turns an activation action code into a message: it logs the message, stores it in
    ''' strActionResultMessage, and shows it only when bShow is True. The activation functions pass
    ''' 1 after a successful save, 2 when no code was entered or the product names differ, 3 when
    ''' the major versions differ and 4 when the activation ID does not match. Any other code falls
    ''' to Case Else. With a resource manager the text comes from its strings; without one, built-in
    ''' StringTable text is used.
    ''' </summary>
    Private Sub DisplayMsg_wiModuleName(ByVal bShow As Boolean, ByVal index As Short, ByRef msg As String, ByVal lobjResourceMgr As System.Resources.ResourceManager, ByRef strActionResultMessage As String, Optional ByVal strActivationID As String = "", Optional ByVal strProductName As String = "", Optional ByVal strMajorVersion As String = "", Optional ByVal strMinorVersion As String = "", Optional ByVal strLicensedMajorVersion As String = "", Optional ByVal strLicensedMinorVersion As String = "")


        Dim MsgBoxStyleLocal As MessageBoxIcon
        Dim VbMsgBoxStyleLocal As MessageBoxButtons
        Dim lstrTitleBar As String
        Dim strMsg_Renamed As String = ""
        Dim lstrEnteredVersion, lstrLicensedVersion As String

        Dim strCompName As String

        lstrTitleBar = String.Empty
        strCompName = String.Empty

        ' Added to display the product name in the message box if the product name is empty in the config of license.
        If xu.IsModuleBased() And Not String.IsNullOrEmpty(msg) Then
            lstrTitleBar = msg
            Select Case index
                ' Codes 0 and 1 set neither text nor style, so strActionResultMessage becomes
                ' empty. If the box is shown, it uses the default OK button and no icon. Code 0
                ' additionally writes a log line naming the module.
                Case 0

                    WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt22804Len66() & msg & StringTable.SpaceSeparator(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())
                Case 1

                Case 2

                    ' strProductName carries the product name read from the entered code. When it
                    ' is empty, the code yielded no product name, and a separate log line and
                    ' message are used.
                    If Not String.IsNullOrEmpty(strProductName) Then
                        ' Each case writes its log line in built-in StringTable wording before
                        ' building the display text. The log text therefore does not depend on
                        ' whether a resource manager was supplied.
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt18316Len72() & strProductName & StringTable.DecodeAt8070Len234(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())
                        If Not lobjResourceMgr Is Nothing Then
                            strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt11906Len76()) & StringTable.DecodeAt10338Len6() & strProductName & StringTable.DecodeAt6884Len4() & lobjResourceMgr.GetString(StringTable.DecodeAt30758Len88()) & StringTable.DecodeAt3468Len4() & lobjResourceMgr.GetString(StringTable.DecodeAt10100Len84())

                            VbMsgBoxStyleLocal = MessageBoxButtons.OK
                            MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                        Else
                            strMsg_Renamed = StringTable.DecodeAt18316Len72() & strProductName & StringTable.DecodeAt8070Len236()
                            VbMsgBoxStyleLocal = MessageBoxButtons.OK
                            MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                        End If
                    Else
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt44002Len266(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())
                        If Not lobjResourceMgr Is Nothing Then

                            strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt1344Len74()) & StringTable.DecodeAt3468Len4() & lobjResourceMgr.GetString(StringTable.DecodeAt46272Len104())
                            VbMsgBoxStyleLocal = MessageBoxButtons.OK
                            MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                        Else

                            strMsg_Renamed = StringTable.DecodeAt44002Len266()
                            VbMsgBoxStyleLocal = MessageBoxButtons.OK
                            MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                        End If
                    End If

                Case 3
                    ' Versions are joined as major, dot, minor: an entered 6 and 0 with a licensed
                    ' 5 and 2 give 6.0 and 5.2. The caller passes the code's versions as entered
                    ' and the config file's versions as licensed. Only the major parts were
                    ' compared to reach this case.
                    lstrEnteredVersion = strMajorVersion & StringTable.DotSeparator() & strMinorVersion
                    lstrLicensedVersion = strLicensedMajorVersion & StringTable.DotSeparator() & strLicensedMinorVersion


                    WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt0Len40() & lstrLicensedVersion & StringTable.DecodeAt15832Len100() & lstrEnteredVersion & StringTable.DecodeAt43604Len398(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())
                    If Not lobjResourceMgr Is Nothing Then

                        strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt32320Len74()) & lstrLicensedVersion & lobjResourceMgr.GetString(StringTable.DecodeAt30274Len74()) & lstrEnteredVersion & lobjResourceMgr.GetString(StringTable.DecodeAt28938Len74()) & StringTable.DecodeAt3468Len4() & lobjResourceMgr.GetString(StringTable.DecodeAt27688Len74())
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                    Else
                        strMsg_Renamed = StringTable.DecodeAt0Len40() & lstrLicensedVersion & StringTable.DecodeAt15832Len100() & lstrEnteredVersion & StringTable.DecodeAt43604Len398()
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                    End If


                Case 4

                    ' The fully qualified computer name is looked up here only to be quoted in the
                    ' log and the message. When the machine has no domain, it is just the host
                    ' name.
                    strCompName = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt26076Len38() & strCompName & StringTable.DecodeAt24844Len496(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())
                    If Not lobjResourceMgr Is Nothing Then

                        strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt13024Len74()) & strCompName & lobjResourceMgr.GetString(StringTable.DecodeAt11488Len74()) & StringTable.DecodeAt7744Len8() & lobjResourceMgr.GetString(StringTable.DecodeAt9566Len74())

                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Error 'vbExclamation
                    Else
                        strMsg_Renamed = StringTable.DecodeAt26076Len38() & strCompName & StringTable.DecodeAt7524Len500()
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Error 'vbExclamation
                    End If


                Case Else

                    If Not lobjResourceMgr Is Nothing Then
                        strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt40464Len66())
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                    Else
                        strMsg_Renamed = StringTable.DecodeAt42170Len16()
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                    End If
            End Select

        Else
            ' Follows the same case layout as the module branch, but every case uses product texts
            ' and the title is gstrProductLongName. For codes 3 and 4 the versions and computer
            ' name are built the same way.
            lstrTitleBar = gstrProductLongName

            Select Case index
                Case 0

                    WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt41748Len66() & lstrTitleBar & StringTable.DotSeparator(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())

                Case 1

                Case 2
                    If Not String.IsNullOrEmpty(strProductName) Then
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt40154Len74() & strProductName & StringTable.DecodeAt6884Len238(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())
                        If Not lobjResourceMgr Is Nothing Then
                            strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt30622Len76()) & StringTable.DecodeAt10340Len4() & strProductName & StringTable.DecodeAt6884Len4() & lobjResourceMgr.GetString(StringTable.DecodeAt30758Len88()) & StringTable.DecodeAt3468Len4() & lobjResourceMgr.GetString(StringTable.DecodeAt29226Len86())
                            VbMsgBoxStyleLocal = MessageBoxButtons.OK
                            MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                        Else

                            strMsg_Renamed = StringTable.DecodeAt40154Len74() & strProductName & StringTable.DecodeAt6884Len238()
                            VbMsgBoxStyleLocal = MessageBoxButtons.OK
                            MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                        End If
                    Else
                        WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt43336Len268(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())
                        If Not lobjResourceMgr Is Nothing Then
                            strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt1344Len74()) & StringTable.DecodeAt3468Len4() & lobjResourceMgr.GetString(StringTable.DecodeAt29226Len86())
                            VbMsgBoxStyleLocal = MessageBoxButtons.OK
                            MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                        Else

                            strMsg_Renamed = StringTable.DecodeAt43336Len268()
                            VbMsgBoxStyleLocal = MessageBoxButtons.OK
                            MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                        End If
                    End If

                Case 3


                    lstrEnteredVersion = strMajorVersion & StringTable.DotSeparator() & strMinorVersion
                    lstrLicensedVersion = strLicensedMajorVersion & StringTable.DotSeparator() & strLicensedMinorVersion
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt21640Len42() & lstrLicensedVersion & StringTable.DecodeAt15832Len100() & lstrEnteredVersion & StringTable.DecodeAt19370Len402(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())
                    If Not lobjResourceMgr Is Nothing Then

                        strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt10688Len76()) & lstrLicensedVersion & lobjResourceMgr.GetString(StringTable.DecodeAt23044Len76()) & lstrEnteredVersion & lobjResourceMgr.GetString(StringTable.DecodeAt7170Len76()) & StringTable.DecodeAt3468Len4() & lobjResourceMgr.GetString(StringTable.DecodeAt4654Len76())
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                    Else

                        strMsg_Renamed = StringTable.DecodeAt21640Len42() & lstrLicensedVersion & StringTable.DecodeAt15832Len100() & lstrEnteredVersion & StringTable.DecodeAt19370Len402()
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                    End If

                Case 4
                    strCompName = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)
                    WriteToLogFile(gstrProductLogFilePath, Err.Number, StringTable.DecodeAt26076Len38() & strCompName & StringTable.DecodeAt24844Len496(), StringTable.LogModuleName(), StringTable.DecodeAt374Len36())
                    If Not lobjResourceMgr Is Nothing Then

                        strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt2492Len76()) & strCompName & lobjResourceMgr.GetString(StringTable.DecodeAt750Len76()) & StringTable.DecodeAt7744Len8() & lobjResourceMgr.GetString(StringTable.DecodeAt46400Len76())

                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Error 'vbExclamation
                    Else
                        strMsg_Renamed = StringTable.DecodeAt26076Len38() & strCompName & StringTable.DecodeAt7524Len500()
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Error 'vbExclamation
                    End If

                Case Else

                    If Not lobjResourceMgr Is Nothing Then
                        strMsg_Renamed = lobjResourceMgr.GetString(StringTable.DecodeAt40464Len66())
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                    Else
                        strMsg_Renamed = StringTable.DecodeAt42170Len16()
                        VbMsgBoxStyleLocal = MessageBoxButtons.OK
                        MsgBoxStyleLocal = MessageBoxIcon.Warning 'vbInformation
                    End If
            End Select
        End If
        ' The result text is returned even when no box is shown, so callers passing showDialog
        ' False still receive it.
        strActionResultMessage = strMsg_Renamed
        If bShow Then
            System.Windows.Forms.MessageBox.Show(strMsg_Renamed, lstrTitleBar, VbMsgBoxStyleLocal, MsgBoxStyleLocal)
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the config file with strLicense exactly as given, adding no encryption of its
    ''' own. When activate is 1, it also overwrites the license file at gszAppPath plus
    ''' strLicenseFile. ActivateProduct_common passes the entered license string, the same one that
    ''' GetORPutLicenseInfo decrypts once gstrProductDestConfigFileName is appended. It also passes
    ''' the code's product name as strActCode and the code's evaluation period.
    ''' </summary>
    Private Sub SaveCFG_common(ByVal activate As Short, ByVal strLicense As String, Optional ByVal strActCode As String = "", Optional ByVal iEvalperiod As Short = 0)

        Dim file1 As System.IO.StreamWriter
        ' A StreamWriter built from a path alone truncates an existing file or creates a new one,
        ' so the previous config content is gone before the new text is written.
        file1 = New System.IO.StreamWriter(gstrConfigFileName)
        file1.Write(strLicense)
        file1.Close()
        'If Valid activation code then write to .lic. Earlier we were writing only .cfg
        'file so removing it for tracking purpose we ave to do it.
        Dim strFileName As String
        If activate = 1 Then
            strFileName = gszAppPath & StringTable.DecodeAt2158Len2() & strLicenseFile
            Dim File2 As System.IO.StreamWriter


            Dim strlic As String = ""
            ' Each of the five entries is prefixed by LICENSEINFO_SEPARATOR, so the text starts
            ' with a separator. The first entry carries the evaluation period: a period of 30
            ' becomes label, 30 and suffix. The second entry carries strActCode between the same
            ' kind of label and suffix.
            strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt4488Len40() & iEvalperiod & StringTable.DecodeAt596Len2()
            strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt18264Len30() & strActCode & StringTable.DecodeAt596Len2()
            strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt44902Len32()
            strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt44268Len34()
            strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt42468Len30()


            ' The license-file text is encrypted through Deentinf mode 0, unlike the config write
            ' above. The method has no handler, so an exception from either write propagates to
            ' ActivateProduct_common and beyond.
            File2 = New System.IO.StreamWriter(strFileName)
            File2.Write(Deentinf(0, strlic))
            File2.Close()

        End If
        strFileName = Nothing
    End Sub

    '************Added for Modularization*********
    Private Sub SaveCFG_Modules(ByVal activate As Short, ByVal strLicense As String, Optional ByVal strModuleName As String = "", Optional ByVal iEvalperiod As Short = 0)

        ' Replaces one module's section in the config file with that module's section from the new
        ' license string. When activate is 1, it also rewrites that module's section in the
        ' license file with five freshly built entries. A section is located by a start marker
        ' (ModuleSectionPrefix, the module name, ModuleSectionStartSuffix) and the last occurrence
        ' of the matching end marker, and text outside the section is kept. Any exception is
        ' logged and ends the method, so the config file may already be rewritten when the
        ' license-file step fails.
        Dim iStartIndex, iEndIndex As Integer
        Dim strSectionData As String
        Dim strModuleData As String
        Dim strFileName As String
        Dim fileread As System.IO.FileStream
        Dim r As System.IO.StreamReader
        Dim strData As String

        Try
            fileread = System.IO.File.OpenRead(gstrConfigFileName)
            r = New System.IO.StreamReader(fileread)
            strData = r.ReadToEnd()
            r.Close()
            fileread.Close()
            strData = Deentinf(1, strData)
            ' The body starts at the marker position plus the length of prefix, name and
            ' ModuleSectionStartKey, plus 2. For example, a marker found at 100 with a combined
            ' length of 20 gives a start of 122. If the markers are missing, IndexOf and
            ' LastIndexOf return -1, Substring receives a negative length and throws, and the file
            ' is left alone while the error is logged.
            iStartIndex = strData.IndexOf(StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartSuffix()) + (StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartKey()).Length + 2
            iEndIndex = strData.LastIndexOf(StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionEndSuffix())
            strSectionData = strData.Substring(iStartIndex, iEndIndex - iStartIndex)
            ' Separator characters left at either end of the body are trimmed, so the section can
            ' be rebuilt below as marker, separator, body, separator, marker.
            strSectionData = strSectionData.Trim("|"c)

            strModuleData = Deentinf(1, strLicense)
            iStartIndex = strModuleData.IndexOf(StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartSuffix()) + (StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartKey()).Length + 2
            iEndIndex = strModuleData.LastIndexOf(StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionEndSuffix())
            strModuleData = strModuleData.Substring(iStartIndex, iEndIndex - iStartIndex)

            strModuleData = strModuleData.Trim("|"c)


            '---Write the module info back to the cfg file after updating it with new data
            Dim file1 As System.IO.StreamWriter
            file1 = New System.IO.StreamWriter(gstrConfigFileName)
            ' The old section is rebuilt character for character and replaced inside the whole
            ' decrypted file. If the rebuilt text differs from the file at all, Replace finds
            ' nothing, and the decrypted content is encrypted and written back unchanged.
            strLicense = strData.Replace(StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartSuffix() & LICENSEINFO_SEPARATOR & strSectionData & LICENSEINFO_SEPARATOR & StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionEndSuffix(), StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartSuffix() & LICENSEINFO_SEPARATOR & strModuleData & LICENSEINFO_SEPARATOR & StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionEndSuffix())
            strLicense = Deentinf(0, strLicense)
            file1.Write(strLicense)
            file1.Close()


            'If Valid activation code then write to .lic. Earlier we were writing only .cfg file so removing it for tracking purpose we ave to do it.

            If activate = 1 Then
                ' The license file must already exist here. File.OpenRead throws for a missing
                ' file, and the Catch then logs the error after the config file has already been
                ' saved.
                strFileName = gszAppPath & StringTable.DecodeAt2158Len2() & strLicenseFile

                Dim strlic As String = ""
                strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt4488Len40() & iEvalperiod & StringTable.DecodeAt596Len2()
                ' Unlike SaveCFG_common, the second entry stores the module name. The five entries
                ' replace the module's existing license-file section completely rather than being
                ' merged into it.
                strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt9460Len28() & strModuleName & StringTable.DecodeAt596Len2()
                strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt44902Len32()
                strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt44268Len34()
                strlic = strlic & LICENSEINFO_SEPARATOR & StringTable.DecodeAt42468Len30()


                'Read the module information from the lic file for updating with the activation info
                fileread = System.IO.File.OpenRead(strFileName)
                r = New System.IO.StreamReader(fileread)
                strData = r.ReadToEnd()
                r.Close()
                fileread.Close()
                strData = Deentinf(1, strData)
                iStartIndex = strData.IndexOf(StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartSuffix()) + (StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartKey()).Length + 2
                iEndIndex = strData.LastIndexOf(StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionEndSuffix())
                strSectionData = strData.Substring(iStartIndex, iEndIndex - iStartIndex)
                strSectionData = strSectionData.Trim("|"c)

                ' The new entries are trimmed of surrounding separator characters, so the
                ' replacement keeps exactly one separator between each marker and the body, the
                ' same form used to rebuild the old section.
                strModuleData = strlic
                strModuleData = strModuleData.Trim("|"c)

                'Write module data to lic file.

                strlic = strData.Replace(StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartSuffix() & LICENSEINFO_SEPARATOR & strSectionData & LICENSEINFO_SEPARATOR & StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionEndSuffix(), StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionStartSuffix() & LICENSEINFO_SEPARATOR & strModuleData & LICENSEINFO_SEPARATOR & StringTable.ModuleSectionPrefix() & strModuleName & StringTable.ModuleSectionEndSuffix())

                Dim file3 As System.IO.StreamWriter
                file3 = New System.IO.StreamWriter(strFileName)
                file3.Write(Deentinf(0, strlic))
                file3.Close()

            End If
            strFileName = Nothing

        Catch ex As Exception
            ' The log records only the exception text. Which of the two files was written before
            ' the failure has to be inferred from their contents.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.DecodeAt22374Len28())

        Finally
            strFileName = Nothing
            strModuleData = Nothing
            strData = Nothing
            strSectionData = Nothing
            iStartIndex = 0
            iEndIndex = 0
            fileread = Nothing
        End Try

    End Sub

    '***********Modularization ends*************
    Public Function GetProductCommonInfo(ByVal strInputProductShortName As String, ByVal strInputProductLongName As String, ByVal strInputCurrentNumberOfUnits As String, ByVal strOutputTotalNumberOfUnits As String, ByVal strOutputUnitDisplayName As String, ByVal iOutputEvalPeriod As Short, ByRef strShortNamewithoutsuffix As String, ByRef strAddlLicenseDescription As String, ByRef strCurrentItemStatusDescription As String) As String
        ' Maps a product short name, including its suffixed variants, onto a base short name and
        ' descriptive text. Results come back only through the ByRef arguments; the function value
        ' is always the empty string. strOutputUnitDisplayName is ByVal, so the default unit names
        ' filled in when it is empty affect only the text built here, not the caller's variable.
        ' strInputCurrentNumberOfUnits and iOutputEvalPeriod are only pasted into the text.
        GetProductCommonInfo = ""
        Select Case strInputProductShortName
            ' Each Case lists a short name and its variants, and a match sets the base short name.
            ' In this Case the base is the second listed string; in most others it is the first.
            ' An empty unit name is replaced by a default before the description is joined and
            ' ended with a dot.
            Case StringTable.DecodeAt32036Len6(), StringTable.DecodeAt40454Len10()
                strShortNamewithoutsuffix = StringTable.DecodeAt40454Len10()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt40064Len20()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt6510Len120() & strOutputUnitDisplayName & StringTable.DotSeparator()
                strCurrentItemStatusDescription = ""
            Case StringTable.DecodeAt34960Len10()
                strShortNamewithoutsuffix = StringTable.DecodeAt34960Len10()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt40064Len20()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt6510Len120() & strOutputUnitDisplayName & StringTable.DotSeparator()
                strCurrentItemStatusDescription = ""
            Case StringTable.DecodeAt34716Len10()
                strShortNamewithoutsuffix = StringTable.DecodeAt34716Len10()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt34380Len22()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt6510Len120() & strOutputUnitDisplayName & StringTable.DotSeparator()
                strCurrentItemStatusDescription = ""
            ' This group sets no unit default and uses the base short name itself as the
            ' additional description.
            Case StringTable.DecodeAt33496Len12(), StringTable.DecodeAt33496Len14()
                strShortNamewithoutsuffix = StringTable.DecodeAt33496Len12()
                strAddlLicenseDescription = StringTable.DecodeAt33496Len12()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt32036Len10(), StringTable.DecodeAt32818Len18(), StringTable.DecodeAt32394Len18(), StringTable.DecodeAt32036Len18()
                strShortNamewithoutsuffix = StringTable.DecodeAt32036Len10()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt40064Len20()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt31478Len96() & strOutputUnitDisplayName & StringTable.DotSeparator()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt28124Len12(), StringTable.DecodeAt29012Len20(), StringTable.DecodeAt28638Len20(), StringTable.DecodeAt28124Len20()
                strShortNamewithoutsuffix = StringTable.DecodeAt28124Len12()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt27846Len22()
                End If
                ' These descriptions embed the evaluation period: with a period of 30, the number
                ' 30 sits between the fixed text pieces. This Case is one of two that also fill
                ' strCurrentItemStatusDescription, combining the current unit count, the unit name
                ' and the period.
                strAddlLicenseDescription = StringTable.DecodeAt27188Len72() & strOutputUnitDisplayName & StringTable.DecodeAt5032Len24() & iOutputEvalPeriod & StringTable.DecodeAt25390Len96()
                strCurrentItemStatusDescription = StringTable.DecodeAt35204Len36() & strInputCurrentNumberOfUnits & StringTable.DecodeAt1850Len8() & strOutputUnitDisplayName & StringTable.DecodeAt7582Len16() & iOutputEvalPeriod & StringTable.DecodeAt21748Len46()

            Case StringTable.DecodeAt256Len12(), StringTable.DecodeAt18924Len20(), StringTable.DecodeAt32016Len20(), StringTable.DecodeAt31054Len20()
                strShortNamewithoutsuffix = StringTable.DecodeAt256Len12()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt27846Len22()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt27188Len72() & strOutputUnitDisplayName & StringTable.DecodeAt5032Len24() & iOutputEvalPeriod & StringTable.DecodeAt25390Len96()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt17506Len14(), StringTable.DecodeAt17506Len22()
                strShortNamewithoutsuffix = StringTable.DecodeAt17506Len14()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt27846Len22()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt17052Len70() & strOutputUnitDisplayName & StringTable.DecodeAt5032Len24() & iOutputEvalPeriod & StringTable.DecodeAt25390Len96()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt15616Len14(), StringTable.DecodeAt27996Len22()
                strShortNamewithoutsuffix = StringTable.DecodeAt15616Len14()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt14244Len20()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt13786Len76() & strOutputUnitDisplayName & StringTable.DecodeAt12376Len64() & iOutputEvalPeriod & StringTable.DecodeAt10868Len106()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt8778Len14()
                strShortNamewithoutsuffix = StringTable.DecodeAt8778Len14()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt8374Len28()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt7296Len68() & strOutputUnitDisplayName & StringTable.DecodeAt4998Len58() & iOutputEvalPeriod & StringTable.DecodeAt10868Len106()
                strCurrentItemStatusDescription = StringTable.DecodeAt3642Len38() & strInputCurrentNumberOfUnits & StringTable.DecodeAt1850Len8() & strOutputUnitDisplayName & StringTable.DecodeAt7582Len16() & iOutputEvalPeriod & StringTable.DecodeAt21748Len46()

            Case StringTable.DecodeAt2438Len30()
                strShortNamewithoutsuffix = StringTable.DecodeAt2438Len30()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt34380Len22()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt6510Len120() & strOutputUnitDisplayName & StringTable.DecodeAt1784Len152()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt11378Len38(), StringTable.DecodeAt44934Len42()
                strShortNamewithoutsuffix = StringTable.DecodeAt11378Len38()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt40064Len20()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt6510Len120() & strOutputUnitDisplayName & StringTable.DotSeparator()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt9488Len38()
                ' Here the base short name comes from a different string than the one matched,
                ' unlike the other Cases.
                strShortNamewithoutsuffix = StringTable.DecodeAt42240Len58()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt34380Len22()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt6510Len120() & strOutputUnitDisplayName & StringTable.DotSeparator()
                strCurrentItemStatusDescription = ""

            ' Uses a fixed description with no unit name or period, and sets no unit default.
            Case StringTable.DecodeAt6712Len38(), StringTable.DecodeAt5712Len42()
                strShortNamewithoutsuffix = StringTable.DecodeAt6712Len38()
                strAddlLicenseDescription = StringTable.DecodeAt38148Len866()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt28734Len34(), StringTable.DecodeAt16314Len38()
                strShortNamewithoutsuffix = StringTable.DecodeAt28734Len34()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt15630Len24()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt14524Len152() & strOutputUnitDisplayName & StringTable.DecodeAt6886Len12()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt11204Len32()
                strShortNamewithoutsuffix = StringTable.DecodeAt11204Len32()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt34380Len22()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt6510Len120() & strOutputUnitDisplayName & StringTable.DotSeparator()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt10474Len36()
                strShortNamewithoutsuffix = StringTable.DecodeAt10474Len36()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt40064Len20()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt9742Len142() & strOutputUnitDisplayName & StringTable.DotSeparator()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt5968Len34()
                strShortNamewithoutsuffix = StringTable.DecodeAt5968Len34()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt3924Len28()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt3836Len140()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt308Len36()
                strShortNamewithoutsuffix = StringTable.DecodeAt308Len36()
                strAddlLicenseDescription = StringTable.DecodeAt47180Len200()
                strCurrentItemStatusDescription = ""

            Case StringTable.DecodeAt41946Len18()
                strShortNamewithoutsuffix = StringTable.DecodeAt41946Len18()
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = StringTable.DecodeAt41648Len24()
                End If
                strAddlLicenseDescription = StringTable.DecodeAt31478Len96() & strOutputUnitDisplayName & StringTable.DotSeparator()
                strCurrentItemStatusDescription = ""
            ' An unrecognised name passes through unchanged with an empty description.
            ' strCurrentItemStatusDescription is not assigned in this case, so it keeps whatever
            ' the caller passed in.
            Case Else
                strShortNamewithoutsuffix = strInputProductShortName
                strAddlLicenseDescription = ""

        End Select


    End Function
    'get diff Name formats of  a Computer

    Public Function GetDiffNameFormatForComputer(ByVal index As COMPUTER_NAME_FORMAT) As Object
        ' Returns a computer name in the requested format as an Object holding a String. Only two
        ' formats are filled: ComputerNameNetBIOS from Environment.MachineName, and
        ' ComputerNameDnsFullyQualified from the DNS host name and the IP domain name. Every other
        ' member leaves the empty string.
        Dim CompName As String = ""

        Select Case index

            Case COMPUTER_NAME_FORMAT.ComputerNameNetBIOS
                CompName = System.Environment.MachineName
            Case COMPUTER_NAME_FORMAT.ComputerNameDnsHostname

            Case COMPUTER_NAME_FORMAT.ComputerNameDnsDomain

            Case COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified
                Dim domainName As String = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().DomainName
                Dim hostName As String = System.Net.Dns.GetHostName()
                ' The domain is appended only when the host name does not already contain it. Host
                ' H with domain D gives H, a dot, then D, while a host name that already includes
                ' D is kept as it is. With no domain, Contains of an empty string is True, so the
                ' bare host name is returned.
                If hostName.Contains(domainName) Then
                    CompName = hostName
                Else
                    CompName = hostName & StringTable.DotSeparator() & domainName
                End If


            Case COMPUTER_NAME_FORMAT.ComputerNamePhysicalNetBIOS

            Case COMPUTER_NAME_FORMAT.ComputerNamePhysicalDnsHostname

            Case COMPUTER_NAME_FORMAT.ComputerNamePhysicalDnsDomain

            Case COMPUTER_NAME_FORMAT.ComputerNamePhysicalDnsFullyQualified

            Case COMPUTER_NAME_FORMAT.ComputerNameMax


        End Select


        GetDiffNameFormatForComputer = CompName
    End Function

    ''' <summary>
    ''' Returns license type for given license info specified.  If no info present application
    ''' evalutation is returned.
    ''' </summary>
    ''' <param name="strInputLicenseType">Type of license</param>
    ''' <param name="appflag">[CReturn] Enumerator</param>
    ''' <returns>Corresponding to License Type returns as [CReturn]</returns>
    Public Function GetEvalFlag_common(ByVal strInputLicenseType As String, ByVal appflag As CReturn) As CReturn

        ' Maps a license type string to CReturn. The four types that activation treats as start
        ' keys map to AppFull, AppNFRLicense, AppConsultingLicense and AppFreeLicense, and one
        ' more type maps to AppMultiServer. For a sixth type the caller's appflag decides: AppFull
        ' and Appeval pass through, and anything else becomes AppCancel. Activation always passes
        ' Appeval, so there it yields Appeval. An unmatched or empty type leaves the function
        ' value unassigned, so the result is AppCancel (0), not evaluation.
        Select Case strInputLicenseType
            Case StringTable.DecodeAt6134Len26()
                GetEvalFlag_common = CReturn.AppMultiServer

            Case StringTable.DecodeAt4924Len28()
                GetEvalFlag_common = CReturn.AppFull
            Case StringTable.DecodeAt2804Len22()
                GetEvalFlag_common = CReturn.AppNFRLicense
            Case StringTable.DecodeAt45514Len30()
                If appflag = CReturn.AppFull Then
                    GetEvalFlag_common = CReturn.AppFull
                ElseIf appflag = CReturn.Appeval Then
                    GetEvalFlag_common = CReturn.Appeval
                Else
                    GetEvalFlag_common = CReturn.AppCancel
                End If

            Case StringTable.DecodeAt6072Len36()
                GetEvalFlag_common = CReturn.AppConsultingLicense
            Case StringTable.DecodeAt2468Len24()
                GetEvalFlag_common = CReturn.AppFreeLicense
        End Select

    End Function
    ''' <summary>
    ''' Validates an entered license string against the installed config file and saves it on
    ''' success. The config file supplies the installed product name, versions, license type and
    ''' activation ID. The string, followed by gstrProductDestConfigFileName, supplies the same
    ''' fields plus the start key, evaluation period and valid-from date. The returned flag starts
    ''' from the installed license type and switches to the start key's type only on success. retVal
    ''' is set to 1 only then and otherwise keeps the caller's value.
    ''' </summary>
    Public Function ActivateProduct_common(ByVal showDialog As Boolean _
                                    , ByVal szProductName As String _
                                    , ByVal szVersion As String _
                                    , ByVal strLicenseFilePath As String _
                                    , ByRef retVal As Integer _
                                    , ByVal m_resourceManager As Resources.ResourceManager _
                                    , ByRef strActionResultMessage As String) As CReturn

        Dim Evalperiod As Short
        Dim app As Boolean
        Dim flag As CReturn
        Dim action, i As Short
        Dim lstrProductName As String = ""
        Dim lstrCodeProductName As String = ""
        Dim lstrProductMajorVersion As String = ""
        Dim lstrCodeMajorVersion As String = ""
        Dim lstrProductMinorVersion As String = ""
        Dim lstrCodeMinorVersion As String = ""
        Dim lstrLicenseType As String = ""
        Dim lstrstartkey As String = ""
        Dim lstrActivationID As String = ""
        Dim lstrCodeActivationID As String = ""
        Dim lstrUnlicensedComputerName As String = ""
        Dim lstrGreetingName As String = ""
        Dim lstrLicenseCode As String = ""
        Dim lstrValidFromDate As String = ""
        Dim lstrMachineNamewithEmailID As String
        Dim lstrNetBiosName As String
        Dim lstrValidfromDateFmt As Date

        '-------------------The license code followed by the destination configuration file name
        lstrLicenseCode = strLicenseFilePath & gstrProductDestConfigFileName
        ' Err is cleared so that Err.Number, which DisplayMsg_wiModuleName writes into its log
        ' lines, starts at 0 for this activation.
        Err.Clear()
        ' A new instance is assigned on every activation, before DisplayMsg_wiModuleName reads the
        ' field later in this call.
        xu = New ZalvaVik.Fennodex_LicEvaluation
        ' The first read uses the file option on gstrConfigFileName and collects only the
        ' installed product name, major and minor version, license type and activation ID. If
        ' GetORPutLicenseInfo stops before its output step, these locals stay empty.
        GetORPutLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6(), gstrConfigFileName, szProductName, szVersion _
                            , "", "", lstrProductName, "" _
                            , lstrProductMajorVersion, lstrProductMinorVersion, lstrLicenseType, "" _
                            , "", 0, "", "" _
                            , "", "", "", "" _
                            , lstrActivationID, "", "", "" _
                            , Nothing, Nothing, "")
        ' The second read decrypts the entered string itself. Its license type lands in
        ' lstrstartkey, and Evalperiod, lstrCodeActivationID and lstrValidFromDate are filled from
        ' the same string.
        GetORPutLicenseInfo(StringTable.ReadFromStringOption(), StringTable.DecodeAt46068Len6(), lstrLicenseCode, szProductName, szVersion _
                            , "", "", lstrCodeProductName, "" _
                            , lstrCodeMajorVersion, lstrCodeMinorVersion, lstrstartkey, "" _
                            , "", Evalperiod, "", "" _
                            , "", "", "", "" _
                            , lstrCodeActivationID, lstrValidFromDate, "", "" _
                            , Nothing, Nothing, "")

        ' The starting flag reflects the installed license type, so a failed activation reports
        ' what is already installed.
        flag = GetEvalFlag_common(lstrLicenseType, CReturn.Appeval)

        ' If code not entered yet
        If lstrstartkey = "" Then
            ' An empty start key means nothing usable came out of the entered code, so action 2
            ' goes straight to the message.
            action = 2
        Else


            If lstrstartkey = StringTable.DecodeAt4924Len28() Or lstrstartkey = StringTable.DecodeAt2804Len22() Or lstrstartkey = StringTable.DecodeAt6072Len36() Or lstrstartkey = StringTable.DecodeAt2468Len24() Then
                If lstrActivationID <> "" Then
                    ' For the four start-key types, the characters at positions 0, 2, 4, 6 and 8
                    ' of each activation ID are collected: ABCDEFGHIJ gives ACEGI, and a
                    ' four-character ID gives only AC. ExtractSubstring returns empty text past
                    ' the end, so short IDs do not throw.
                    lstrUnlicensedComputerName = ExtractSubstring(lstrActivationID, 0, 1) & ExtractSubstring(lstrActivationID, 2, 1) & ExtractSubstring(lstrActivationID, 4, 1) & ExtractSubstring(lstrActivationID, 6, 1) & ExtractSubstring(lstrActivationID, 8, 1)
                End If
                If lstrCodeActivationID <> "" Then
                    lstrGreetingName = ExtractSubstring(lstrCodeActivationID, 0, 1) & ExtractSubstring(lstrCodeActivationID, 2, 1) & ExtractSubstring(lstrCodeActivationID, 4, 1) & ExtractSubstring(lstrCodeActivationID, 6, 1) & ExtractSubstring(lstrCodeActivationID, 8, 1)

                End If


            End If

            ' Only product names and major versions are compared, so a differing minor version
            ' still activates. A name mismatch gives action 2 and a major-version mismatch gives
            ' action 3. Neither reaches the ID check, the date check, the save or the callback.
            If lstrCodeProductName = lstrProductName Then
                If lstrCodeMajorVersion = lstrProductMajorVersion Then

                    app = True
                    lstrMachineNamewithEmailID = ""

                    If lstrstartkey = StringTable.DecodeAt4924Len28() Or lstrstartkey = StringTable.DecodeAt2804Len22() Or lstrstartkey = StringTable.DecodeAt6072Len36() Or lstrstartkey = StringTable.DecodeAt2468Len24() Then

                        app = False
                        ' Start-key types need an activation-ID match; other types skip the check
                        ' and keep app True. The code's ID is accepted when it is empty or equals
                        ' the installed ID. Otherwise it is tried against the fully qualified
                        ' computer name, then the NetBIOS name, each comparison trimmed and
                        ' lower-cased, and each failed machine-name attempt is logged.
                        If lstrCodeActivationID = "" Or lstrCodeActivationID.ToLower().Trim() = lstrActivationID.ToLower().Trim() Then
                            app = True
                        Else
                            'Failure audit name FQDN
                            lstrMachineNamewithEmailID = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)
                            If lstrCodeActivationID.ToLower().Trim() = lstrMachineNamewithEmailID.ToLower().Trim() Then
                                app = True
                            Else
                                WriteToLogFile(gstrProductLogFilePath, 0, StringTable.DecodeAt40974Len80() & lstrMachineNamewithEmailID, StringTable.DecodeAt21498Len28(), StringTable.DecodeAt37590Len44())
                                'Failure audit Net BIOS
                                lstrNetBiosName = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameNetBIOS)
                                If lstrCodeActivationID.ToLower().Trim() = lstrNetBiosName.ToLower().Trim() Then

                                    app = True
                                Else
                                    WriteToLogFile(gstrProductLogFilePath, 0, StringTable.DecodeAt35424Len66() & lstrNetBiosName, StringTable.DecodeAt21498Len28(), StringTable.DecodeAt37590Len44())
                                    app = False
                                End If

                            End If

                        End If

                    End If

                    If app And (lstrstartkey = StringTable.DecodeAt4924Len28() Or lstrstartkey = StringTable.DecodeAt2804Len22() Or lstrstartkey = StringTable.DecodeAt6072Len36() Or lstrstartkey = StringTable.DecodeAt2468Len24()) Then

                        If Not String.IsNullOrEmpty(lstrValidFromDate) Then
                            'date format check
                            lstrValidfromDateFmt = GetDateinCurrentCultureFormat(lstrValidFromDate)
                            ' A future valid-from date stops activation. DateTime.Compare of today
                            ' against the date is negative when today is earlier, for instance
                            ' when the date is three days ahead. The jump to ExitCode skips
                            ' DisplayMsg_wiModuleName and the callback, so strActionResultMessage
                            ' is not set and the installed type's flag is returned.
                            If DateTime.Compare(DateTime.Now().Date, lstrValidfromDateFmt.Date) < 0 Then
                                app = False
                                System.Windows.Forms.MessageBox.Show(StringTable.DecodeAt46536Len86() & GetDateToDisplay(lstrValidFromDate) & StringTable.DecodeAt6886Len12(), gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                GoTo ExitCode
                            End If
                        Else
                            app = True
                        End If

                    End If


                    i = 1
                    If app Then

                        ' i is always 1 here, so every successful activation writes the license
                        ' file as well as the config file.
                        SaveCFG_common(i, strLicenseFilePath, lstrCodeProductName, Evalperiod)

                        action = 1
                        retVal = 1
                        ' On success the flag reflects the entered start key. On failure it is
                        ' recomputed from the installed type, which gives the same value as before
                        ' the checks.
                        flag = GetEvalFlag_common(lstrstartkey, CReturn.Appeval)

                    Else
                        action = 4
                        flag = GetEvalFlag_common(lstrLicenseType, CReturn.Appeval)
                    End If

                    If Not gobjLicenseActivationHandler Is Nothing Then
                        gobjLicenseActivationHandler.Invoke(flag, blnInPriorActivationDate)
                    End If

                    app = False
                Else
                    action = 3
                End If

            Else
                action = 2

            End If
        End If
        ' Every path except the future valid-from exit ends here. The empty module name selects
        ' the product texts, and the code's versions go in as entered while the config file's
        ' versions go in as licensed.
        DisplayMsg_wiModuleName(showDialog, action, "", m_resourceManager, strActionResultMessage, lstrCodeActivationID, lstrCodeProductName, lstrCodeMajorVersion, lstrCodeMinorVersion, lstrProductMajorVersion, lstrProductMinorVersion)

ExitCode:

        gcrRegdReturnValue = flag

        ActivateProduct_common = flag


    End Function
    '************Added for Modularization*******************
    Public Function ActivateModules_common(ByVal showDialog As Boolean _
                                    , ByVal szProductName As String _
                                    , ByVal szVersion As String _
                                    , ByVal strLicenseFilePath As String _
                                    , ByVal ModuleName As String _
                                    , ByVal ModuleVersion As String _
                                    , ByRef retVal As Integer _
                                    , ByVal m_resourcemanager As Resources.ResourceManager _
                                    , ByRef strActionResultMessage As String) As CReturn

        ' Module counterpart of ActivateProduct_common, running the same decision steps on
        ' ModuleName's section through GetORPutModuleLicenseInfo. Success saves through
        ' SaveCFG_Modules, and the result message uses DisplayMsg_wiModuleName with ModuleName as
        ' the title when xu.IsModuleBased() is True. szProductName and szVersion are not passed to
        ' the readers; ModuleName and ModuleVersion select the section.
        Dim Evalperiod As Short
        Dim app As Boolean
        Dim flag As CReturn
        Dim action, i As Short
        Dim lstrProductName As String = ""
        Dim lstrCodeProductName As String = ""
        Dim lstrProductMajorVersion As String = ""
        Dim lstrCodeMajorVersion As String = ""
        Dim lstrProductMinorVersion As String = ""
        Dim lstrCodeMinorVersion As String = ""
        Dim lstrLicenseType As String = ""
        Dim lstrstartkey As String = ""
        Dim lstrActivationID As String = ""
        Dim lstrCodeActivationID As String = ""
        Dim lstrUnlicensedComputerName As String = ""
        Dim lstrGreetingName As String = ""
        Dim lstrLicenseCode As String = ""
        Dim lstrValidFromDate As String = ""
        Dim lstrMachineNamewithEmailID As String
        Dim lstrNetBiosName As String
        Dim lstrValidfromDateFmt As Date

        '-------------------The license code followed by the destination configuration file name

        lstrLicenseCode = strLicenseFilePath & gstrProductDestConfigFileName

        Err.Clear()
        xu = New ZalvaVik.Fennodex_LicEvaluation
        ' Both reads locate the module by its start and end markers. A config file or license
        ' string without ModuleName's section makes the reader log an error and leave these locals
        ' empty, which leads to action 2.
        GetORPutModuleLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6(), gstrConfigFileName, ModuleName, ModuleVersion _
                            , "", "", lstrProductName, "" _
                            , lstrProductMajorVersion, lstrProductMinorVersion, lstrLicenseType, "" _
                            , "", 0, "", "" _
                            , "", "", "", "" _
                            , lstrActivationID, "", "", "" _
                            , Nothing, Nothing, "")
        GetORPutModuleLicenseInfo(StringTable.ReadFromStringOption(), StringTable.DecodeAt46068Len6(), lstrLicenseCode, ModuleName, ModuleVersion _
                            , "", "", lstrCodeProductName, "" _
                            , lstrCodeMajorVersion, lstrCodeMinorVersion, lstrstartkey, "" _
                            , "", Evalperiod, "", "" _
                            , "", "", "", "" _
                            , lstrCodeActivationID, lstrValidFromDate, "", "" _
                            , Nothing, Nothing, "")
        flag = GetEvalFlag_common(lstrLicenseType, CReturn.Appeval)

        ' If code not entered yet
        If lstrstartkey = "" Then
            action = 2
        Else
            If lstrstartkey = StringTable.DecodeAt4924Len28() Or lstrstartkey = StringTable.DecodeAt2804Len22() Or lstrstartkey = StringTable.DecodeAt6072Len36() Or lstrstartkey = StringTable.DecodeAt2468Len24() Then
                If lstrActivationID <> "" Then
                    lstrUnlicensedComputerName = ExtractSubstring(lstrActivationID, 0, 1) & ExtractSubstring(lstrActivationID, 2, 1) & ExtractSubstring(lstrActivationID, 4, 1) & ExtractSubstring(lstrActivationID, 6, 1) & ExtractSubstring(lstrActivationID, 8, 1)
                End If
                If lstrCodeActivationID <> "" Then
                    lstrGreetingName = ExtractSubstring(lstrCodeActivationID, 0, 1) & ExtractSubstring(lstrCodeActivationID, 2, 1) & ExtractSubstring(lstrCodeActivationID, 4, 1) & ExtractSubstring(lstrCodeActivationID, 6, 1) & ExtractSubstring(lstrCodeActivationID, 8, 1)

                End If
            End If

            If lstrCodeProductName = lstrProductName Then
                If lstrCodeMajorVersion = lstrProductMajorVersion Then
                    app = True
                    lstrMachineNamewithEmailID = ""
                    If lstrstartkey = StringTable.DecodeAt4924Len28() Or lstrstartkey = StringTable.DecodeAt2804Len22() Or lstrstartkey = StringTable.DecodeAt6072Len36() Or lstrstartkey = StringTable.DecodeAt2468Len24() Then
                        app = False

                        If lstrCodeActivationID = "" Or lstrCodeActivationID.ToLower().Trim() = lstrActivationID.ToLower().Trim() Then
                            app = True
                        Else
                            'Failure audit name FQDN
                            lstrMachineNamewithEmailID = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)

                            If lstrCodeActivationID.ToLower().Trim() = lstrMachineNamewithEmailID.ToLower().Trim() Then
                                app = True
                            Else
                                WriteToLogFile(gstrProductLogFilePath, 0, StringTable.DecodeAt40974Len80() & lstrMachineNamewithEmailID, StringTable.DecodeAt21498Len28(), StringTable.DecodeAt31972Len44())
                                ' for Default Audit name NET Bios
                                lstrNetBiosName = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameNetBIOS)

                                If lstrCodeActivationID.ToLower().Trim() = lstrNetBiosName.ToLower().Trim() Then

                                    app = True
                                Else
                                    app = False
                                    WriteToLogFile(gstrProductLogFilePath, 0, StringTable.DecodeAt35424Len66() & lstrNetBiosName, StringTable.DecodeAt21498Len28(), StringTable.DecodeAt31972Len44())
                                End If
                            End If
                        End If

                    End If

                    If app And (lstrstartkey = StringTable.DecodeAt4924Len28() Or lstrstartkey = StringTable.DecodeAt2804Len22() Or lstrstartkey = StringTable.DecodeAt6072Len36() Or lstrstartkey = StringTable.DecodeAt2468Len24()) Then
                        If Not String.IsNullOrEmpty(lstrValidFromDate) Then
                            'date format check
                            lstrValidfromDateFmt = GetDateinCurrentCultureFormat(lstrValidFromDate)
                            If DateTime.Compare(DateTime.Now().Date, lstrValidfromDateFmt.Date) < 0 Then
                                app = False
                                ' The future-date warning uses gstrModuleName as its title, where
                                ' the product path uses gstrProductLongName.
                                System.Windows.Forms.MessageBox.Show(StringTable.DecodeAt30348Len82() & GetDateToDisplay(lstrValidFromDate) & StringTable.DecodeAt6886Len12(), gstrModuleName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                GoTo ExitCode
                            End If
                        Else
                            app = True
                        End If

                    End If

                    i = 1

                    If app Then
                        ' SaveCFG_Modules needs ModuleName's section in the config file, in the
                        ' license string and, for the license-file step, in the license file.
                        ' Without it, the method logs and stops at that step.
                        SaveCFG_Modules(i, strLicenseFilePath, ModuleName, Evalperiod)
                        action = 1
                        retVal = 1
                        flag = GetEvalFlag_common(lstrstartkey, CReturn.Appeval)

                    Else
                        action = 4
                        flag = GetEvalFlag_common(lstrLicenseType, CReturn.Appeval)
                    End If


                    If Not gobjLicenseActivationHandler Is Nothing Then
                        gobjLicenseActivationHandler.Invoke(flag, blnInPriorActivationDate)
                    End If

                    app = False
                Else
                    action = 3
                End If

            Else
                action = 2

            End If
        End If

        ' Passing ModuleName as msg lets DisplayMsg_wiModuleName take its module branch, with the
        ' module name as the title.
        DisplayMsg_wiModuleName(showDialog, action, ModuleName, m_resourcemanager, strActionResultMessage, lstrCodeActivationID, lstrCodeProductName, lstrCodeMajorVersion, lstrCodeMinorVersion, lstrProductMajorVersion, lstrProductMinorVersion)

ExitCode:
        gcrRegdReturnValue = flag
        ActivateModules_common = flag

    End Function
    '*********Modularization ends ****************
    Public Function GetIDFromCFG_common(ByVal szProductName As String, ByVal szVersion As String) As String
        ' Reads the activation ID stored in the config file. When xu.IsModuleBased() is True it
        ' uses the module reader with szProductName as the module name; otherwise it uses the
        ' product reader. Only the activation-ID output is bound to a variable. A missing file or
        ' module section leaves the result empty. If no activation call has assigned xu yet, the
        ' IsModuleBased call throws, and the Catch logs the error and returns an empty string.
        Dim temp As String = String.Empty
        Try

            If xu.IsModuleBased() Then

                GetORPutModuleLicenseInfo(StringTable.DecodeAt47092Len30(), StringTable.DecodeAt46068Len6() _
                                       , gstrConfigFileName, szProductName, szVersion _
                                       , "", "", "", "" _
                                       , "", "", "", "" _
                                       , "", 0, "", "" _
                                       , "", "", "", "" _
                                       , temp, "", "", "" _
                                       , Nothing, Nothing, "")

            Else

                GetORPutLicenseInfo(StringTable.DecodeAt47092Len30() _
                                    , StringTable.DecodeAt46068Len6(), gstrConfigFileName _
                                    , szProductName, szVersion _
                                    , "", "", "", "" _
                                    , "", "", "", "" _
                                    , "", 0, "", "" _
                                    , "", "", "", "" _
                                    , temp, "", "", "" _
                                    , Nothing, Nothing, "")

            End If

            GetIDFromCFG_common = temp

        Catch ex As Exception

            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.DecodeAt28880Len38())
            GetIDFromCFG_common = ""

        Finally
            temp = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Single entry point for license text: mode 0 encrypts and any other mode decrypts. Every call
    ''' fetches the two strings from GetHomeServer, converts them to UTF-8 bytes and builds a fresh
    ''' DES object from them, so encrypting and decrypting always start from identical inputs. No
    ''' handler is present, so errors from the DES object reach the caller.
    ''' </summary>
    Public Function Deentinf(ByVal iMode As Integer, ByVal strInputVal As String) As String

        Dim b As Byte()
        Dim key() As Byte
        Dim strDeentResult As String
        Dim HomeServer As String = ""
        Dim InsertionServer As String = ""

        GetHomeServer(HomeServer, InsertionServer)

        Dim ByteConverter As New System.Text.UTF8Encoding
        key = ByteConverter.GetBytes(HomeServer)
        ByteConverter = New System.Text.UTF8Encoding
        b = ByteConverter.GetBytes(InsertionServer)

        Dim aesEnc As New DES(key, b)

        If iMode <> 0 Then
            strDeentResult = aesEnc.Decrypt(strInputVal)
        Else
            strDeentResult = aesEnc.Encrypt(strInputVal)

        End If
        aesEnc = Nothing

        Deentinf = strDeentResult

    End Function

    '----------------------------------------------------------------------
    ' Name: GetORPutLicenseInfo
    ' ----
    ' Purpose: Gets and/or Puts the LicenseInfo from/to the license string
    '          or the license file depending on the options used.
    ' Input: Read / Write Option
    '        Get / Put Option
    '        License string or file path of the config file
    ' Input / Output: All Product Info
    '----------------------------------------------------------------------
    Public Function GetORPutLicenseInfo(ByVal strReadFromOption As String _
                                           , ByVal strGetORPutOption As String _
                                           , ByVal szConfigFileName As String _
                                           , ByVal szSrcProductName As String _
                                           , ByVal szSrcProductVersion As String _
                                           , ByRef strIOOriginal As String _
                                           , ByRef strIOFirstTime As String _
                                           , ByRef strIOProductName As String _
                                           , ByRef strIOProductVersion As String _
                                           , ByRef strIOProductMajorVersion As String _
                                           , ByRef strIOProductMinorVersion As String _
                                           , ByRef strIOLicenseType As String _
                                           , ByRef strIOLicenseDispName As String _
                                           , ByRef strIOLicenseDesc As String _
                                           , ByRef iIOEvalPeriod As Short _
                                           , ByRef strIOTransactionID As String _
                                           , ByRef strIOCustomerName As String _
                                           , ByRef strIOCustomerEmail As String _
                                           , ByRef strIONumLicense As String _
                                           , ByRef strIOPurchasedOn As String _
                                           , ByRef strIOValidUntil As String _
                                           , ByRef strIOActivationID As String _
                                           , ByRef strIOValidFrom As String _
                                           , ByRef strIOValidUntilDisplayName As String _
                                           , ByRef strIOValidFromDisplayName As String _
                                           , ByRef lstIOUnitDisplayName As List(Of String) _
                                           , ByRef lstIONumberOfUnits As List(Of String) _
                                           , ByRef strIOLicenseEdition As String) As Short
        ' The Short result is never assigned, so callers always receive 0. With
        ' ReadFromStringOption, szConfigFileName holds a license string rather than a path; the
        ' other read options treat it as a file name. The get option copies parsed values into the
        ' ByRef outputs. The two put options append or substitute entries and rewrite the file
        ' encrypted. On any exception the outputs keep their incoming values, because they are
        ' assigned only after parsing succeeds.
        Dim strOriginal As String = String.Empty
        Dim strFirst As String = String.Empty
        Dim strProductName As String = String.Empty
        Dim strProductVersion As String = String.Empty
        Dim strProductMajorVersion As String = String.Empty
        Dim strProductMinorVersion As String = String.Empty
        Dim strLicenseType As String = String.Empty
        Dim strLicenseDispName As String = String.Empty
        Dim strLicenseDesc As String = String.Empty
        Dim iEvalPeriod As Short
        Dim strTranId As String = String.Empty
        Dim strCustomerName As String = String.Empty
        Dim strCustomerEmail As String = String.Empty
        Dim strNumLicense As String = String.Empty
        Dim strPurchaseDate As String = String.Empty
        Dim strValidUntil As String = String.Empty
        Dim strActivationID As String = String.Empty
        Dim strValidFrom As String = String.Empty
        Dim strValidUntilDisplayName As String = String.Empty
        Dim strValidFromDisplayName As String = String.Empty
        Dim strLicenseEdition As String = String.Empty
        Dim strSearchLICval As String = String.Empty
        Dim slicestring As String = String.Empty
        Dim slicestr As String = String.Empty
        Dim lstrFileReader As String = String.Empty
        Dim straReadFromString() As String
        Dim inputfile As System.IO.FileStream
        Dim v As Short

        ' Unit display names and unit counts are collected into fresh lists. The get step hands
        ' these list objects to the caller, replacing whatever lists were passed in.
        Dim strIONumberOfUnits As New List(Of String)
        Dim strIOUnitDisplayName As New List(Of String)

        Try

            If strReadFromOption = StringTable.ReadFromStringOption() Then

                ' The license string is decrypted and split on the first character of
                ' LICENSEINFO_SEPARATOR. Empty pieces, such as the one before a leading separator,
                ' are skipped.
                slicestr = Deentinf(1, szConfigFileName)
                straReadFromString = slicestr.Split(CChar(LICENSEINFO_SEPARATOR))

                For v = straReadFromString.GetLowerBound(0) To straReadFromString.GetUpperBound(0)
                    strSearchLICval = String.Empty
                    strSearchLICval = straReadFromString(v)
                    If Not String.IsNullOrEmpty(strSearchLICval) Then

                        ' An entry containing any of the six end markers closes a section and is
                        ' skipped entirely, even if it also contains a label.
                        If strSearchLICval.Contains(StringTable.EndMarkerA()) Or strSearchLICval.Contains(StringTable.EndMarkerB()) Or strSearchLICval.Contains(StringTable.EndMarkerC()) Or strSearchLICval.Contains(StringTable.DecodeAt25650Len44()) Or strSearchLICval.Contains(StringTable.DecodeAt46022Len38()) Or strSearchLICval.Contains(StringTable.DecodeAt41092Len42()) Then
                            'Discarding the end string of the product license information sections

                        Else
                            ' These checks are independent Ifs, not ElseIf, so an entry that
                            ' contains several labels sets several fields, and a later entry with
                            ' the same label overwrites an earlier one. The value is everything
                            ' after the label's length, which assumes the label starts the entry.
                            ' The value is not trimmed on this path.
                            If strSearchLICval.Contains(StringTable.DecodeAt23996Len24()) Then
                                strProductName = strSearchLICval.Substring(StringTable.DecodeAt23996Len24().Length)
                            End If
                            If strSearchLICval.Contains(StringTable.DecodeAt23584Len40()) Then
                                strProductMajorVersion = strSearchLICval.Substring(StringTable.DecodeAt23584Len40().Length)
                            End If
                            If strSearchLICval.Contains(StringTable.DecodeAt32146Len40()) Then
                                strProductMinorVersion = strSearchLICval.Substring(StringTable.DecodeAt32146Len40().Length)
                            End If

                            If strSearchLICval.Contains(StringTable.DecodeAt30846Len24()) Then
                                strLicenseType = strSearchLICval.Substring(StringTable.DecodeAt30846Len24().Length)
                            End If
                            If strSearchLICval.Contains(StringTable.DecodeAt21308Len34()) Then
                                ' CShort throws on a non-numeric or out-of-range period (above
                                ' 32767). The Catch then logs the error and every output stays
                                ' unchanged.
                                iEvalPeriod = CShort(strSearchLICval.Substring(StringTable.DecodeAt21308Len34().Length))
                            End If

                            If strSearchLICval.Contains(StringTable.DecodeAt29702Len26()) Then
                                strActivationID = strSearchLICval.Substring(StringTable.DecodeAt29702Len26().Length)
                            End If

                            If strSearchLICval.Contains(StringTable.DecodeAt18444Len20()) Then
                                strValidFrom = strSearchLICval.Substring(StringTable.DecodeAt18444Len20().Length)
                            End If
                        End If
                    End If
                Next

            Else


                ' With this read option, a missing file is created through File.OpenWrite and then
                ' read as empty. Other read options need an existing file; when it is absent, Exit
                ' Try skips both the parse and the output step, so the ByRef outputs keep their
                ' incoming values.
                If strReadFromOption = StringTable.DecodeAt12440Len32() Then

                    ' the file is opened in to write mode
                    ' because if the file does not exists we have to
                    ' create a new file
                    If Not System.IO.File.Exists(szConfigFileName) Then
                        inputfile = System.IO.File.OpenWrite(szConfigFileName)
                    Else
                        inputfile = System.IO.File.OpenRead(szConfigFileName)
                    End If

                ElseIf System.IO.File.Exists(szConfigFileName) Then
                    'else open the file in the read mode to read the data
                    inputfile = System.IO.File.OpenRead(szConfigFileName)
                Else
                    Exit Try
                End If

                Dim ReadFile As System.IO.StreamReader
                Dim strData As String

                ' The whole file is read into memory, and both reader and stream are closed before
                ' decryption, so the later rewrite of the same path meets no open handle.
                ReadFile = New System.IO.StreamReader(inputfile)
                strData = ReadFile.ReadToEnd()
                lstrFileReader = strData

                ReadFile.Close()
                inputfile.Close()

                '----------------------------------------------------------------------------------------------------------------
                ' array is created and the data is filled
                ' with product information
                '----------------------------------------------------------------------------------------------------------------
                slicestring = Deentinf(1, lstrFileReader)

                ' Unlike the string path, this chain uses ElseIf, so each entry fills at most one
                ' field, chosen by the first label in this order that the entry contains.
                If strGetORPutOption = StringTable.DecodeAt46068Len6() Then

                    straReadFromString = slicestring.Split(CChar(LICENSEINFO_SEPARATOR))

                    For v = straReadFromString.GetLowerBound(0) To straReadFromString.GetUpperBound(0)
                        strSearchLICval = straReadFromString(v)

                        If strSearchLICval.Contains(StringTable.EndMarkerA()) Or strSearchLICval.Contains(StringTable.EndMarkerB()) Or strSearchLICval.Contains(StringTable.EndMarkerC()) Or strSearchLICval.Contains(StringTable.DecodeAt25650Len44()) Or strSearchLICval.Contains(StringTable.DecodeAt46022Len38()) Or strSearchLICval.Contains(StringTable.DecodeAt41092Len42()) Then
                            'Discarding the end string of the product license information sections

                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt18062Len18()) Then
                            ' Each fixed Substring offset is the number of leading characters
                            ' dropped as the label, so it must stay equal to that label's length.
                            ' An entry shorter than its offset throws and ends the parse through
                            ' the Catch. Original, first-time and product name keep their first
                            ' non-empty occurrence, while the fields after them keep the last one.
                            strSearchLICval = strSearchLICval.Substring(10, strSearchLICval.Length - 10)

                            If strSearchLICval <> "" And strOriginal = "" Then
                                strOriginal = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt14676Len20()) Then
                            strSearchLICval = strSearchLICval.Substring(10, strSearchLICval.Length - 10)
                            If strSearchLICval <> "" And strFirst = "" Then
                                strFirst = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt23996Len24()) Then
                            strSearchLICval = strSearchLICval.Substring(12, strSearchLICval.Length - 12)

                            If strSearchLICval <> "" And strProductName = "" Then
                                strProductName = strSearchLICval.Trim
                            End If

                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt23584Len40()) Then
                            strSearchLICval = strSearchLICval.Substring(20, strSearchLICval.Length - 20)
                            If strSearchLICval <> "" Then
                                strProductMajorVersion = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt32146Len40()) Then
                            strSearchLICval = strSearchLICval.Substring(20, strSearchLICval.Length - 20)
                            If strSearchLICval <> "" Then
                                strProductMinorVersion = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt30846Len24()) Then
                            strSearchLICval = strSearchLICval.Substring(12, strSearchLICval.Length - 12)
                            If strSearchLICval <> "" Then
                                strLicenseType = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt17422Len32()) Then
                            strSearchLICval = strSearchLICval.Substring(16, strSearchLICval.Length - 16)
                            If strSearchLICval <> "" Then
                                strLicenseDispName = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt16848Len24()) Then
                            strSearchLICval = strSearchLICval.Substring(12, strSearchLICval.Length - 12)
                            If strSearchLICval <> "" Then
                                strLicenseDesc = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt21308Len34()) Then
                            strSearchLICval = strSearchLICval.Substring(17, strSearchLICval.Length - 17)
                            If strSearchLICval <> "" Then
                                iEvalPeriod = CShort(strSearchLICval.Trim)
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt16158Len26()) Then
                            strSearchLICval = strSearchLICval.Substring(13, strSearchLICval.Length - 13)

                            If strSearchLICval <> "" Then
                                strCustomerName = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt15654Len28()) Then
                            strSearchLICval = strSearchLICval.Substring(14, strSearchLICval.Length - 14)
                            If strSearchLICval <> "" Then
                                strCustomerEmail = strSearchLICval.Trim
                            End If

                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt14502Len22()) Then
                            strSearchLICval = strSearchLICval.Substring(11, strSearchLICval.Length - 11)
                            If strSearchLICval <> "" Then
                                strNumLicense = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt14016Len24()) Then
                            strSearchLICval = strSearchLICval.Substring(12, strSearchLICval.Length - 12)
                            If strSearchLICval <> "" Then
                                strPurchaseDate = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt2006Len22()) Then
                            strSearchLICval = strSearchLICval.Substring(11, strSearchLICval.Length - 11)
                            If strSearchLICval <> "" Then
                                strValidUntil = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt29702Len26()) Then
                            strSearchLICval = strSearchLICval.Substring(13, strSearchLICval.Length - 13)
                            If strSearchLICval <> "" Then
                                strActivationID = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt18444Len20()) Then
                            strSearchLICval = strSearchLICval.Substring(10, strSearchLICval.Length - 10)
                            If strSearchLICval <> "" Then
                                strValidFrom = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt23932Len44()) Then
                            strSearchLICval = strSearchLICval.Substring(22, strSearchLICval.Length - 22)
                            If strSearchLICval <> "" Then
                                strValidUntilDisplayName = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt12662Len42()) Then
                            strSearchLICval = strSearchLICval.Substring(21, strSearchLICval.Length - 21)
                            If strSearchLICval <> "" Then
                                strValidFromDisplayName = strSearchLICval.Trim
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt11780Len32()) Then
                            strSearchLICval = strSearchLICval.Substring(16, strSearchLICval.Length - 16)
                            If strSearchLICval <> "" Then
                                ' Every unit display name and unit count entry is appended in file
                                ' order, so repeated entries build the two lists side by side.
                                strIOUnitDisplayName.Add(strSearchLICval.Trim)
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt10974Len18()) Then
                            strSearchLICval = strSearchLICval.Substring(9, strSearchLICval.Length - 9)
                            If strSearchLICval <> "" Then
                                strIONumberOfUnits.Add(strSearchLICval.Trim)
                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt10600Len30()) Then
                            strSearchLICval = strSearchLICval.Substring(15, strSearchLICval.Length - 15)
                            If strSearchLICval <> "" Then
                                strLicenseEdition = strSearchLICval.Trim
                            End If

                        End If
                        strSearchLICval = String.Empty

                    Next

                End If


            End If

            ' Outputs are written only for the get option. strIOProductVersion and
            ' strIOTransactionID always receive empty text, because no entry is parsed into them.
            If strGetORPutOption = StringTable.DecodeAt46068Len6() Then
                strIOOriginal = strOriginal
                strIOFirstTime = strFirst
                strIOProductName = strProductName

                strIOProductVersion = strProductVersion
                strIOProductMajorVersion = strProductMajorVersion
                strIOProductMinorVersion = strProductMinorVersion
                strIOLicenseType = strLicenseType
                strIOLicenseDispName = strLicenseDispName
                strIOLicenseDesc = strLicenseDesc
                iIOEvalPeriod = iEvalPeriod
                strIOTransactionID = strTranId
                strIOCustomerName = strCustomerName
                strIOCustomerEmail = strCustomerEmail
                strIONumLicense = strNumLicense
                strIOPurchasedOn = strPurchaseDate
                strIOValidUntil = strValidUntil
                strIOActivationID = strActivationID
                strIOValidFrom = strValidFrom
                strIOValidUntilDisplayName = strValidUntilDisplayName
                strIOValidFromDisplayName = strValidFromDisplayName

                lstIOUnitDisplayName = strIOUnitDisplayName
                lstIONumberOfUnits = strIONumberOfUnits

                strIOLicenseEdition = strLicenseEdition

            ElseIf strGetORPutOption = StringTable.DecodeAt11758Len6() Or strGetORPutOption = StringTable.DecodeAt17928Len12() Then
                ' Put options act only on the file read options. With the read option that
                ' activation uses, the first put appends the source product name and an
                ' activation-ID entry built from strIOActivationID, and the second replaces
                ' strIOOriginal with strIOFirstTime. With the option that can create the file,
                ' strIOOriginal is appended instead, whichever put option was given.
                If strReadFromOption = StringTable.DecodeAt47092Len30() Then

                    If strGetORPutOption = StringTable.DecodeAt11758Len6() Then

                        'Append the install info to this file
                        slicestring = slicestring & LICENSEINFO_SEPARATOR & szSrcProductName
                        slicestring = slicestring & LICENSEINFO_SEPARATOR & StringTable.DecodeAt29702Len26() & strIOActivationID

                        'remove the code
                    ElseIf strGetORPutOption = StringTable.DecodeAt17928Len12() Then
                        ' String.Replace substitutes every occurrence. A Nothing or empty
                        ' strIOOriginal makes Replace throw, and the Catch logs the error without
                        ' rewriting the file.
                        slicestring = slicestring.Replace(strIOOriginal, strIOFirstTime)
                    End If

                ElseIf strReadFromOption = StringTable.DecodeAt12440Len32() Then
                    slicestring = slicestring & LICENSEINFO_SEPARATOR & strIOOriginal
                End If

                Dim file1 As System.IO.StreamWriter
                ' The whole decrypted text, including the change, is encrypted again and
                ' overwrites the file in one write.
                file1 = New System.IO.StreamWriter(szConfigFileName)
                file1.Write(Deentinf(0, slicestring))
                file1.Close()
            End If

            ' Exit Function leaves the Try on the normal path. The Finally block still runs, but
            ' it clears only locals, so the ByRef outputs and lists already assigned are
            ' unaffected.
            Exit Function
        Catch ex As Exception

            ' The failing option is appended to the function label in the log, which tells get
            ' failures apart from put failures.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.DecodeAt18698Len42() & strGetORPutOption)

        Finally
            strOriginal = Nothing
            strFirst = Nothing
            strProductName = Nothing
            strProductVersion = Nothing
            strProductMajorVersion = Nothing
            strProductMinorVersion = Nothing
            strLicenseType = Nothing
            strLicenseDispName = Nothing
            strLicenseDesc = Nothing
            iEvalPeriod = Nothing
            strTranId = Nothing
            strCustomerName = Nothing
            strCustomerEmail = Nothing
            strNumLicense = Nothing
            strPurchaseDate = Nothing
            strValidUntil = Nothing
            strActivationID = Nothing
            strValidFrom = Nothing
            strValidUntilDisplayName = Nothing
            strValidFromDisplayName = Nothing
            strLicenseEdition = Nothing
            strSearchLICval = Nothing
            slicestring = Nothing
            straReadFromString = Nothing
            slicestr = Nothing
            v = Nothing
            lstrFileReader = Nothing
            inputfile = Nothing

        End Try

    End Function


    '*********************************************************
    '***************Added for Modularization******************
    '*********************************************************
    Public Function GetORPutModuleLicenseInfo(ByVal strReadFromOption As String _
                                           , ByVal strGetORPutOption As String _
                                           , ByVal szConfigFileName As String _
                                           , ByVal szSrcModuleName As String _
                                           , ByVal szSrcModuleVersion As String _
                                           , ByRef strIOOriginal As String _
                                           , ByRef strIOFirstTime As String _
                                           , ByRef strIOModuleName As String _
                                           , ByRef strIOModuleVersion As String _
                                           , ByRef strIOModuleMajorVersion As String _
                                           , ByRef strIOModuleMinorVersion As String _
                                           , ByRef strIOLicenseType As String _
                                           , ByRef strIOLicenseDispName As String _
                                           , ByRef strIOLicenseDesc As String _
                                           , ByRef iIOEvalPeriod As Short _
                                           , ByRef strIOTransactionID As String _
                                           , ByRef strIOCustomerName As String _
                                           , ByRef strIOCustomerEmail As String _
                                           , ByRef strIONumLicense As String _
                                           , ByRef strIOPurchasedOn As String _
                                           , ByRef strIOValidUntil As String _
                                           , ByRef strIOActivationID As String _
                                           , ByRef strIOValidFrom As String _
                                           , ByRef strIOValidUntilDisplayName As String _
                                           , ByRef strIOValidFromDisplayName As String _
                                           , ByRef lstIOUnitDisplayName As List(Of String) _
                                           , ByRef lstIONumberOfUnits As List(Of String) _
                                           , ByRef strIOLicenseEdition As String) As Short
        ' Module counterpart of GetORPutLicenseInfo, with the same options and outputs and the
        ' same always-zero result, working only on the section of szSrcModuleName. The section is
        ' cut from the decrypted text between the module's start marker and the last end marker,
        ' then parsed like the product entries. On a put, the edited section is substituted back
        ' into the full text before the file is rewritten. A missing section makes Substring
        ' throw, so the error is logged and the outputs stay unchanged.
        Dim iRet As Integer
        Dim endv As Integer
        Dim strOriginal As String = String.Empty
        Dim strFirst As String = String.Empty
        Dim strProductName As String = String.Empty
        Dim strProductVersion As String = String.Empty
        Dim strProductMajorVersion As String = String.Empty
        Dim strProductMinorVersion As String = String.Empty
        Dim strLicenseType As String = String.Empty
        Dim strLicenseDispName As String = String.Empty
        Dim strLicenseDesc As String = String.Empty
        Dim iEvalPeriod As Short
        Dim strTranId As String = String.Empty
        Dim strCustomerName As String = String.Empty
        Dim strCustomerEmail As String = String.Empty
        Dim strNumLicense As String = String.Empty
        Dim strPurchaseDate As String = String.Empty
        Dim strValidUntil As String = String.Empty
        Dim strActivationID As String = String.Empty
        Dim strValidFrom As String = String.Empty
        Dim strValidUntilDisplayName As String = String.Empty
        Dim strValidFromDisplayName As String = String.Empty
        Dim strLicenseEdition As String = String.Empty
        Dim strSearchLICval As String = String.Empty
        Dim slicestring As String = String.Empty
        Dim slicestr As String = String.Empty
        Dim lstrFileReader As String = String.Empty
        Dim lstrFullLicenseString As String = String.Empty
        Dim slicestringDel As String = String.Empty
        Dim straReadFromString() As String
        Dim inputfile As System.IO.FileStream
        Dim v As Short

        Dim strIONumberOfUnits As New List(Of String)
        Dim strIOUnitDisplayName As New List(Of String)

        Try

            If strReadFromOption = StringTable.ReadFromStringOption() Then

                slicestr = Deentinf(1, szConfigFileName)

                'for Modularization
                iRet = slicestr.IndexOf(StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionStartSuffix()) + (StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionStartKey()).Length + 1
                endv = slicestr.LastIndexOf(StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionEndSuffix())
                slicestr = slicestr.Substring(iRet, endv - iRet)
                slicestr = slicestr.Trim("|"c)

                'split each license line into array
                straReadFromString = slicestr.Split(CChar(LICENSEINFO_SEPARATOR))

                For v = straReadFromString.GetLowerBound(0) To straReadFromString.GetUpperBound(0)
                    strSearchLICval = String.Empty
                    strSearchLICval = straReadFromString(v)
                    If Not String.IsNullOrEmpty(strSearchLICval) Then

                        If strSearchLICval.Contains(StringTable.EndMarkerA()) Or strSearchLICval.Contains(StringTable.EndMarkerB()) Or strSearchLICval.Contains(StringTable.EndMarkerC()) Or strSearchLICval.Contains(StringTable.DecodeAt25650Len44()) Or strSearchLICval.Contains(StringTable.DecodeAt46022Len38()) Or strSearchLICval.Contains(StringTable.DecodeAt41092Len42()) Then
                            'Discarding the end string of the product license information sections

                        Else
                            ' Module name and version labels differ from the product labels. The
                            ' license type, evaluation period, activation ID and valid-from labels
                            ' are shared with the product parser.
                            If strSearchLICval.Contains(StringTable.DecodeAt9118Len22()) Then
                                strProductName = strSearchLICval.Substring(StringTable.DecodeAt9118Len22().Length)

                            End If

                            If strSearchLICval.Contains(StringTable.DecodeAt8654Len38()) Then

                                strProductMajorVersion = strSearchLICval.Substring(StringTable.DecodeAt8654Len38().Length)
                            End If
                            If strSearchLICval.Contains(StringTable.DecodeAt26788Len38()) Then

                                strProductMinorVersion = strSearchLICval.Substring(StringTable.DecodeAt26788Len38().Length)

                            End If

                            If strSearchLICval.Contains(StringTable.DecodeAt30846Len24()) Then
                                strLicenseType = strSearchLICval.Substring(StringTable.DecodeAt30846Len24().Length)

                            End If

                            If strSearchLICval.Contains(StringTable.DecodeAt21308Len34()) Then
                                iEvalPeriod = CShort(strSearchLICval.Substring(StringTable.DecodeAt21308Len34().Length))

                            End If

                            If strSearchLICval.Contains(StringTable.DecodeAt29702Len26()) Then
                                strActivationID = strSearchLICval.Substring(StringTable.DecodeAt29702Len26().Length)
                            End If
                            If strSearchLICval.Contains(StringTable.DecodeAt18444Len20()) Then
                                strValidFrom = strSearchLICval.Substring(StringTable.DecodeAt18444Len20().Length)
                            End If
                        End If

                    End If
                Next

            Else


                If strReadFromOption = StringTable.DecodeAt12440Len32() Then

                    ' the file is opened in to write mode
                    ' because if the file does not exists we have to
                    ' create a new file
                    If Not System.IO.File.Exists(szConfigFileName) Then
                        inputfile = System.IO.File.OpenWrite(szConfigFileName)
                    Else
                        inputfile = System.IO.File.OpenRead(szConfigFileName)
                    End If

                ElseIf System.IO.File.Exists(szConfigFileName) Then
                    'else open the file in the read mode to read the data
                    inputfile = System.IO.File.OpenRead(szConfigFileName)
                Else
                    Exit Try
                End If

                Dim ReadFile As System.IO.StreamReader
                Dim strData As String

                ReadFile = New System.IO.StreamReader(inputfile)
                strData = ReadFile.ReadToEnd()
                lstrFileReader = strData
                ReadFile.Close()
                inputfile.Close()

                '----------------------------------------------------------------------------------------------------------------
                ' array is created and the data is filled
                ' with product information
                '----------------------------------------------------------------------------------------------------------------
                slicestring = Deentinf(1, lstrFileReader)
                ' The full decrypted text is kept so that the put step can substitute the edited
                ' section back into it.
                lstrFullLicenseString = slicestring

                'for Modularization
                iRet = slicestring.IndexOf(StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionStartSuffix()) + (StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionStartKey()).Length + 1
                endv = slicestring.LastIndexOf(StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionEndSuffix())
                slicestring = slicestring.Substring(iRet, endv - iRet)
                ' slicestringDel keeps the section body exactly as it stood in the file. It is the
                ' text searched for when the edited body is put back, so it must match the file
                ' exactly for the replacement to take effect.
                slicestringDel = slicestring.Trim("|"c) 'to delete last |
                slicestring = slicestring.Trim("|"c)

                If strGetORPutOption = StringTable.DecodeAt46068Len6() Then

                    straReadFromString = slicestring.Split(CChar(LICENSEINFO_SEPARATOR))
                    For v = straReadFromString.GetLowerBound(0) To straReadFromString.GetUpperBound(0)
                        strSearchLICval = straReadFromString(v)

                        If strSearchLICval.Contains(StringTable.EndMarkerA()) Or strSearchLICval.Contains(StringTable.EndMarkerB()) Or strSearchLICval.Contains(StringTable.EndMarkerC()) Or strSearchLICval.Contains(StringTable.DecodeAt25650Len44()) Or strSearchLICval.Contains(StringTable.DecodeAt46022Len38()) Or strSearchLICval.Contains(StringTable.DecodeAt41092Len42()) Then
                            'Discarding the end string of the product license information sections

                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt18062Len18()) Then
                            strSearchLICval = strSearchLICval.Substring(10, strSearchLICval.Length - 10)

                            If strSearchLICval <> "" And strOriginal = "" Then
                                strOriginal = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt14676Len20()) Then
                            strSearchLICval = strSearchLICval.Substring(10, strSearchLICval.Length - 10)
                            If strSearchLICval <> "" And strFirst = "" Then
                                strFirst = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt9118Len22()) Then
                            ' The offsets 11 and 19 for the module name and version labels play
                            ' the role of 12 and 20 in the product parser, and they must equal
                            ' those module labels' lengths.
                            strSearchLICval = strSearchLICval.Substring(11, strSearchLICval.Length - 11)
                            If strSearchLICval <> "" And strProductName = "" Then
                                strProductName = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt8654Len38()) Then
                            strSearchLICval = strSearchLICval.Substring(19, strSearchLICval.Length - 19)
                            If strSearchLICval <> "" Then
                                strProductMajorVersion = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt26788Len38()) Then
                            strSearchLICval = strSearchLICval.Substring(19, strSearchLICval.Length - 19)
                            If strSearchLICval <> "" Then
                                strProductMinorVersion = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt30846Len24()) Then
                            strSearchLICval = strSearchLICval.Substring(12, strSearchLICval.Length - 12)
                            If strSearchLICval <> "" Then
                                strLicenseType = strSearchLICval.Trim

                            End If

                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt17422Len32()) Then
                            strSearchLICval = strSearchLICval.Substring(16, strSearchLICval.Length - 16)
                            If strSearchLICval <> "" Then
                                strLicenseDispName = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt16848Len24()) Then
                            strSearchLICval = strSearchLICval.Substring(12, strSearchLICval.Length - 12)
                            If strSearchLICval <> "" Then
                                strLicenseDesc = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt21308Len34()) Then
                            strSearchLICval = strSearchLICval.Substring(17, strSearchLICval.Length - 17)
                            If strSearchLICval <> "" Then
                                iEvalPeriod = CShort(strSearchLICval.Trim)

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt16158Len26()) Then
                            strSearchLICval = strSearchLICval.Substring(13, strSearchLICval.Length - 13)
                            If strSearchLICval <> "" Then
                                strCustomerName = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt15654Len28()) Then
                            strSearchLICval = strSearchLICval.Substring(14, strSearchLICval.Length - 14)
                            If strSearchLICval <> "" Then
                                strCustomerEmail = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt14502Len22()) Then
                            strSearchLICval = strSearchLICval.Substring(11, strSearchLICval.Length - 11)
                            If strSearchLICval <> "" Then
                                strNumLicense = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt14016Len24()) Then
                            strSearchLICval = strSearchLICval.Substring(12, strSearchLICval.Length - 12)
                            If strSearchLICval <> "" Then
                                strPurchaseDate = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt2006Len22()) Then
                            strSearchLICval = strSearchLICval.Substring(11, strSearchLICval.Length - 11)
                            If strSearchLICval <> "" Then
                                strValidUntil = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt29702Len26()) Then
                            strSearchLICval = strSearchLICval.Substring(13, strSearchLICval.Length - 13)
                            If strSearchLICval <> "" Then
                                strActivationID = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt18444Len20()) Then
                            strSearchLICval = strSearchLICval.Substring(10, strSearchLICval.Length - 10)
                            If strSearchLICval <> "" Then
                                strValidFrom = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt23932Len44()) Then
                            strSearchLICval = strSearchLICval.Substring(22, strSearchLICval.Length - 22)
                            If strSearchLICval <> "" Then
                                strValidUntilDisplayName = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt12662Len42()) Then
                            strSearchLICval = strSearchLICval.Substring(21, strSearchLICval.Length - 21)
                            If strSearchLICval <> "" Then
                                strValidFromDisplayName = strSearchLICval.Trim

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt11780Len32()) Then
                            strSearchLICval = strSearchLICval.Substring(16, strSearchLICval.Length - 16)
                            If strSearchLICval <> "" Then
                                strIOUnitDisplayName.Add(strSearchLICval.Trim)

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt10974Len18()) Then
                            strSearchLICval = strSearchLICval.Substring(9, strSearchLICval.Length - 9)
                            If strSearchLICval <> "" Then
                                strIONumberOfUnits.Add(strSearchLICval.Trim)

                            End If
                        ElseIf strSearchLICval.Contains(StringTable.DecodeAt10600Len30()) Then
                            strSearchLICval = strSearchLICval.Substring(15, strSearchLICval.Length - 15)
                            If strSearchLICval <> "" Then
                                strLicenseEdition = strSearchLICval.Trim
                            End If

                        End If
                        strSearchLICval = String.Empty
                    Next

                End If

            End If

            If strGetORPutOption = StringTable.DecodeAt46068Len6() Then
                strIOOriginal = strOriginal
                strIOFirstTime = strFirst
                strIOModuleName = strProductName
                strIOModuleVersion = strProductVersion
                strIOModuleMajorVersion = strProductMajorVersion
                strIOModuleMinorVersion = strProductMinorVersion
                strIOLicenseType = strLicenseType
                strIOLicenseDispName = strLicenseDispName
                strIOLicenseDesc = strLicenseDesc
                iIOEvalPeriod = iEvalPeriod
                strIOTransactionID = strTranId
                strIOCustomerName = strCustomerName
                strIOCustomerEmail = strCustomerEmail
                strIONumLicense = strNumLicense
                strIOPurchasedOn = strPurchaseDate
                strIOValidUntil = strValidUntil
                strIOActivationID = strActivationID
                strIOValidFrom = strValidFrom
                strIOValidUntilDisplayName = strValidUntilDisplayName
                strIOValidFromDisplayName = strValidFromDisplayName
                lstIOUnitDisplayName = strIOUnitDisplayName
                lstIONumberOfUnits = strIONumberOfUnits
                'Save the edition details here
                strIOLicenseEdition = strLicenseEdition

            ElseIf strGetORPutOption = StringTable.DecodeAt11758Len6() Or strGetORPutOption = StringTable.DecodeAt17928Len12() Then
                If strReadFromOption = StringTable.DecodeAt47092Len30() Then

                    If strGetORPutOption = StringTable.DecodeAt11758Len6() Then

                        'Append the install info to this file
                        slicestring = slicestring & LICENSEINFO_SEPARATOR & szSrcModuleName
                        slicestring = slicestring & LICENSEINFO_SEPARATOR & StringTable.DecodeAt29702Len26() & strIOActivationID

                        'remove the code
                    ElseIf strGetORPutOption = StringTable.DecodeAt17928Len12() Then
                        slicestring = slicestring.Replace(strIOOriginal, strIOFirstTime)
                    End If

                ElseIf strReadFromOption = StringTable.DecodeAt12440Len32() Then
                    slicestring = slicestring & LICENSEINFO_SEPARATOR & strIOOriginal
                End If
                slicestring = slicestring.Trim("|"c)
                ' The edited body goes between the module's markers with one separator on each
                ' side, and the old section is found the same way from slicestringDel. Only this
                ' module's section changes; the whole text is then encrypted and written back.
                slicestring = lstrFullLicenseString.Replace( _
                        StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionStartSuffix() & LICENSEINFO_SEPARATOR & slicestringDel & LICENSEINFO_SEPARATOR & StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionEndSuffix() _
                        , StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionStartSuffix() & LICENSEINFO_SEPARATOR & slicestring _
                            & LICENSEINFO_SEPARATOR & StringTable.ModuleSectionPrefix() & szSrcModuleName & StringTable.ModuleSectionEndSuffix())
                Dim file1 As System.IO.StreamWriter
                file1 = New System.IO.StreamWriter(szConfigFileName)
                file1.Write(Deentinf(0, slicestring))
                file1.Close()
            End If

            Exit Function
        Catch ex As Exception

            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.DecodeAt26114Len54() & strGetORPutOption)

        Finally
            strOriginal = Nothing
            strFirst = Nothing
            strProductName = Nothing
            strProductVersion = Nothing
            strProductMajorVersion = Nothing
            strProductMinorVersion = Nothing
            strLicenseType = Nothing
            strLicenseDispName = Nothing
            strLicenseDesc = Nothing
            iEvalPeriod = Nothing
            strTranId = Nothing
            strCustomerName = Nothing
            strCustomerEmail = Nothing
            strNumLicense = Nothing
            strPurchaseDate = Nothing
            strValidUntil = Nothing
            strActivationID = Nothing
            strValidFrom = Nothing
            strValidUntilDisplayName = Nothing
            strValidFromDisplayName = Nothing
            strLicenseEdition = Nothing
            strSearchLICval = Nothing
            slicestring = Nothing
            straReadFromString = Nothing
            slicestr = Nothing
            v = Nothing
            lstrFileReader = Nothing
            inputfile = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Tells whether a month/day/year date, with an optional hour:minute part, has passed.
    ''' GetDateDiffValues computes future-order differences (date minus today), so a date one day
    ''' ago gives -1 days and reports True, while today gives 0 and reports False. An empty date, or
    ''' one that fails to parse and leaves the differences at 0, reports False.
    ''' </summary>
    Public Function IsValidUntilReached(ByVal strValidUntilDate As String) As Boolean
        If strValidUntilDate = "" Then
            IsValidUntilReached = False
        Else
            Dim lDateDiff As Short
            Dim lMonthDiff As Short
            Dim lYearDiff As Short
            GetDateDiffValues(strValidUntilDate, StringTable.DiffOrderFuture(), lDateDiff, lMonthDiff, lYearDiff, 0, 0)
            If lYearDiff < 0 Or lMonthDiff < 0 Or lDateDiff < 0 Then
                IsValidUntilReached = True
            Else
                IsValidUntilReached = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Tells whether a valid-from date has been reached, using past-order differences (today minus
    ''' date). A date one day ahead gives -1 days and reports False, and today gives 0 and reports
    ''' True. An empty date reports False, but a date that fails to parse leaves the differences at
    ''' 0 and so reports True.
    ''' </summary>
    Public Function IsValidFromStarted(ByVal strValidFromDate As String) As Boolean
        If strValidFromDate = "" Then
            IsValidFromStarted = False
        Else
            Dim lDateDiff As Short
            Dim lMonthDiff As Short
            Dim lYearDiff As Short
            GetDateDiffValues(strValidFromDate, StringTable.DiffOrderPast(), lDateDiff, lMonthDiff, lYearDiff, 0, 0)
            If lYearDiff < 0 Or lMonthDiff < 0 Or lDateDiff < 0 Then
                IsValidFromStarted = False
            Else
                IsValidFromStarted = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Parses a month/day/year date with an optional space-separated hour:minute part and fills the
    ''' ByRef differences from now. The month number becomes its invariant English month name, so a
    ''' month field of 3 becomes March. The parts are rejoined with the user's date and time
    ''' separators from GetLocaleInfo, and CDate parses the result under the current culture.
    ''' strTimeArray holds the date parts and strCurrentDateArray the time parts; seconds are
    ''' ignored.
    ''' </summary>
    Public Function GetDateDiffValues(ByVal strInputDate As String, ByVal strDiffOrder As String, ByRef lDateDiff As Short, Optional ByRef lMonthDiff As Short = 0, Optional ByRef lYearDiff As Short = 0, Optional ByRef lHourDiff As Integer = 0, Optional ByRef lMinuteDiff As Integer = 0) As Boolean
        Dim lDate As Date
        Dim strDateSeparator, strTimeSeparator As String
        Dim sbTimeLocaleInfo As New System.Text.StringBuilder(10)
        Dim sbDateLocaleInfo As New System.Text.StringBuilder(10)

        Dim lngSize, lngTSize As Integer
        Dim strDateArray(), strTimeArray(), strCurrentDateArray() As String

        Try
            If Not String.IsNullOrEmpty(strInputDate) Then


                lngSize = 10
                lngTSize = 10
                GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_SDATE, sbDateLocaleInfo, lngTSize)
                GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_STIME, sbTimeLocaleInfo, lngSize)
                strDateSeparator = sbDateLocaleInfo.Chars(0).ToString()
                strTimeSeparator = sbTimeLocaleInfo.Chars(0).ToString()

                strDateArray = strInputDate.Split(" "c)
                strTimeArray = strDateArray(0).Split("/"c)

                If strDateArray.GetUpperBound(0) > 0 Then
                    strCurrentDateArray = strDateArray(1).Split(":"c)
                    ' With a time part, the hour and minute follow a space, joined by the user's
                    ' time separator. Without one, only the date is parsed, so it counts as
                    ' midnight in the hour and minute differences.
                    lDate = CDate(Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(CInt(strTimeArray(0))) & strDateSeparator & strTimeArray(1) & strDateSeparator & strTimeArray(2) & StringTable.SpaceSeparator() & strCurrentDateArray(0) & strTimeSeparator & strCurrentDateArray(1))
                Else
                    lDate = CDate(Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(CInt(strTimeArray(0))) & strDateSeparator & strTimeArray(1) & strDateSeparator & strTimeArray(2))
                End If
                ' Future order measures date minus now; past order measures now minus date. Day,
                ' month and year differences compare calendar dates only, and the month difference
                ' counts month boundaries, so the last day of a month and the first of the next
                ' are one month apart. Hours and minutes use the full time, rounded by CInt. More
                ' than 32767 days overflows CShort.
                If strDiffOrder = StringTable.DiffOrderFuture() Then
                    lDateDiff = CShort(lDate.Date.Subtract(DateTime.Now.Date).TotalDays)
                    lMonthDiff = (lDate.Year - DateTime.Now.Year) * 12 + lDate.Month - DateTime.Now.Month
                    lYearDiff = lDate.Year - DateTime.Now.Year
                    lHourDiff = CInt(lDate.Subtract(DateTime.Now).TotalHours)
                    lMinuteDiff = CInt(lDate.Subtract(DateTime.Now).TotalMinutes)
                Else
                    lDateDiff = CShort(DateTime.Now.Date.Subtract(lDate.Date).TotalDays)
                    lMonthDiff = (DateTime.Now.Year - lDate.Year) * 12 + DateTime.Now.Month - lDate.Month
                    lYearDiff = DateTime.Now.Year - lDate.Year
                    lHourDiff = CInt(DateTime.Now.Subtract(lDate).TotalHours)
                    lMinuteDiff = CInt(DateTime.Now.Subtract(lDate).TotalMinutes)
                End If

                GetDateDiffValues = True
            End If
            Return GetDateDiffValues

        Catch ex As Exception
            ' Any parse or conversion error is logged. ByRef outputs not yet assigned when the
            ' error occurred keep the caller's values, which in both callers means 0.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.GetDateDiffValuesFunctionName())
            GetDateDiffValues = False
            Return GetDateDiffValues
        Finally

            GetDateDiffValues = False
            sbTimeLocaleInfo = Nothing
            sbDateLocaleInfo = Nothing
            lngSize = Nothing
            lngTSize = Nothing

            strDateSeparator = Nothing
            strTimeSeparator = Nothing
            strDateArray = Nothing
            strTimeArray = Nothing
            strCurrentDateArray = Nothing
            lDate = Nothing

        End Try


    End Function

    ''' <summary>
    ''' Returns at most iExtractLength characters starting at iStartPosition, clipped at the end of
    ''' the text. For ABC, start 2 with length 1 takes the second branch (3 is not greater than 3)
    ''' and gives C, and start 4 gives an empty string. A Nothing input throws on Length.
    ''' </summary>
    Public Function ExtractSubstring(ByVal strInputString As String, ByVal iStartPosition As Integer, ByVal iExtractLength As Integer) As String
        Dim strResult As String = String.Empty
        If strInputString.Length > iStartPosition + iExtractLength Then
            strResult = strInputString.Substring(iStartPosition, iExtractLength)
        ElseIf strInputString.Length > iStartPosition Then
            strResult = strInputString.Substring(iStartPosition)
        End If
        ExtractSubstring = strResult
    End Function

    ''' <summary>
    ''' Returns the date part of a month/day/year string, optionally followed by a time, formatted
    ''' with the current culture's long date pattern. Both branches parse only the text before the
    ''' first space, using the invariant culture, which reads the month first, so any time part is
    ''' dropped from the result. A first part without slashes is first parsed in the current
    ''' culture. Empty input, or a parse error (which is logged), returns Nothing.
    ''' </summary>
    Public Function GetDateinCurrentCultureFormat(ByVal strInputDate As String) As String
        Dim lngSize, lngTSize As Integer
        Dim sbTimeLocaleInfo As New System.Text.StringBuilder(10)

        Dim sbDateLocaleInfo As New System.Text.StringBuilder(10)
        Dim strDateSeparator, strTimeSeparator As String
        Dim strTimeArray(), strDateArray(), strCurrentDateArray() As String
        Dim lParsedDate As Date

        Dim lDate As Date
        Dim strDate As String = Nothing
        Try
            If Not String.IsNullOrEmpty(strInputDate) Then

                lngSize = 10
                lngTSize = 10
                GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_SDATE, sbDateLocaleInfo, lngTSize)
                GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_STIME, sbTimeLocaleInfo, lngSize)

                strDateSeparator = sbDateLocaleInfo.Chars(0).ToString()
                strTimeSeparator = sbTimeLocaleInfo.Chars(0).ToString()

                strDateArray = strInputDate.Split(" "c)
                strTimeArray = strDateArray(0).Split("/"c)

                If strTimeArray.Length = 1 Then
                    lParsedDate = Convert.ToDateTime(strDateArray(0), Globalization.CultureInfo.CurrentCulture)
                    strTimeArray = New String() {CStr(lParsedDate.Month), CStr(lParsedDate.Day), CStr(lParsedDate.Year)}
                End If
                If strDateArray.GetUpperBound(0) > 0 Then
                    strCurrentDateArray = strDateArray(1).Split(CChar(strTimeSeparator))
                    lDate = Convert.ToDateTime(strDateArray(0), Globalization.CultureInfo.InvariantCulture)
                    strDate = lDate.ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern)
                Else
                    lDate = Convert.ToDateTime(strDateArray(0), Globalization.CultureInfo.InvariantCulture)
                    strDate = lDate.ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern)

                End If

            End If

        Catch ex As Exception

            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.GetDateinCurrentCultureFormatFunctionName())
        End Try

        GetDateinCurrentCultureFormat = strDate

    End Function


    ''' <summary>
    ''' Formats a month/day/year string as the English month name, day and year separated by spaces,
    ''' ignoring any time part; a month field of 3 gives March followed by the day and year. Empty
    ''' input leaves the function value unassigned, so Nothing is returned. A non-numeric month or
    ''' fewer than three date parts throws to the caller.
    ''' </summary>
    Public Function GetDateToDisplay(ByVal strInputDate As String) As String
        Dim strDateArray() As String
        Dim strTimeArray() As String

        If Not String.IsNullOrEmpty(strInputDate) Then

            strDateArray = strInputDate.Split(" "c)
            strTimeArray = strDateArray(0).Split("/"c)

            GetDateToDisplay = Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(CInt(strTimeArray(0))) & StringTable.SpaceSeparator() & strTimeArray(1) & StringTable.SpaceSeparator() & strTimeArray(2)


        End If
    End Function

    ''' <summary>
    ''' Creates a DirectoryEntry for the given ADs path: with the process's default credentials when
    ''' strUserName is empty, and otherwise with the given user, password and authentication type.
    ''' An empty path returns False and leaves objDirectoryEntry as passed. Constructing the entry
    ''' does not contact the directory, so binding errors appear later when the entry is used.
    ''' Errors caught here are logged and shown in a message box.
    ''' </summary>
    Public Function OpenDirectoryEntryObject(ByVal ADsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByVal AuthenticationMode As DirectoryServices.AuthenticationTypes, ByRef objDirectoryEntry As DirectoryServices.DirectoryEntry) As Boolean
        Try
            If Not String.IsNullOrEmpty(ADsPath) Then
                If strUserName = "" Then
                    objDirectoryEntry = New DirectoryServices.DirectoryEntry(ADsPath)
                Else
                    objDirectoryEntry = New DirectoryServices.DirectoryEntry(ADsPath, strUserName, strPassword, AuthenticationMode)
                End If
                OpenDirectoryEntryObject = True
            End If
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.OpenDirectoryEntryObjectFunctionName())
            MessageBox.Show(ex.Message, gstrProductLongName & StringTable.OpenDirectoryEntryObjectTitleSuffix(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            OpenDirectoryEntryObject = False
        End Try

    End Function

    ''' <summary>
    ''' Configures a DirectorySearcher on the given entry with a scope, the properties to load and a
    ''' filter. A non-zero PageSize of 1000 makes the searcher fetch results in pages, so a search
    ''' is not cut off at the server's size limit. A Nothing PropertiesToLoad makes AddRange throw,
    ''' which is logged, shown and returned as False.
    ''' </summary>
    Public Function OpenDirectorySearcher(ByVal objDirectoryEntry As DirectoryServices.DirectoryEntry, ByVal SearchScopeMode As DirectoryServices.SearchScope, ByVal PropertiesToLoad As String(), ByVal FilterString As String, ByRef objDirectorySearcher As DirectoryServices.DirectorySearcher) As Boolean
        Try
            objDirectorySearcher = New DirectoryServices.DirectorySearcher(objDirectoryEntry)
            With objDirectorySearcher
                .SearchScope = SearchScopeMode
                .PropertiesToLoad.AddRange(PropertiesToLoad)
                .PageSize = 1000

                .Filter = FilterString

            End With
            OpenDirectorySearcher = True
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.OpenDirectorySearcherFunctionName())
            MessageBox.Show(ex.Message, gstrProductLongName & StringTable.OpenDirectorySearcherTitleSuffix(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            OpenDirectorySearcher = False
        End Try

    End Function

    Public Function IsValidMailAddress(ByVal EmailAddress As String) As Boolean
        ' Uses .NET for validating email address
        Dim myMatch As Boolean = False

        Try

            ' Regex.IsMatch tests the address against the StringTable pattern. A Nothing address
            ' throws, and the error is logged, shown in a message box and returned as False. The
            ' Finally assigns the result on every path.
            Dim strRegExPattern As String = StringTable.MailAddressPattern()
            myMatch = System.Text.RegularExpressions.Regex.IsMatch(EmailAddress, strRegExPattern)

        Catch ex As Exception

            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.IsValidMailAddressFunctionName())
            MessageBox.Show(ex.Message, gstrProductLongName & StringTable.IsValidMailAddressTitleSuffix(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            myMatch = False
        Finally
            IsValidMailAddress = myMatch
        End Try

    End Function

    Public Function IsValidMailID(ByVal EmailAddress As String) As Boolean

        ' Returns True only when every check on the trimmed address passes. Each Exit Function
        ' still runs the Finally, which returns the False held in bolResult. An address with two @
        ' signs splits into three parts and is rejected. An address with no @ leaves strArray(1)
        ' out of range, and the resulting exception is caught and returns False. Empty or Nothing
        ' input returns False.
        Dim bolResult As Boolean = False
        Dim strArray() As String = {}

        Try
            If Not String.IsNullOrEmpty(EmailAddress) Then
                EmailAddress = EmailAddress.Trim()

                If Not EmailAddress.Contains(StringTable.MailDomainSeparator()) Then
                    Exit Function
                End If

                If EmailAddress.StartsWith(StringTable.DotSeparator()) Then
                    Exit Function
                End If

                If EmailAddress.EndsWith(StringTable.DotSeparator()) Then
                    Exit Function
                End If

                If EmailAddress.Contains(StringTable.MailInvalidSequence()) Then
                    Exit Function
                End If

                If EmailAddress.StartsWith(StringTable.MailDomainSeparator()) Then
                    Exit Function
                End If

                If EmailAddress.EndsWith(StringTable.MailDomainSeparator()) Then
                    Exit Function
                End If

                strArray = EmailAddress.Split("@"c)
                If strArray.GetUpperBound(0) > 1 Then
                    Exit Function
                End If

                If Not strArray(1).Contains(StringTable.DotSeparator()) Then
                    Exit Function
                End If

                If strArray(1).StartsWith(StringTable.FieldSeparator()) Then
                    Exit Function
                End If

                If strArray(0).EndsWith(StringTable.DotSeparator()) Then
                    Exit Function
                End If
                bolResult = True
            End If
        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.IsValidMailIdFunctionName())
            bolResult = False
        Finally
            IsValidMailID = bolResult
        End Try

    End Function

    ''' <summary>
    ''' Builds a directory path from a value read from a RootDSE entry: the entry at
    ''' StringTable.DefaultRootDsePath, or the one built from ServerRootDsePrefix and ServerName,
    ''' opened with secure authentication. The first value of one property is joined after a prefix,
    ''' with the server name and a separator in between when a server is given. If opening fails or
    ''' the value is empty, the RootDSE path itself is returned. The Finally closes the entry and
    ''' sets the result on every path.
    ''' </summary>
    Private Function GetDefContext(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String) As String
        Dim rootEntry As DirectoryServices.DirectoryEntry

        Dim strDefContext As String = String.Empty
        Dim strDefContextPath As String = String.Empty

        rootEntry = Nothing
        Try
            If String.IsNullOrEmpty(ServerName) Then
                strDefContextPath = StringTable.DefaultRootDsePath()
            Else
                strDefContextPath = StringTable.ServerRootDsePrefix() & ServerName & StringTable.DecodeAt35150Len16()
            End If

            If OpenDirectoryEntryObject(strDefContextPath, UserName, Password, DirectoryServices.AuthenticationTypes.Secure, rootEntry) = True Then
                ' Properties(...)(0) throws when the property has no value. The Catch then logs
                ' and shows the error, and the result stays the RootDSE path.
                strDefContext = rootEntry.Properties(StringTable.DecodeAt44712Len40())(0).ToString
                If Not String.IsNullOrEmpty(strDefContext) Then
                    If String.IsNullOrEmpty(ServerName) Then
                        strDefContextPath = StringTable.DecodeAt26168Len14() & strDefContext
                    Else
                        strDefContextPath = StringTable.DecodeAt26168Len14() & ServerName & StringTable.DecodeAt26178Len2() & strDefContext

                    End If
                    ' The entry is closed and cleared here, so the Finally finds Nothing and does
                    ' not close it a second time.
                    rootEntry.Close()
                    rootEntry = Nothing
                End If

            End If

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.GetDefContextFunctionName())
            MessageBox.Show(ex.Message, gstrProductLongName & StringTable.GetDefContextTitleSuffix(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Finally
            If Not rootEntry Is Nothing Then
                rootEntry.Close()
                rootEntry = Nothing
            End If
            GetDefContext = strDefContextPath
        End Try
    End Function
    Public Function GetDefalutNamingContext(ByVal ServerName As String) As String
        On Error Resume Next
        ' On Error Resume Next guards the call, and the empty user name makes
        ' OpenDirectoryEntryObject use the process's default credentials.
        Return GetDefContext(ServerName, String.Empty, String.Empty)
    End Function
    Public Function GetLDAPFilterString(ByVal RecipientObjectClassName As String) As String
        Dim objSearchString As String = String.Empty
        Try


            ' Each comparison ignores case. Any other class name, including Nothing, gets the
            ' default filter, since String.Compare orders Nothing before every string instead of
            ' throwing.
            If String.Compare(RecipientObjectClassName, StringTable.RecipientClassA(), True) = 0 Then
                objSearchString = StringTable.RecipientFilterA()
            ElseIf String.Compare(RecipientObjectClassName, StringTable.RecipientClassB(), True) = 0 Then
                objSearchString = StringTable.RecipientFilterB()
            ElseIf String.Compare(RecipientObjectClassName, StringTable.RecipientClassC(), True) = 0 Then
                objSearchString = StringTable.RecipientFilterC()
            ElseIf String.Compare(RecipientObjectClassName, StringTable.RecipientClassD(), True) = 0 Then
                objSearchString = StringTable.RecipientFilterD()
            ElseIf String.Compare(RecipientObjectClassName, StringTable.RecipientClassE(), True) = 0 Then
                objSearchString = StringTable.RecipientFilterE()

            Else
                objSearchString = StringTable.RecipientFilterDefault()
            End If

            GetLDAPFilterString = objSearchString

        Catch ex As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LogModuleName(), StringTable.GetLDAPFilterStringFunctionName())
            MessageBox.Show(ex.Message, gstrProductLongName & StringTable.GetLDAPFilterStringTitleSuffix(), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            GetLDAPFilterString = String.Empty
        End Try


    End Function
    Public Sub MakeNormal(ByVal inputtext As String, ByVal item As System.Windows.Forms.RichTextBox)
        With item
            ' Moving the selection to the end before and after the insert makes consecutive
            ' MakeNormal and MakeBold calls build the text in call order. This call inserts
            ' regular 10-point black text; MakeBold does the same in bold, so the two can be
            ' interleaved.
            .SelectionStart = Len(.Text)
            .SelectionFont = New Font(StringTable.RichTextFontName(), 10, FontStyle.Regular) ' normal
            .SelectionColor = System.Drawing.Color.Black
            .SelectedText = inputtext
            .SelectionStart = Len(.Text)
        End With
    End Sub
    Public Sub MakeBold(ByVal inputtext As String, ByVal item As System.Windows.Forms.RichTextBox)
        With item
            .SelectionStart = Len(.Text)
            .SelectionFont = New Font(StringTable.RichTextFontName(), 10, FontStyle.Bold)
            .SelectionColor = System.Drawing.Color.Black
            .SelectedText = inputtext
            .SelectionStart = Len(.Text)
        End With
    End Sub
    ''' <summary>
    ''' Appends one record when a non-blank path is given, first letting InitializeLogFile write a
    ''' header if the file is new. Two Print calls write the date and then a space and the time with
    ''' no line break. PrintLine then adds three spaces, the module, the function, the error number
    ''' and the message, and ends the line. Any error jumps to Exit_Handler, which closes the file,
    ''' so logging never raises an error to its callers.
    ''' </summary>
    Public Sub WriteToLogFile(ByVal strLogFilePathName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String)


        Dim iFileIndex As Short

        On Error GoTo Err_Handler

        If Not ISEmpty(strLogFilePathName) Then
            Call InitializeLogFile(strLogFilePathName)

            iFileIndex = CType(FreeFile(), Short)
            FileOpen(iFileIndex, strLogFilePathName, OpenMode.Append)

            Print(iFileIndex, Format(Month(Now), StringTable.TwoDigitFormat()) & StringTable.FieldSeparator() & Format(DateAndTime.Day(Now), StringTable.TwoDigitFormat()) & StringTable.FieldSeparator() & Format(Year(Now), StringTable.YearFormat()))
            Print(iFileIndex, StringTable.SpaceSeparator() & Format(Hour(Now), StringTable.TwoDigitFormat()) & StringTable.TimeSeparator() & Format(Minute(Now), StringTable.TwoDigitFormat()) & StringTable.TimeSeparator() & Format(Second(Now), StringTable.TwoDigitFormat()))
            PrintLine(iFileIndex, Space(3) & strModuleName & StringTable.FieldSeparator() & strFunctionName & StringTable.LogColumnSeparator() & CStr(lngErrorNumber) & StringTable.LogColumnSeparator() & strErrorMessage)

        End If

Exit_Handler:

        ' FreeFile returns numbers starting at 1, so a non-zero iFileIndex shows that a file
        ' number was obtained. Before that it is still 0 and nothing is closed.
        If iFileIndex Then
            FileClose(iFileIndex)
        End If

        Exit Sub

Err_Handler:
        Resume Exit_Handler


    End Sub

    Public Sub InitializeLogFile(ByRef strLogFilePathName As String)

        On Error Resume Next

        Dim iFileIndex As Short
        Dim bFileExists As Boolean

        iFileIndex = CType(FreeFile(), Short)

        bFileExists = (Len(Dir(strLogFilePathName)) = 0)

        FileOpen(iFileIndex, strLogFilePathName, OpenMode.Append)

        If bFileExists Then
            PrintLine(iFileIndex, Space(24) & gstrProductLongName & Space(1) & StringTable.LogHeaderVersionLabel() & gstrProductVersion & Space(1))
            PrintLine(iFileIndex, StringTable.LogHeaderRule())
            PrintLine(iFileIndex, gstrCopyright)
            PrintLine(iFileIndex, StringTable.LogHeaderRule())
            PrintLine(iFileIndex, StringTable.LogHeaderUserLabel() & Environ(StringTable.UserNameVariable()))
            PrintLine(iFileIndex, StringTable.LogHeaderOsLabel() & My.Computer.Info.OSFullName)
            PrintLine(iFileIndex, StringTable.LogHeaderRule())
            PrintLine(iFileIndex)
        End If

        FileClose(iFileIndex)

    End Sub

    Public Function ISEmpty(ByVal strName As String) As Boolean
        ' Trim turns Nothing into an empty string, so Nothing, empty and all-space strings all
        ' count as empty.
        If Trim(strName) = "" Then
            ISEmpty = True
        Else
            ISEmpty = False
        End If

    End Function


    Private Structure BrowseInfo
        Dim hWndOwner As Integer
        Dim pIDLRoot As Integer
        Dim pszDisplayName As Integer
        Dim lpszTitle As Integer
        Dim ulFlags As Integer
        Dim lpfnCallback As Integer
        Dim lParam As Integer
        Dim iImage As Integer
    End Structure

End Module
End Namespace
