' Shows a text file's contents in a read-only style text box, with captions taken from an embedded
' resource set chosen by language code. The constructor picks the resource manager and sets
' captions; then ApplyLocalizedText or LoadProductInfo must set mstrLicenseViewerCaption, the file
' path, before first activation. If neither runs, the path stays Nothing and the missing-file
' message appears. On first activation LoadFile reads the file into txtContent. A missing file or
' any error shows a message and sets DialogResult to OK.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System.IO
Imports App.Licensing
Namespace ZalvaVik.Dialogs
Public Class LicenseViewerDialog

  Dim mRegResMan As System.Resources.ResourceManager = Nothing
  Dim mLncLanguageCode As Short
  Private mstrLicenseViewerCaption As String

  ''' <summary>
  ''' Any code other than 1041 falls back to the English resource set.
  ''' </summary>
  Public Sub New(ByVal LanguageCode As Short)
    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    mLncLanguageCode = LanguageCode
    ' populate the resource stream with language ##
    If LanguageCode = 1041 Then ' JP
      mRegResMan = New System.Resources.ResourceManager("ZalvaVik.LicenseInfo_jp", System.Reflection.Assembly.GetExecutingAssembly())
    Else
      mRegResMan = New System.Resources.ResourceManager("ZalvaVik.LicenseInfo_en", System.Reflection.Assembly.GetExecutingAssembly())
    End If

    ' Add any initialization after the InitializeComponent() call
    setControls()
  End Sub

  Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
    ' A Static local keeps its value across calls for this instance, so the file is read on the
    ' first activation only, not each time the dialog regains focus.
    Static bAlreadyLoaded As Boolean = False

    Try
      Refresh()
      Me.Select()

      If Not bAlreadyLoaded Then
        bAlreadyLoaded = True

        ' load the file
        LoadFile(mstrLicenseViewerCaption)

      End If
    Catch ex As Exception
      ' Failures are logged and reported, and DialogResult is set so the caller sees OK rather
      ' than a hung dialog.
      LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, "LicenseViewerDialog", StringTable.DecodeAt35552Len44())
      MessageBox.Show(StringTable.DecodeAt34424Len78() & mstrLicenseViewerCaption & StringTable.DecodeAt32640Len4() & Environment.NewLine & Environment.NewLine & StringTable.DecodeAt32412Len112() & Environment.NewLine & ex.Message, LicenseManager.gstrProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Me.DialogResult = DialogResult.OK
    Finally
      MyBase.OnActivated(e)
    End Try
  End Sub

  ''' <summary>
  ''' This and LoadProductInfo both assign the path; whichever runs last decides which file is
  ''' shown.
  ''' </summary>
  Friend Sub ApplyLocalizedText()
    Me.Text = mRegResMan.GetString("LicenseViewerDialog_vb")
    txtContent.BackColor = Color.White
    If mLncLanguageCode = 1041 Then ' JP
      mstrLicenseViewerCaption = IO.Path.Combine(Application.StartupPath, StringTable.DecodeAt29884Len28())
    Else
      mstrLicenseViewerCaption = IO.Path.Combine(Application.StartupPath, StringTable.DecodeAt2160Len22())
    End If
  End Sub

  Friend Sub LoadProductInfo()
    Dim strProductLongName As String = ""
    Dim strCaption = LicenseManager.gstrProductShortName
    Dim str1 As String = ""
    Dim str2 As String = ""
    Dim str3 As String = ""
    Dim str4 As String = ""
    Dim int1 As Integer = 0
    Dim str5 As String = ""
    Dim str6 As String = ""

    ' The short name goes in as the first argument, and only the seventh, the long product name,
    ' is used afterward.
    LicenseManager.GetProductCommonInfo(strCaption, str1, str2, str3, str4, int1, strProductLongName, str5, str6)

    Me.Text = strProductLongName + StringTable.DecodeAt20Len4() + LicenseManager.gstrProductVersion + StringTable.DecodeAt29312Len14()
    mstrLicenseViewerCaption = IO.Path.Combine(Application.StartupPath, StringTable.DecodeAt28918Len20())
  End Sub

  Private Sub LoadFile(ByVal targetFile As String)
    Dim StrText As String

    If Not System.IO.File.Exists(targetFile) Then
      Dim strCaption As String = ""
      Dim strProductLongName = LicenseManager.gstrProductShortName
      Dim str1 As String = ""
      Dim str2 As String = ""
      Dim str3 As String = ""
      Dim str4 As String = ""
      Dim int1 As Integer = 0
      Dim str5 As String = ""
      Dim str6 As String = ""

      ' This uses the same argument order as LoadProductInfo, so strCaption ends up holding the
      ' long product name, which is used as the message box title.
      LicenseManager.GetProductCommonInfo(strProductLongName, str1, str2, str3, str4, int1, strCaption, str5, str6)

      MessageBox.Show(StringTable.DecodeAt28498Len100() + targetFile + StringTable.DecodeAt26508Len82(), strCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Me.DialogResult = DialogResult.OK
      Exit Sub
    End If

    ' The whole file is read at once, and the caret is moved to the start so the top of the text
    ' is visible.
    Dim outputFile As System.IO.FileStream = System.IO.File.OpenRead(targetFile)

    Dim streamReader As StreamReader = New StreamReader(outputFile)
    StrText = streamReader.ReadToEnd()

    txtContent.Text = StrText
    txtContent.SelectionStart = 0

    streamReader.Close()
    outputFile.Close()
  End Sub

  Private Sub setControls()
    Try
      ' Captions are only replaced when a resource manager exists; otherwise the designer's text
      ' stays.
      If Not mRegResMan Is Nothing Then
        ' update form caption
        Me.Text = mRegResMan.GetString("LicenseViewerDialog_vb")

        ' update other control caption

        cmdClose.Text = mRegResMan.GetString("LicenseViewerDialog_vb_cmdClose")

      End If

    Catch ex As Exception
      MsgBox(ex.Message + StringTable.DecodeAt41986Len10(), MsgBoxStyle.Exclamation, LicenseManager.gstrProductLongName)

    End Try

  End Sub

End Class
End Namespace
