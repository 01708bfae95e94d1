' Fills a read-only contact card by querying the directory for the person whose display name and
' e-mail the caller supplies. The caller sets DisplayName and EMail before showing the form. On
' the first Activated event, the form builds an escaped LDAP filter, opens the default naming
' context and runs a subtree search. It then copies the attributes of the matching entry into the
' text boxes. The language constructor picks a resource set and sets the caption, labels and
' buttons; OK and Cancel only close the form with the matching DialogResult.
Namespace App.Licensing
Friend Class ContactDetailsForm

    ''' <summary>
    ''' Both values are kept only for the first activation, which uses them as the window title and
    ''' as the search keys.
    ''' </summary>
    Private mDisplayName As String
    Private mEmail As String
    ''' <summary>
    ''' Write-only; it must be set before the form is first activated, because the lookup reads the
    ''' stored value only once.
    ''' </summary>
    WriteOnly Property DisplayName() As String
        Set(ByVal value As String)
            mDisplayName = value
        End Set
    End Property
    WriteOnly Property EMail() As String
        Set(ByVal value As String)
            mEmail = value
        End Set
    End Property

    ''' <summary>
    ''' DialogResult is set before Close so that a caller using ShowDialog gets OK back; Cancel
    ''' below does the same with Cancel.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' Activated fires every time the form regains focus, so this flag keeps the directory query to
    ''' the first activation.
    ''' </summary>
    Private mIsLoaded As Boolean

    Private Sub LogFileUserProperty_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Any failing statement is skipped and the next one runs. For example, when a result lacks
        ' one of the attributes, its (0) index fails and that text box keeps its earlier text.
        On Error Resume Next
        ' This replaces the localized caption the constructor set, on every activation.
        Me.Text = mDisplayName

        Dim namingContext As String = String.Empty
        Dim FullNamePath As String

        Dim firstname, initials, lastname, displayname1, jobtitle, department, company, email1, alias1, telephone, webpage As String

        Dim mEntry As System.DirectoryServices.DirectoryEntry = Nothing
        Dim mSearcher As System.DirectoryServices.DirectorySearcher = Nothing

        FullNamePath = String.Empty

        If mIsLoaded = False Then
            mIsLoaded = True

            Dim resultCol As System.DirectoryServices.SearchResultCollection
            Dim sResultSet As System.DirectoryServices.SearchResult

            ' The filter is five concatenated pieces: fixed text, the escaped name, fixed text,
            ' the escaped e-mail, and fixed text. Both keys must be non-empty; otherwise the fixed
            ' filter below is used.
            If Not String.IsNullOrEmpty(mDisplayName) And Not String.IsNullOrEmpty(mEmail) Then
                Dim aryStr(4) As String
                aryStr(0) = StringTable.А()
                aryStr(1) = EscapeLdapFilterValue(mDisplayName)
                aryStr(2) = StringTable.Б()
                aryStr(3) = EscapeLdapFilterValue(mEmail)
                aryStr(4) = StringTable.В()

                FullNamePath = String.Concat(aryStr)
            Else
                FullNamePath = StringTable.Г()
            End If

            namingContext = LicenseManager.GetDefalutNamingContext("")

            ' An empty user name and password with Secure authentication bind using the current
            ' Windows credentials.
            If LicenseManager.OpenDirectoryEntryObject(namingContext, String.Empty, String.Empty, System.DirectoryServices.AuthenticationTypes.Secure, mEntry) = True Then
                ' The array lists the attributes the searcher loads, and the reads below index
                ' results by these same names. A name left out here would not be returned.
                If LicenseManager.OpenDirectorySearcher(mEntry, System.DirectoryServices.SearchScope.Subtree, New String() {StringTable.DecodeAt20338Len4(), StringTable.Д(), StringTable.Е(), StringTable.Ж(), StringTable.З(), StringTable.И(), StringTable.Й(), StringTable.К(), StringTable.Л(), StringTable.М(), StringTable.Н(), StringTable.О()}, FullNamePath, mSearcher) = True Then
                    resultCol = mSearcher.FindAll()

                    If resultCol.Count > 0 Then
                        ' Every match writes into the same text boxes, so when several entries
                        ' match, the last one's values stay on screen.
                        For Each sResultSet In resultCol

                            ' Only the first value of each multi-valued property is used.
                            firstname = sResultSet.Properties(StringTable.Е())(0).ToString()
                            initials = sResultSet.Properties(StringTable.Ж())(0).ToString()
                            lastname = sResultSet.Properties(StringTable.З())(0).ToString()
                            displayname1 = sResultSet.Properties(StringTable.И())(0).ToString()
                            department = sResultSet.Properties(StringTable.Н())(0).ToString()
                            company = sResultSet.Properties(StringTable.Л())(0).ToString()
                            jobtitle = sResultSet.Properties(StringTable.М())(0).ToString()
                            alias1 = sResultSet.Properties(StringTable.Д())(0).ToString()
                            email1 = sResultSet.Properties(StringTable.Й())(0).ToString()
                            telephone = sResultSet.Properties(StringTable.К())(0).ToString()
                            webpage = sResultSet.Properties(StringTable.О())(0).ToString()

                            txtFirstName.Text = firstname
                            txtInitials.Text = initials
                            txtLastNAme.Text = lastname
                            txtDisplayName.Text = displayname1
                            txtTitle.Text = jobtitle
                            txtCompany.Text = company
                            txtDepartment.Text = department
                            txtEmail.Text = email1
                            txtAlias.Text = alias1
                            txtTelephone.Text = telephone
                            txtWebpage.Text = webpage

                        Next
                    End If
                    resultCol.Dispose()
                End If

                mSearcher.Dispose()
            End If
            mEntry.Close()
        End If

    End Sub

    ''' <summary>
    ''' Replaces the five characters that are special in an LDAP filter with a backslash and two hex
    ''' digits. For example, a(b)* becomes a\28b\29\2a. Null or empty input is returned unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    Private mLanguageCode As Short
    Private mResourceManager As System.Resources.ResourceManager = Nothing
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' 1041 selects one resource base name and puts the product short name before the localized
    ''' title; any other code selects the other base name and puts the product name after it.
    ''' </summary>
    Public Sub New(ByVal LanguageCode As Short)

        ' The designer constructor must run first so the controls exist before FormSetLanguage
        ' writes their text.
        Me.New()

        If LanguageCode = 1041 Then
            mResourceManager = New System.Resources.ResourceManager(StringTable.Ћ(), System.Reflection.Assembly.GetExecutingAssembly())
            Me.Text = LicenseManager.gstrProductShortName & StringTable.Ќ() & mResourceManager.GetString(StringTable.Ў())
        Else
            mResourceManager = New System.Resources.ResourceManager(StringTable.Џ(), System.Reflection.Assembly.GetExecutingAssembly())
            Me.Text = mResourceManager.GetString(StringTable.Ў()) & StringTable.Ќ() & LicenseManager.gstrProductShortName
        End If

        Me.mLanguageCode = LanguageCode
        Me.FormSetLanguage()

    End Sub
    ''' <summary>
    ''' Runs only when a resource manager exists, so a form built with the parameterless constructor
    ''' keeps its designer text. Any exception, such as a missing resource, is swallowed, and the
    ''' labels already set keep their new text.
    ''' </summary>
    Private Sub FormSetLanguage()
        Try
            If Not mResourceManager Is Nothing Then

                lblFirstName.Text = mResourceManager.GetString(StringTable.ϋ())
                lblLastName.Text = mResourceManager.GetString(StringTable.ό())
                lblDisplayName.Text = mResourceManager.GetString(StringTable.ύ())
                lblDepartment.Text = mResourceManager.GetString(StringTable.ώ())
                lblCompany.Text = mResourceManager.GetString(StringTable.Ё())
                lblAlias.Text = mResourceManager.GetString(StringTable.Ђ())
                lblEmail.Text = mResourceManager.GetString(StringTable.Ѓ())
                lblInitials.Text = mResourceManager.GetString(StringTable.Є())
                lblTelephone.Text = mResourceManager.GetString(StringTable.Ѕ())
                lblWebpage.Text = mResourceManager.GetString(StringTable.І())
                lblTitle.Text = mResourceManager.GetString(StringTable.Ї())

                Cancel_Button.Text = mResourceManager.GetString(StringTable.Ј())
                OK_Button.Text = mResourceManager.GetString(StringTable.Љ())
                TabPage1.Text = mResourceManager.GetString(StringTable.Њ())

            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
