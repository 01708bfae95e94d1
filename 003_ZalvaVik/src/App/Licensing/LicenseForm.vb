' Shows either the product license text read from a file or a sample license key image, in a
' window localized through a resource manager. The language-code constructor picks Japanese or
' default resources, builds the title and Close caption, and stores the code. The Load handler
' then uses gstrShowOption and that code to choose the content and size the window. Load and
' file-read failures go to the product log file instead of being raised.
Namespace App.Licensing
Partial Friend Class LicenseForm

    ''' <summary>
    ''' The caller sets this before the form loads. A value matching LoadText155 shows the sample
    ''' key image instead of the license file.
    ''' </summary>
    Public gstrShowOption As String

    ''' <summary>
    ''' Stays Nothing when only the parameterless constructor runs, so SetControlText then keeps the
    ''' designer caption.
    ''' </summary>
    Private _lcHCHelpFile As System.Resources.ResourceManager = Nothing
    Private intLanguageCode As Int16

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Sub New(ByVal LanguageCode As Int16)
        Me.New()

        ' Code 1041 selects the Japanese resource set. That title puts the product name first,
        ' while the default title puts the localized text first.
        If LanguageCode = 1041 Then
            _lcHCHelpFile = New System.Resources.ResourceManager(StringTable.LoadResourceNameJapanese(), System.Reflection.Assembly.GetExecutingAssembly())
            Me.Text = LicenseManager.gstrProductShortName & StringTable.LoadTitleSeparator() & _lcHCHelpFile.GetString(StringTable.LoadText005())
        Else
            _lcHCHelpFile = New System.Resources.ResourceManager(StringTable.LoadResourceNameDefault(), System.Reflection.Assembly.GetExecutingAssembly())
            Me.Text = _lcHCHelpFile.GetString(StringTable.LoadText005()) & StringTable.LoadTitleSeparator() & LicenseManager.gstrProductShortName
        End If

        ' Kept for the Load handler, which repeats the same 1041 check.
        intLanguageCode = LanguageCode

        SetControlText()
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub

    Private Sub LicenseForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim g As System.Drawing.Graphics = Me.CreateGraphics()
        Dim intWidth, intHeight As Integer

        Try
            g = Me.CreateGraphics()
            tbLicense.Visible = True
            imgSampleLicenseKey.Visible = False
            imgSampleLicenseKey_jp.Visible = False

            If gstrShowOption = StringTable.LoadText155() Then
                ' The fixed sizes shrink as screen DPI rises. At 96 DPI the height is
                ' CInt(23050/96) = 240 and the width is CInt(39100/96) = 407 pixels.
                intHeight = CInt(23050.0! / g.DpiY)
                intWidth = CInt(39100.0! / g.DpiX)
                Me.Height = intHeight
                Me.Width = intWidth
                tbLicense.Visible = False

                If intLanguageCode = 1041 Then
                    Me.Text = _lcHCHelpFile.GetString(StringTable.LoadText009())
                    Me.Height = intHeight + 20
                    Me.Width = 500
                    imgSampleLicenseKey_jp.Visible = True
                    imgSampleLicenseKey_jp.Left = tbLicense.Left
                    imgSampleLicenseKey_jp.Width = 487
                    imgSampleLicenseKey_jp.Top = tbLicense.Top
                    imgSampleLicenseKey_jp.Height = 222
                Else
                    ' Reads the client area after the resize above, so the image fills it less a
                    ' 5-pixel margin.
                    intWidth = Me.ClientRectangle.Width - 5
                    intHeight = Me.ClientRectangle.Height - 5
                    Me.Text = StringTable.LoadText194()
                    imgSampleLicenseKey.Visible = True
                    imgSampleLicenseKey.Left = tbLicense.Left
                    imgSampleLicenseKey.Width = intWidth
                    imgSampleLicenseKey.Top = tbLicense.Top
                    imgSampleLicenseKey.Height = intHeight
                End If
            Else
                LoadLicenseFile(LicenseManager.gstrLicenseFileName)
            End If
        Catch ex As Exception
            ' Failures are logged rather than shown, and the form stays open with whatever was set
            ' before the error.
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText195(), StringTable.LoadText196())
            g = Nothing
            intWidth = 0
            intHeight = 0
        End Try

    End Sub

    ''' <summary>
    ''' Clears the box first. If the file does not exist the box stays empty and editable, and only
    ''' a successful full read makes it read-only.
    ''' </summary>
    Public Sub LoadLicenseFile(ByVal strFileName As String)
        Dim strContent As String

        Try
            tbLicense.ReadOnly = False
            tbLicense.Text = String.Empty

            If Not System.IO.File.Exists(strFileName) Then
                Return
            End If

            Dim sr As System.IO.StreamReader
            Dim fs As System.IO.FileStream = System.IO.File.OpenRead(strFileName)
            sr = New System.IO.StreamReader(fs)
            strContent = sr.ReadToEnd()
            tbLicense.Text = strContent
            sr.Close()
            fs.Close()
            tbLicense.ReadOnly = True
        Catch ex As Exception
            ' Read errors are only logged, so the box keeps whatever state it had when the error
            ' occurred.
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText138(), StringTable.LoadText193())
        Finally
            strContent = Nothing
        End Try

    End Sub

    Private Sub SetControlText()

        Try
            If Not _lcHCHelpFile Is Nothing Then
                cmdClose.Text = _lcHCHelpFile.GetString(StringTable.LoadText040())
            End If
        Catch ex As Exception
            ' Unlike the other methods, a caption error is shown to the user in a message box
            ' titled with the product's long name.
            MsgBox(ex.Message & StringTable.DecodeAt41986Len10(), MsgBoxStyle.Exclamation, LicenseManager.gstrProductLongName)
        End Try

    End Sub

End Class
End Namespace
