' Collects an SMTP server, a sender and recipients, fills a formatted body with license details,
' and sends the message through System.Net.Mail. Callers set the properties before the form is
' first activated. The Activated handler copies those fields into the controls once, guarded by
' fblnInitialized. On send, VerifyInput checks that three boxes are filled. ResolveFromAddress and
' ResolveToAddresses then turn the entries into addresses, either taken as typed or looked up
' through ActiveDirectory, and SendMail builds and sends the message. On success the server and
' sender used are written back to the fields and the dialog closes with OK.
Imports System.Net.Mail
Imports ZalvaVik

Namespace App.Licensing
''' <summary>
''' Stores caller-supplied details in private fields. The properties below only store or return
''' them, and the controls read them once, on first activation.
''' </summary>
Friend Class SendMailForm
    Private Const fstrModuleName As String = "E_MailWindow"
    Private Shared fstrSharedName As String
    ''' <summary>
    ''' Set on the first Activated event so the body and fields are filled only once. Later
    ''' activations, such as the form regaining focus, leave the user's edits in place.
    ''' </summary>
    Private fblnInitialized As Boolean
    Private fstrLongName As String
    Private fstrShortName As String
    Private fstrShortVersion As String
    Private fstrErrorLogFileName As String
    ''' <summary>
    ''' Shown in the server box on first activation. After a successful send, btnSend_Click replaces
    ''' it with the server actually used.
    ''' </summary>
    Private fstrSVR_Name As String
    ''' <summary>
    ''' Prefills the From box when not empty. After a successful send it holds the resolved sender
    ''' address rather than the typed text.
    ''' </summary>
    Private fstrFromAddress As String
    Private fstrToAddress As String
    Private fstrBodyText As String
    Private fstrSerialNumber As String
    Private fstrPurchaseDate As String
    Private fstrUserName As String
    Private fstrUserEMailAddress As String
    Private fstrUserPhoneNumber As String
    Private fstrCompName As String
    Private fstrLicenseType As String
    Private fstrFullComputerName As String
    ''' <summary>
    ''' Both branches of the language-code constructor create this. The parameterless constructor
    ''' leaves it Nothing.
    ''' </summary>
    Private rm As System.Resources.ResourceManager = Nothing
    ''' <summary>
    ''' Only the language-code constructor sets this, and it creates rm first. So whenever CodeLang
    ''' is 1041, rm is set. Only the value 1041 is tested, and it selects strings read through rm;
    ''' every other value uses StringTable text directly.
    ''' </summary>
    Private CodeLang As Short

    Public WriteOnly Property ProductLongName() As String
        Set(ByVal value As String)
            fstrLongName = value
        End Set
    End Property

    ' Name of short product name
    ' used as a tooltips title
    Public WriteOnly Property ProductShortName() As String
        Set(ByVal value As String)
            ' VerifyInput uses this as the title of its balloon tips.
            fstrShortName = value
        End Set
    End Property

    Public WriteOnly Property ProductShortVersion() As String
        Set(ByVal value As String)
            fstrShortVersion = value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal value As String)
            fstrErrorLogFileName = value
        End Set
    End Property

    ''' <summary>
    ''' After the dialog returns OK, this reads back the server that the send used, because
    ''' btnSend_Click overwrites fstrSVR_Name on success.
    ''' </summary>
    Public Property SMTPServerName() As String
        Get
            SMTPServerName = fstrSVR_Name
        End Get
        Set(ByVal value As String)
            fstrSVR_Name = value
        End Set
    End Property
    Public Property FromAddress() As String
        Get
            FromAddress = fstrFromAddress
        End Get
        Set(ByVal value As String)
            fstrFromAddress = value
        End Set
    End Property
    Public Property ToAddress() As String
        Get
            ToAddress = fstrToAddress
        End Get
        Set(ByVal value As String)
            fstrToAddress = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by the serial number field, which Activated writes under the serial number heading of
    ''' the body.
    ''' </summary>
    Public Property Transaction() As String
        Get
            Transaction = fstrSerialNumber
        End Get
        Set(ByVal value As String)
            fstrSerialNumber = value
        End Set
    End Property
    Public Property PurchaseDate() As String
        Get
            PurchaseDate = fstrPurchaseDate
        End Get
        Set(ByVal value As String)
            fstrPurchaseDate = value
        End Set
    End Property
    Public Property ContactName() As String
        Get
            ContactName = fstrUserName
        End Get
        Set(ByVal value As String)
            fstrUserName = value
        End Set
    End Property
    Public Property Email() As String
        Get
            Email = fstrUserEMailAddress
        End Get
        Set(ByVal value As String)
            fstrUserEMailAddress = value
        End Set
    End Property
    Public Property PhoneNumber() As String
        Get
            PhoneNumber = fstrUserPhoneNumber
        End Get
        Set(ByVal value As String)
            fstrUserPhoneNumber = value
        End Set
    End Property
    Public Property UserCompanyName() As String
        Get
            UserCompanyName = fstrCompName
        End Get
        Set(ByVal value As String)
            fstrCompName = value
        End Set
    End Property
    ''' <summary>
    ''' Optional. When left empty, Activated leaves both the license type heading and its value out
    ''' of the body.
    ''' </summary>
    Public Property LicenseType() As String
        Get
            LicenseType = fstrLicenseType
        End Get
        Set(ByVal value As String)
            fstrLicenseType = value
        End Set
    End Property
    ''' <summary>
    ''' Only stores and returns fstrBodyText. Activated builds the body box from the other fields,
    ''' not from this value.
    ''' </summary>
    Public Property BodyText() As String
        Get
            BodyText = fstrBodyText
        End Get
        Set(ByVal value As String)
            fstrBodyText = value
        End Set
    End Property
    Public Property FullComputerName() As String
        Get
            FullComputerName = fstrFullComputerName
        End Get
        Set(ByVal value As String)
            fstrFullComputerName = value
        End Set
    End Property
    ''' <summary>
    ''' Checks the server, From and To boxes in that order and stops at the first empty one. It
    ''' shows a balloon tip on that control and returns False. Whitespace-only text counts as empty
    ''' because of the trims.
    ''' </summary>
    Private Function VerifyInput() As Boolean
        If Trim(txtSMTPServerName.Text) = "" Then
            If CodeLang = 1041 Then
                If rm IsNot Nothing Then
                    ShowBalloonTip(rm.GetString(StringTable.LoadText352()), txtSMTPServerName, fstrShortName, ToolTipIcon.Info)
                    ShowBalloonTip(rm.GetString(StringTable.LoadText352()), txtSMTPServerName, fstrShortName, ToolTipIcon.Info)
                    Return False
                End If
            Else
                ShowBalloonTip(StringTable.LoadText353(), txtSMTPServerName, fstrShortName, ToolTipIcon.Info)
                ShowBalloonTip(StringTable.LoadText353(), txtSMTPServerName, fstrShortName, ToolTipIcon.Info)
                Return False
            End If
        ElseIf txtFromAddress.Text.Trim() = "" Then
            If CodeLang = 1041 Then
                If rm IsNot Nothing Then
                    ShowBalloonTip(rm.GetString(StringTable.LoadText354()), txtFromAddress, fstrShortName, ToolTipIcon.Info)
                    ShowBalloonTip(rm.GetString(StringTable.LoadText354()), txtFromAddress, fstrShortName, ToolTipIcon.Info)
                    Return False
                End If
            Else
                ShowBalloonTip(StringTable.LoadText348(), txtFromAddress, fstrShortName, ToolTipIcon.Info)
                ShowBalloonTip(StringTable.LoadText348(), txtFromAddress, fstrShortName, ToolTipIcon.Info)
                Return False
            End If
        ElseIf txtToAddress.Text.Trim() = "" Then
            If CodeLang = 1041 Then
                If rm IsNot Nothing Then
                    ShowBalloonTip(rm.GetString(StringTable.LoadText355()), txtToAddress, fstrShortName, ToolTipIcon.Info)
                    ShowBalloonTip(rm.GetString(StringTable.LoadText355()), txtToAddress, fstrShortName, ToolTipIcon.Info)
                    Return False
                End If
            Else
                ShowBalloonTip(StringTable.LoadText342(), txtToAddress, fstrShortName, ToolTipIcon.Info)
                ShowBalloonTip(StringTable.LoadText342(), txtToAddress, fstrShortName, ToolTipIcon.Info)
                Return False
            End If
        End If
        ' Reached when all three boxes hold text. Whether that text is a usable address is decided
        ' later by the resolve functions.
        Return True
    End Function
    ''' <summary>
    ''' Runs the send in order: check input, resolve sender, resolve recipients, check names, send.
    ''' Any step that fails leaves the form open with its own message shown.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSend.Click
        Dim sarrBody() As String = {}
        Dim strEmailBody As String
        Dim objADUser As ActiveDirectory
        Dim blnCanSendMail As Boolean = False
        Dim strFailedRecipients As String = ""
        Dim strSenderPhoneNumber As String
        Dim strSenderSMTPServerName As String
        Dim strSenderEmailAddress As String
        Dim strTargetEmailAddress As String
        Dim strEmailSubject As String
        strSenderPhoneNumber = String.Empty
        strSenderSMTPServerName = String.Empty
        strSenderEmailAddress = String.Empty
        strTargetEmailAddress = String.Empty
        strEmailSubject = String.Empty
        Try
            'Verify Input
            If Not VerifyInput() Then
                Return
            End If
            ' Despite its name, strSenderPhoneNumber holds the trimmed server box text. It is
            ' passed as the server to SendMail and stored in fstrSVR_Name on success.
            strSenderPhoneNumber = txtSMTPServerName.Text.Trim()
            ' A False result only blanks the sender. The emptiness check below then skips the
            ' send, and ResolveFromAddress has already shown its message.
            If Not ResolveFromAddress(txtFromAddress, strSenderEmailAddress) Then
                strSenderEmailAddress = String.Empty
            End If
            ' On success the recipients come back as one joined string. On False it is blanked,
            ' which likewise stops the send below.
            If Not ResolveToAddresses(txtToAddress, strTargetEmailAddress) Then
                strTargetEmailAddress = String.Empty
            End If
            strEmailSubject = txtEmailSubject.Text.Trim()
            strEmailBody = txtEmailBodyText.Text.Trim()
            objADUser = New ActiveDirectory
            ' Nothing is sent unless GetDisplayNames on the To box returns True and the server,
            ' sender and recipient strings are all non-empty. Otherwise the handler ends with the
            ' form still open.
            If objADUser.GetDisplayNames(txtToAddress, CodeLang) _
               AndAlso Not String.IsNullOrEmpty(strSenderPhoneNumber) _
               AndAlso Not String.IsNullOrEmpty(strSenderEmailAddress) And Not String.IsNullOrEmpty(strTargetEmailAddress) Then
                ' The raw From box text goes in as the sender display name. The server text is
                ' passed as strServer, and the optional error-text argument is left out.
                If SendMail(strSenderEmailAddress, strTargetEmailAddress, strEmailSubject, strEmailBody, strSenderPhoneNumber, , txtFromAddress.Text) Then
                    fstrSVR_Name = strSenderPhoneNumber
                    fstrFromAddress = strSenderEmailAddress
                    ' Setting DialogResult before Close lets a caller that used ShowDialog see OK
                    ' and then read SMTPServerName and FromAddress.
                    DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    If Not String.IsNullOrEmpty(strFailedRecipients) Then
                        MessageBox.Show(strFailedRecipients, StringTable.LoadText341())
                    End If
                End If
            End If
        Catch ex As Exception
            ' An unexpected exception is logged and shown, and the form stays open.
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText316(), StringTable.LoadText350())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.LoadText351(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            objADUser = Nothing
        End Try
    End Sub

    ' Is called to verify the user data
    ' If anything is wrong in the input
    ' Return false
    Private Function ResolveFromAddress(ByVal txtHost As TextBox, ByRef output As String) As Boolean
        ' Produces a single sender address through output and returns True only when output ends
        ' up non-empty. Typed text containing the AddressMarker text is taken as is; any other
        ' text goes to an ActiveDirectory lookup.
        Dim retVal As Boolean = False
        Try
            If Not String.IsNullOrEmpty(txtHost.Text.Trim()) Then

                ' LoadText344 is the same text that ResolveToAddresses places between recipients.
                ' A From entry containing it would name more than one sender, so output is blanked
                ' and rejected below.
                If txtHost.Text.Contains(StringTable.LoadText344()) Then
                    output = String.Empty
                ElseIf txtHost.Text.Contains(StringTable.AddressMarker()) Then
                    output = txtHost.Text.Trim()
                Else
                    Dim objADUser As New ActiveDirectory
                    ' The lookup writes its result straight into the ByRef output, and
                    ' IsValidMailAddress then checks it like a typed address.
                    objADUser.GetEMailAddressForADObjects(txtHost.Text.Trim(), output)
                End If

                ' An address that fails the check is blanked, so the "could not resolve" message
                ' below covers both failed lookups and malformed text.
                If Not LicenseManager.IsValidMailAddress(output) Then
                    output = String.Empty
                End If

                ' Success is assumed first and then withdrawn if output ended up empty.
                retVal = True

                If String.IsNullOrEmpty(output) Then
                    MessageBox.Show(StringTable.LoadText347(), StringTable.LoadText341(), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    retVal = False
                End If
            Else
                MessageBox.Show(StringTable.LoadText348(), StringTable.LoadText341(), MessageBoxButtons.OK, MessageBoxIcon.Information)
                retVal = False 'From address must be provided to continue
            End If
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText316(), StringTable.LoadText349())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.LoadText346(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            retVal = False
        Finally
            ' Assigning the result in Finally returns False when an exception was caught, because
            ' retVal is still False or was reset there.
            ResolveFromAddress = retVal
        End Try
    End Function

    ' Is called to verify the user data
    ' If anything is wrong in the input
    ' Return false and put the apropriate tooltip
    Private Function ResolveToAddresses(ByVal txtTo As RichTextBox, ByRef output As String) As Boolean
        ' Splits the To box on ';' and resolves each piece to an address, either as typed or
        ' through ActiveDirectory. It then joins the pieces with the LoadText344 text into output.
        ' It returns False when the box is empty or any piece fails.
        Dim retVal As Boolean = False
        Dim i As Integer
        Dim objADUser As ActiveDirectory
        Dim sarrAddresses() As String = {}
        Try
            If Not String.IsNullOrEmpty(txtTo.Text.Trim()) Then
                ' An empty piece is set to empty and later triggers the balloon. For example,
                ' "a@x;" splits into {"a@x", ""}, so the second element fails and the result is
                ' False even though "a@x" is valid.
                sarrAddresses = txtTo.Text.Split(";"c)
                For i = 0 To sarrAddresses.GetUpperBound(0)
                    If Not String.IsNullOrEmpty(sarrAddresses(i)) Then
                        If sarrAddresses(i).Contains(StringTable.AddressMarker()) Then
                            output = sarrAddresses(i).Trim()
                        Else
                            objADUser = New ActiveDirectory
                            objADUser.GetEMailAddressForADObjects(sarrAddresses(i).Trim(), output)
                        End If
                        ' The resolved value replaces the typed entry in place, so the join loop
                        ' below works only on resolved addresses.
                        sarrAddresses(i) = output
                    Else
                        sarrAddresses(i) = String.Empty
                    End If
                    ' Any piece that is not a valid address is blanked and counts as a failure in
                    ' the join loop.
                    If Not LicenseManager.IsValidMailAddress(sarrAddresses(i)) Then
                        sarrAddresses(i) = String.Empty
                    End If
                Next
                retVal = True
            Else
                MessageBox.Show(StringTable.LoadText342(), StringTable.LoadText341(), MessageBoxButtons.OK, MessageBoxIcon.Information)
                retVal = False
            End If
            ' output is rebuilt from scratch here. When the box was empty, sarrAddresses is still
            ' the initial empty array, whose upper bound is -1, so the loop is skipped and output
            ' stays "".
            output = ""
            For i = 0 To sarrAddresses.GetUpperBound(0)
                ' A blank entry shows the tip and forces False, but the loop continues. Valid
                ' entries are still joined, though btnSend_Click discards them on False.
                If String.IsNullOrEmpty(sarrAddresses(i)) Then
                    ShowBalloonTip(StringTable.LoadText343(), txtToAddress, StringTable.LoadText341(), ToolTipIcon.Info)
                    ShowBalloonTip(StringTable.LoadText343(), txtToAddress, StringTable.LoadText341(), ToolTipIcon.Info)
                    retVal = False
                ElseIf i = 0 Then
                    output += sarrAddresses(i)
                Else
                    ' The separator goes only between entries. For {"a@x", "b@y"}, output becomes
                    ' "a@x" followed by the LoadText344 text and then "b@y".
                    output += StringTable.LoadText344() + sarrAddresses(i)
                End If
            Next
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText316(), StringTable.LoadText345())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.LoadText346(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            output = ""
        Finally
            ' Set in Finally so the function returns retVal even when the Catch above ran.
            ResolveToAddresses = retVal
        End Try
    End Function
    ''' <summary>
    ''' Builds a MailMessage with a From address, each non-empty ';'-separated recipient, and two
    ''' alternate views of the body, then sends it with SmtpClient. It returns True only when Send
    ''' completes. Every failure path appends to strErrText, which is returned through strErrMsg and
    ''' shown once more at the end.
    ''' </summary>
    Private Function SendMail(ByVal strSender As String, ByVal strRecipient As String, _
                  ByVal strSubject As String, ByVal strBody As String, _
                  ByVal strServer As String, Optional ByRef strErrMsg As String = "", _
                  Optional ByVal strSenderName As String = "") As Boolean
        Dim objSmtpClient As Net.Mail.SmtpClient
        Dim strDelimiters As Char = ";"c
        Dim strErrText As String = ""
        Dim objMailMsg As System.Net.Mail.MailMessage
        Dim fls As Boolean = False
        Dim strMimeType As String = ""

        ' Byte array to hold the logo image.
        Dim imageBytes() As Byte
        ' MemoryStream to hold the image.
        Dim memoryStream As IO.MemoryStream
        ' Stream to be read.
        Dim imageStream As IO.Stream
        ' Views of the body.
        Dim bodyView As AlternateView
        Dim htmlBodyView As AlternateView
        Dim textBody As String
        Try
            ' An empty server falls back to the StringTable default before the check below.
            If String.IsNullOrEmpty(strServer) Then
                strServer = StringTable.LoadText328()
            End If
            ' strMimeType, despite its name, holds the server name and is the host given to
            ' SmtpClient.
            strMimeType = strServer
            If Not String.IsNullOrEmpty(strMimeType) Then
                'New MailMessage object for sending
                objMailMsg = New Net.Mail.MailMessage()

                'Add FromAddress first
                If Not String.IsNullOrEmpty(strSenderName) Then
                    ' When no display name is supplied, the address itself is used as the display
                    ' name.
                    objMailMsg.From = New Net.Mail.MailAddress(strSender, strSenderName)
                Else
                    objMailMsg.From = New Net.Mail.MailAddress(strSender, strSender)
                End If

                'may be multiple
                'Add ToAddress
                For Each strTMP As String In strRecipient.Split(strDelimiters)
                    ' Empty pieces, such as after a trailing ';', are skipped. A malformed piece
                    ' makes To.Add throw, and the outer Catch handles that.
                    If Not String.IsNullOrEmpty(strTMP) Then
                        objMailMsg.To.Add(strTMP)
                    End If
                Next

                objMailMsg.Subject = strSubject

                ' The first view is the body unchanged, using the LoadText329 media type.
                bodyView = Net.Mail.AlternateView.CreateAlternateViewFromString(strBody, Nothing, StringTable.LoadText329())

                ' The second view takes the body with every LoadText330 occurrence replaced by
                ' LoadText331, using the LoadText332 media type.
                textBody = strBody.Replace(StringTable.LoadText330(), StringTable.LoadText331())
                htmlBodyView = Net.Mail.AlternateView.CreateAlternateViewFromString( _
                   textBody, Nothing, StringTable.LoadText332())

                ' Create a MemoryStream to hold the image.
                memoryStream = New IO.MemoryStream()
                ' Save the image into the memory stream.
                PicPelveraLogo.Image.Save(memoryStream, PicPelveraLogo.Image.RawFormat)

                ' Get the byte array values from the memory stream.
                imageBytes = memoryStream.ToArray()
                ' Assign a new stream to stream the image.
                imageStream = New IO.MemoryStream(imageBytes)

                ' In multipart/alternative the part listed last is the one a reader prefers when
                ' it can show it, so the order of these two Add calls matters.
                objMailMsg.AlternateViews.Add(bodyView)
                objMailMsg.AlternateViews.Add(htmlBodyView)
                objMailMsg.Body = strBody

                ' This inner Try keeps send failures apart from failures in building the message.
                ' Each Catch records its text and returns False without rethrowing.
                Try
                    'Send the SMTP Mail
                    objSmtpClient = New SmtpClient(strMimeType)
                    ' Send blocks until the server accepts or rejects the message.
                    objSmtpClient.Send(objMailMsg)

                    fls = True
                    objMailMsg.Attachments.Clear()
                    objSmtpClient = Nothing
                Catch ex As SmtpFailedRecipientsException
                    ' strErrText starts again from LoadText333 here, so any earlier text is
                    ' replaced rather than appended to.
                    fls = False
                    strErrText = StringTable.LoadText333()
                    ' Logging and the message box run once per failed recipient. With two failed
                    ' recipients the user sees two boxes here and then the combined list at the
                    ' end of the function.
                    For i As Integer = 0 To ex.InnerExceptions.Length - 1
                        LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText316(), StringTable.LoadText334())
                        MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.LoadText335(), MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' Each failed address is appended after the same DecodeAt3468Len4 text
                        ' that Activated uses to end each body value.
                        strErrText += (StringTable.DecodeAt3468Len4() + ex.InnerExceptions(i).FailedRecipient)
                    Next
                Catch ex As Net.Mail.SmtpException
                    fls = False
                    ' When an inner exception exists, its message is added to the text; without
                    ' one, only the outer message is kept, and that path writes no log entry.
                    If Not ex.InnerException Is Nothing Then
                        strErrText += (ex.Message + ex.InnerException.Message)
                        LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText316(), StringTable.LoadText336())
                        MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.LoadText337(), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        strErrText += ex.Message
                        MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.LoadText337(), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Catch ex As Exception
                    fls = False
                    strErrText += ex.Message
                    LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText316(), StringTable.LoadText338())
                    MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.LoadText339(), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Try
                'Disposing object references
                objMailMsg.Attachments.Clear()
                ' Reached after success and after every handled send failure, because the inner
                ' Catch blocks do not rethrow, so the streams are disposed on both paths.
                objSmtpClient = Nothing
                imageStream.Dispose()
                memoryStream.Dispose()
            Else
                ' Reached only if the server is still empty after the default above.
                MessageBox.Show(StringTable.LoadText340(), LicenseManager.gstrProductLongName + StringTable.LoadText339(), MessageBoxButtons.OK, MessageBoxIcon.Information)
                fls = False
            End If

        Catch ex As Exception
            fls = False
            strErrText += ex.Message
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText316(), StringTable.LoadText338())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.LoadText339(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ' The caller's strErrMsg receives the collected text even when the outer Catch ran.
            strErrMsg = strErrText
        End Try

        ' Any collected error text is shown once more as a summary, after the per-error boxes
        ' above.
        If Not String.IsNullOrEmpty(strErrText) Then
            MessageBox.Show(strErrText, StringTable.LoadText341(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return fls
    End Function
    ''' <summary>
    ''' Runs the same name check that btnSend_Click requires, on the To box. Its return value is not
    ''' used here.
    ''' </summary>
    Private Sub btnCheckName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckNameButton.Click
        Dim objADUser As ActiveDirectory
        Try
            objADUser = New ActiveDirectory
            objADUser.GetDisplayNames(txtToAddress, CodeLang)
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText316(), StringTable.LoadText326())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.LoadText327(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            objADUser = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form from the fields on the first activation only. The body is built as pairs of a
    ''' bold heading and a normal value, in the order they appear below.
    ''' </summary>
    Private Sub EmailWindow_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If Not fblnInitialized Then
            Dim strSenderName As String = ""
            Dim strSerialNumber As String = ""

            fblnInitialized = True

            ' Without a preset sender, the From box gets the ActiveDirectory address of the
            ' current Windows user name. That lookup returns empty on any failure.
            If Not String.IsNullOrEmpty(fstrFromAddress) Then
                txtFromAddress.Text = fstrFromAddress
            Else
                'if empty provide the computers user name
                'by Default
                txtFromAddress.Text = GetCurrentUserEMailAddress(Environment.UserName)
            End If

            txtToAddress.Text = fstrToAddress

            ' The body box is cleared first so that the appended lines form the whole body.
            txtEmailBodyText.Clear()

            ' The same DecodeAt3468Len4 text opens the body and ends every value appended below.
            MakeBoldLine(StringTable.DecodeAt3468Len4())

            'Version
            If CodeLang = 1041 Then
                ' Here rm is read without a Nothing check. That works because CodeLang 1041 can
                ' only come from the constructor that creates rm.
                MakeBoldLine(rm.GetString(StringTable.LoadText069()))
            Else
                MakeBoldLine(StringTable.LoadText318())
            End If
            ' The version line uses LicenseManager's product name and version, not the
            ' ProductLongName or ProductShortVersion values stored on this form.
            LicenseManager.MakeNormal(LicenseManager.gstrProductLongName + StringTable.DecodeAt20Len4() + LicenseManager.gstrProductVersion + StringTable.DecodeAt3468Len4(), txtEmailBodyText)

            'Serial Number
            If CodeLang = 1041 Then
                MakeBoldLine(rm.GetString(StringTable.LoadText319()))
            Else
                MakeBoldLine(StringTable.LoadText320())
            End If
            LicenseManager.MakeNormal(fstrSerialNumber + StringTable.DecodeAt3468Len4(), txtEmailBodyText)

            'User Name
            If CodeLang = 1041 Then
                MakeBoldLine(rm.GetString(StringTable.LoadText071()))
            Else
                MakeBoldLine(StringTable.LoadText321())
            End If
            LicenseManager.MakeNormal(fstrUserName + StringTable.DecodeAt3468Len4(), txtEmailBodyText)

            'Email
            If CodeLang = 1041 Then
                MakeBoldLine(rm.GetString(StringTable.LoadText073()))
            Else
                MakeBoldLine(StringTable.LoadText322())
            End If
            LicenseManager.MakeNormal(fstrUserEMailAddress + StringTable.DecodeAt3468Len4(), txtEmailBodyText)

            'Phone Number
            If CodeLang = 1041 Then
                MakeBoldLine(rm.GetString(StringTable.LoadText074()))
            Else
                MakeBoldLine(StringTable.LoadText323())
            End If
            LicenseManager.MakeNormal(fstrUserPhoneNumber + StringTable.DecodeAt3468Len4(), txtEmailBodyText)

            'Company Name
            If CodeLang = 1041 Then
                MakeBoldLine(rm.GetString(StringTable.LoadText072()))
            Else
                MakeBoldLine(StringTable.LoadText324())
            End If
            LicenseManager.MakeNormal(fstrCompName + StringTable.DecodeAt3468Len4(), txtEmailBodyText)

            'Computer Name
            If CodeLang = 1041 Then
                MakeBoldLine(rm.GetString(StringTable.LoadText077()))
            Else
                MakeBoldLine(StringTable.LoadText325())
            End If
            LicenseManager.MakeNormal(fstrFullComputerName + StringTable.DecodeAt3468Len4(), txtEmailBodyText)

            'License Type
            If Not String.IsNullOrEmpty(fstrLicenseType) Then
                If CodeLang = 1041 Then
                    MakeBoldLine(rm.GetString(StringTable.LoadText078()))
                Else
                    MakeBoldLine(StringTable.LoadText146())
                End If
                LicenseManager.MakeNormal(fstrLicenseType + StringTable.DecodeAt3468Len4(), txtEmailBodyText)
            End If

            txtSMTPServerName.Text = fstrSVR_Name

            ' Subject text is chosen by the same language rule as the headings.
            If CodeLang = 1041 Then
                txtEmailSubject.Text = rm.GetString(StringTable.LoadText067())
            Else
                txtEmailSubject.Text = StringTable.LoadText137()
            End If

        End If 'blnInitialized
    End Sub

    ''' <summary>
    ''' Appends strText in bold to the body box through LicenseManager.MakeBold.
    ''' </summary>
    Private Sub MakeBoldLine(ByVal strText As String)
        LicenseManager.MakeBold(strText, txtEmailBodyText)
    End Sub

    ' Get the user address
    Private Function GetCurrentUserEMailAddress(ByVal ComputerUserName As String) As String
        ' Opens the LoadText313 directory entry and reads the forest root property from it. It
        ' then opens the path built from that root and searches the subtree with a filter made of
        ' LoadText315, the user name and FilterSuffix. It returns the first value of the
        ' DecodeAt20338Len4 property, or empty on any exception.
        Dim strRetVal As String = String.Empty
        Dim strRootObjectPath As String = String.Empty
        Dim strLevelForestRoot As String = String.Empty
        Dim de As System.DirectoryServices.DirectoryEntry
        Dim ds As System.DirectoryServices.DirectorySearcher
        Dim resCol As System.DirectoryServices.SearchResultCollection = Nothing
        Dim res As System.DirectoryServices.SearchResult

        Try
            de = Nothing
            ds = Nothing
            ' de is passed ByRef, and on success the helper leaves it holding the opened entry.
            If LicenseManager.OpenDirectoryEntryObject(StringTable.LoadText313(), String.Empty, String.Empty, System.DirectoryServices.AuthenticationTypes.Secure, de) Then
                strLevelForestRoot = de.Properties(StringTable.DecodeAt44712Len40())(0).ToString()
                If Not String.IsNullOrEmpty(strLevelForestRoot) Then
                    strRootObjectPath = StringTable.DecodeAt26168Len14() + strLevelForestRoot
                    ' The first entry is closed before de is reused for the root path, so only one
                    ' entry stays open for Finally to close.
                    de.Close()
                    de = Nothing
                End If
                If LicenseManager.OpenDirectoryEntryObject(strRootObjectPath, String.Empty, String.Empty, System.DirectoryServices.AuthenticationTypes.Secure, de) Then
                    If LicenseManager.OpenDirectorySearcher(de, System.DirectoryServices.SearchScope.Subtree, New String() {StringTable.DecodeAt20338Len4(), StringTable.LoadText314()}, StringTable.LoadText315() + ComputerUserName + StringTable.FilterSuffix(), ds) Then
                        resCol = ds.FindAll()

                        If resCol.Count > 0 Then
                            ' With several matches, each pass overwrites strRetVal, so the last
                            ' result is the one returned.
                            For Each res In resCol
                                ' Reading index 0 of a missing property throws, and the Catch
                                ' turns that into an empty result.
                                strRetVal = res.Properties(StringTable.DecodeAt20338Len4())(0).ToString()
                            Next
                        End If
                    End If
                End If
            End If

        Catch ex As System.Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.LoadText316(), StringTable.LoadText317())
            strRetVal = String.Empty
        Finally
            ' Cleanup runs on success and on exception. Each object is released only if it was
            ' created.
            If resCol IsNot Nothing Then resCol.Dispose()
            If ds IsNot Nothing Then ds.Dispose()
            If de IsNot Nothing Then de.Close()
            GetCurrentUserEMailAddress = strRetVal
        End Try
    End Function

    ''' <summary>
    ''' The menu item reuses the check-name button handler, so both give the same behavior.
    ''' </summary>
    Private Sub CheckNamesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckNamesToolStripMenuItem.Click
        btnCheckName_Click(CheckNameButton, New System.EventArgs())
    End Sub

    Private Sub txtToAddress_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtToAddress.TextChanged
        ' Once the To box is emptied, the selection font and color go back to regular WindowText.
        ' New typing then does not inherit earlier formatting.
        If txtToAddress.Text.Length = 0 Then
            txtToAddress.SelectionFont = New System.Drawing.Font(DefaultFont, FontStyle.Regular)
            txtToAddress.SelectionColor = SystemColors.WindowText
        End If
    End Sub

    Private Sub btnAddressBook_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddressBook.Click
        Dim objADUser As ActiveDirectory
        objADUser = New ActiveDirectory
        ' The To box and this form are handed to the address book dialog, together with the
        ' language code.
        objADUser.ShowAddressBookDialog(txtToAddress, Me, CodeLang)
        objADUser = Nothing
    End Sub

    ''' <summary>
    ''' Reuses the single ToolTip1 and resets its title, icon and balloon style on each call, so
    ''' each tip carries only its own settings. contextHandle is only read.
    ''' </summary>
    Private Sub ShowBalloonTip(ByVal strMessage As String, ByRef contextHandle As IWin32Window, Optional ByVal strTitle As String = "", Optional ByRef style As ToolTipIcon = ToolTipIcon.None)
        Dim tipHandle As ToolTip
        tipHandle = ToolTip1
        tipHandle.ToolTipTitle = strTitle
        tipHandle.ToolTipIcon = style
        tipHandle.ShowAlways = False
        tipHandle.IsBalloon = True
        tipHandle.BackColor = Color.AliceBlue
        tipHandle.Show(strMessage, contextHandle)
        tipHandle = Nothing
    End Sub

    Private Sub OnBtnClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtFromAddress.MouseDown, txtToAddress.MouseDown, txtSMTPServerName.MouseDown
        ' A mouse press in the server, From or To box removes every tip shown by ShowBalloonTip.
        ToolTip1.RemoveAll()
    End Sub
    Private Sub OnContentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSMTPServerName.TextChanged, txtFromAddress.TextChanged, txtToAddress.Validated
        ' Editing the server or From box, or leaving the To box after validation, also removes all
        ' tips.
        ToolTip1.RemoveAll()
    End Sub
    Public Sub New()
        ' This call is required by the Windows Form Designer
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Picks the resource set by language code and builds the window title with a different word
    ''' order. For 1041 the product short name comes first; for other codes the resource text comes
    ''' first.
    ''' </summary>
    Public Sub New(ByVal LanguageCode As Int16)
        Me.New()
        If LanguageCode = 1041 Then
            rm = New System.Resources.ResourceManager(StringTable.JapaneseResourceName(), System.Reflection.Assembly.GetExecutingAssembly)
            Me.Text = LicenseManager.gstrProductShortName + StringTable.TitleSeparator() + rm.GetString(StringTable.LoadText312())
        Else
            rm = New System.Resources.ResourceManager(StringTable.DefaultResourceName(), System.Reflection.Assembly.GetExecutingAssembly)
            Me.Text = rm.GetString(StringTable.LoadText312()) + StringTable.TitleSeparator() + LicenseManager.gstrProductShortName
        End If
        ' CodeLang is set after rm exists, which is the invariant that the Activated handler
        ' relies on.
        CodeLang = LanguageCode
        FillCaptions()
    End Sub


    ''' <summary>
    ''' Replaces designer captions with resource strings when rm is set. An exception stops the
    ''' remaining assignments and is swallowed, so those captions keep the text set by
    ''' InitializeComponent.
    ''' </summary>
    Private Sub FillCaptions()
        Try
            If Not rm Is Nothing Then
                Label1.Text = rm.GetString(StringTable.LoadText305())
                cmdSend.Text = rm.GetString(StringTable.LoadText306())
                ServerLabel.Text = rm.GetString(StringTable.LoadText307())
                FromLabel.Text = rm.GetString(StringTable.LoadText308())
                cmdAddressBook.Text = rm.GetString(StringTable.LoadText309())
                SubjectLabel.Text = rm.GetString(StringTable.LoadText310())
                CheckNameButton.Text = rm.GetString(StringTable.LoadText311())
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class 'End Form Window
End Namespace
