' Implements a directory name-lookup dialog that adds chosen names to caller-supplied To, CC and
' BCC rich text boxes. The caller sets the address-box properties before the dialog loads, because
' the load handler reads them once to enable or disable the CC and BCC buttons. A search builds a
' filter from the scope combo box and the non-empty text fields, runs a subtree directory search,
' and lists each hit with an icon based on its schema class. Labels and column headers come from a
' resource manager that the language-code constructor chooses.
Imports System.DirectoryServices
Imports System.Resources
Imports App.Licensing
Imports App.Licensing.LicenseManager

Namespace ZalvaVik
Public Class FindNamesDialog
    Const CLS_NAME As String = " Pelvera.DirectoryServices.FindNamesDialog"

    ''' <summary>
    ''' Columns are set up before the scope list is filled, and the first scope is preselected so
    ''' that cmdFind_Click always has a valid SelectedIndex on a first search.
    ''' </summary>
    Private Sub FindNamesDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call BindColumns()

        cboFindNamesin.Items.AddRange(DefaultContext)

        If cboFindNamesin.Items.Count > 0 Then
            cboFindNamesin.SelectedIndex = 0
        End If
    End Sub

#Region "Declarations"

    ''' <summary>
    ''' The target boxes are held by reference, and text is appended directly to the caller's
    ''' controls; a box left unset stays Nothing.
    ''' </summary>
    Private ToTexBox As RichTextBox
    Private CCTexBox As RichTextBox
    Private BCCTexBox As RichTextBox
    Private m_resmanager As ResourceManager = Nothing
    ''' <summary>
    ''' Stays 0 when the parameterless constructor is used, which sends BindColumns down its
    ''' non-resource branch.
    ''' </summary>
    Private m_lanucode As Short
    ''' <summary>
    ''' These four entries are the only values cmdFind_Click maps to a search scope, so adding an
    ''' entry here also needs a matching branch there.
    ''' </summary>
    Private DefaultContext As String() = New String() _
            {StringTable.LoadText222(), _
             StringTable.LoadText223(), _
             StringTable.LoadText224(), _
             StringTable.LoadText225()}

#End Region

    Friend WriteOnly Property ToAddressBox() As RichTextBox
        Set(ByVal Value As RichTextBox)
            ToTexBox = Value
        End Set
    End Property

    Friend WriteOnly Property CCAddressBox() As RichTextBox
        Set(ByVal Value As RichTextBox)
            CCTexBox = Value
        End Set
    End Property

    Friend WriteOnly Property BCCAddressBox() As RichTextBox
        Set(ByVal Value As RichTextBox)
            BCCTexBox = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs on load and again before each search, so it also clears the previous results and hides
    ''' the no-entries label; the six columns line up with the text plus the five subitems that
    ''' FillRecipientsList adds to each row.
    ''' </summary>
    Private Sub BindColumns()
        lblNoentries.Visible = False
        lvwRecipients.Items.Clear()
        lvwRecipients.Columns.Clear()
        lvwRecipients.View = View.Details
        lvwRecipients.LabelEdit = False
        lvwRecipients.HideSelection = False
        lvwRecipients.FullRowSelect = True
        lvwRecipients.MultiSelect = True
        lvwRecipients.SmallImageList = ImageList1

        ' With language code 1041 the headers come from the resource manager, which the 1041
        ' constructor always creates; without it no columns would be added.
        If m_lanucode = 1041 Then
            If Not m_resmanager Is Nothing Then
                lvwRecipients.Columns.Add("", m_resmanager.GetString(StringTable.LoadText253()), 75)
                lvwRecipients.Columns.Add("", m_resmanager.GetString(StringTable.LoadText254()), 75)
                lvwRecipients.Columns.Add("", m_resmanager.GetString(StringTable.LoadText255()), 75)
                lvwRecipients.Columns.Add("", m_resmanager.GetString(StringTable.LoadText256()), 75)
                lvwRecipients.Columns.Add("", m_resmanager.GetString(StringTable.LoadText257()), 75)
                lvwRecipients.Columns.Add("", m_resmanager.GetString(StringTable.LoadText258()), 75)
            End If
        Else
            lvwRecipients.Columns.Add("", StringTable.DecodeAt182Len8(), 75)
            lvwRecipients.Columns.Add("", StringTable.LoadText259(), 75)
            lvwRecipients.Columns.Add("", StringTable.LoadText260(), 75)
            lvwRecipients.Columns.Add("", StringTable.LoadText261(), 75)
            lvwRecipients.Columns.Add("", StringTable.LoadText262(), 75)
            lvwRecipients.Columns.Add("", StringTable.LoadText263(), 75)

        End If
        ' CC and BCC are only enabled when the caller gave a box for them, which works because the
        ' properties are set before Load triggers this method.
        If CCTexBox Is Nothing Then
            cmdCC.Enabled = False
        Else
            cmdCC.Enabled = True
        End If
        If BCCTexBox Is Nothing Then
            BccButton.Enabled = False
        Else
            BccButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Escapes characters that have special meaning in directory search filters. The backslash is
    ''' replaced first, so the backslashes added by the later replacements are not escaped again;
    ''' for example "a(b\c" becomes "a\28b\5cc".
    ''' </summary>
    Private Shared Function EscapeFilterValue(ByVal value As String) As String
        Return value.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    ''' <summary>
    ''' Builds one clause for each non-empty search field, in a fixed field order, each formed as a
    ''' prefix, the trimmed and escaped value, and a shared closing string. The clauses are simply
    ''' concatenated, and the result is "" when every field is empty or an error occurs.
    ''' </summary>
    Private Function GetRestrictionObject() As String

        Dim strConditon As String = ""

        Try
            ' The emptiness test uses the untrimmed text, and the value is trimmed only when it is
            ' inserted into the clause.
            If Not String.IsNullOrEmpty(txtDisplayName.Text) Then
                strConditon = strConditon & StringTable.LoadText238() + EscapeFilterValue(Trim(txtDisplayName.Text)) + StringTable.DecodeAt2154Len4()
            End If
            If Not String.IsNullOrEmpty(txtLastName.Text) Then
                strConditon = strConditon & StringTable.LoadText239() + EscapeFilterValue(Trim(txtLastName.Text)) + StringTable.DecodeAt2154Len4()
            End If
            If Not String.IsNullOrEmpty(txtTitle.Text) Then
                strConditon = strConditon & StringTable.LoadText240() + EscapeFilterValue(Trim(txtTitle.Text)) + StringTable.DecodeAt2154Len4()
            End If
            If Not String.IsNullOrEmpty(txtCompany.Text) Then
                strConditon = strConditon & StringTable.LoadText241() + EscapeFilterValue(Trim(txtCompany.Text)) + StringTable.DecodeAt2154Len4()
            End If
            If Not String.IsNullOrEmpty(txtOffice.Text) Then
                strConditon = strConditon & StringTable.LoadText242() + EscapeFilterValue(Trim(txtOffice.Text)) + StringTable.DecodeAt2154Len4()
            End If
            If Not String.IsNullOrEmpty(txtFirstName.Text) Then
                strConditon = strConditon & StringTable.LoadText243() + EscapeFilterValue(Trim(txtFirstName.Text)) + StringTable.DecodeAt2154Len4()
            End If
            If Not String.IsNullOrEmpty(txtAlias.Text) Then
                strConditon = strConditon & StringTable.LoadText244() + EscapeFilterValue(Trim(txtAlias.Text)) + StringTable.DecodeAt2154Len4()
            End If
            If Not String.IsNullOrEmpty(txtDepartment.Text) Then
                strConditon = strConditon & StringTable.LoadText245() + EscapeFilterValue(Trim(txtDepartment.Text)) + StringTable.DecodeAt2154Len4()
            End If
            If Not String.IsNullOrEmpty(txtCity.Text) Then
                strConditon = strConditon & StringTable.LoadText246() + EscapeFilterValue(Trim(txtCity.Text)) + StringTable.DecodeAt2154Len4()
            End If

            Return strConditon
        Catch eX As Exception
            ' On failure the error is logged and shown, and an empty condition is returned, so the
            ' caller searches with the scope string alone.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, eX.Message, StringTable.LoadText235(), StringTable.LoadText247())
            MessageBox.Show(eX.Message, gstrProductLongName & StringTable.LoadText248(), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            strConditon = ""
        End Try
        Return strConditon

    End Function

    ''' <summary>
    ''' Runs the search with the given filter and adds one list row per result. The directory entry,
    ''' searcher and result collection are all released in the Finally block, so an exception
    ''' part-way through still frees them.
    ''' </summary>
    Private Sub FillRecipientsList(ByVal strSearchText As String)
        Dim objDirectoryEntry As System.DirectoryServices.DirectoryEntry = Nothing
        Dim objDirectorySearch As System.DirectoryServices.DirectorySearcher = Nothing
        Dim colFilterResults As System.DirectoryServices.SearchResultCollection = Nothing
        Dim strNamingContext As String = String.Empty
        Dim strDomainName As String = String.Empty
        Dim bFlag As Boolean = False
        Dim lvItm As ListViewItem

        Try

            'Gets the default search naming context.
            strNamingContext = GetDefalutNamingContext("")
            Dim StrFilter As String
            Dim i As Integer
            Dim objSearchResult As System.DirectoryServices.SearchResult
            ' The entry is opened on the default naming context with empty user and password
            ' strings and Secure authentication.
            If OpenDirectoryEntryObject(strNamingContext, String.Empty, String.Empty, System.DirectoryServices.AuthenticationTypes.Secure, objDirectoryEntry) Then
                ' The seven property names requested here are the only ones read back below: two
                ' fill the item key and text, and five fill the subitems.
                If OpenDirectorySearcher(objDirectoryEntry, SearchScope.Subtree, _
                                         New String() {StringTable.DecodeAt20338Len4(), StringTable.Й(), StringTable.LoadText230(), StringTable.Д(), StringTable.LoadText231(), StringTable.М(), StringTable.Л()}, _
                                         strSearchText, objDirectorySearch) Then
                    colFilterResults = objDirectorySearch.FindAll()
                    ' The no-entries label is shown only when the search returns zero results, and
                    ' BindColumns has already hidden it before this call.
                    If colFilterResults.Count > 0 Then
                        lblNoentries.Visible = False
                        For i = 0 To colFilterResults.Count - 1
                            objSearchResult = colFilterResults.Item(i)
                            ' A full DirectoryEntry is fetched for each result only to read its
                            ' schema class, and the Using block releases it right away. Two known
                            ' classes keep their own image key, and any other class falls back to
                            ' a third key.
                            Using objResultEntry As System.DirectoryServices.DirectoryEntry = objSearchResult.GetDirectoryEntry()
                            Select Case objResultEntry.SchemaClassName.ToLower()
                                Case StringTable.LoadText232()
                                    StrFilter = StringTable.LoadText232()
                                Case StringTable.LoadText233()
                                    StrFilter = StringTable.LoadText233()
                                Case Else
                                    StrFilter = StringTable.LoadText234()
                            End Select
                            End Using
                            ' Items.Add(key, text, imageKey) stores one property as the item's
                            ' Name, which cmdProperties_Click passes as the e-mail, and another as
                            ' the visible Text, which AddMail inserts.
                            lvItm = lvwRecipients.Items.Add(objSearchResult.Properties(StringTable.Й())(0).ToString(), objSearchResult.Properties(StringTable.DecodeAt20338Len4())(0).ToString(), StrFilter)
                            ' Each missing optional property still gets an empty subitem, so later
                            ' values stay under the correct column.
                            If objSearchResult.Properties.Contains(StringTable.LoadText230()) Then
                                lvItm.SubItems.Add(objSearchResult.Properties.Item(StringTable.LoadText230())(0).ToString())
                            Else
                                lvItm.SubItems.Add("")
                            End If
                            If objSearchResult.Properties.Contains(StringTable.Д()) Then
                                lvItm.SubItems.Add(objSearchResult.Properties.Item(StringTable.Д())(0).ToString())
                            Else
                                lvItm.SubItems.Add("")
                            End If
                            If objSearchResult.Properties.Contains(StringTable.LoadText231()) Then
                                lvItm.SubItems.Add(objSearchResult.Properties.Item(StringTable.LoadText231())(0).ToString())
                            Else
                                lvItm.SubItems.Add("")
                            End If
                            If objSearchResult.Properties.Contains(StringTable.М()) Then
                                lvItm.SubItems.Add(objSearchResult.Properties.Item(StringTable.М())(0).ToString())
                            Else
                                lvItm.SubItems.Add("")
                            End If
                            If objSearchResult.Properties.Contains(StringTable.Л()) Then
                                lvItm.SubItems.Add(objSearchResult.Properties.Item(StringTable.Л())(0).ToString())
                            Else
                                lvItm.SubItems.Add("")
                            End If
                            objSearchResult = Nothing
                        Next
                    ElseIf colFilterResults.Count = 0 Then
                        lblNoentries.Visible = True
                    End If
                End If
                objDirectorySearch.Dispose()
            End If
            objDirectoryEntry.Close()
        Catch eX As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, eX.Message, StringTable.LoadText235(), StringTable.LoadText236())
            MessageBox.Show(eX.Message, gstrProductLongName & StringTable.LoadText237(), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        Finally
            If colFilterResults IsNot Nothing Then
                colFilterResults.Dispose()
            End If
            If objDirectorySearch IsNot Nothing Then
                objDirectorySearch.Dispose()
            End If
            If objDirectoryEntry IsNot Nothing Then
                objDirectoryEntry.Dispose()
            End If
            objDirectorySearch = Nothing
            objDirectoryEntry = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Appends one name to the end of the box. If the box already has text, a separator is added
    ''' first. The name is inserted as underlined window-text, and the insertion point is then set
    ''' back to the regular font so that typing after it is not underlined.
    ''' </summary>
    Private Sub AddMail(ByVal Selectedstring As String, ByRef obox As RichTextBox)

        If obox.Text.Length > 0 Then
            obox.AppendText(StringTable.LoadText229())
        End If

        'Adds the name underlined, then resets the font for further text
        Dim txtFont As System.Drawing.Font = New Font(Control.DefaultFont, System.Drawing.FontStyle.Underline)
        ' Moving SelectionStart to the end makes SelectedText insert the name at the end instead
        ' of replacing whatever the user had selected.
        obox.SelectionStart = obox.Text.Length
        obox.SelectionColor = SystemColors.WindowText
        obox.SelectionFont = txtFont
        obox.SelectedText = Selectedstring
        txtFont.Dispose()

        txtFont = New Font(Control.DefaultFont, System.Drawing.FontStyle.Regular)
        obox.SelectionStart = obox.Text.Length

        obox.SelectionFont = txtFont
        txtFont.Dispose()


    End Sub

    ''' <summary>
    ''' Only the first selected row is added, even though the list allows multiple selection.
    ''' </summary>
    Private Sub cmdTo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdTo.Click

        If lvwRecipients.SelectedItems.Count > 0 Then
            Call AddMail(lvwRecipients.SelectedItems(0).Text, ToTexBox)
        End If
    End Sub

    ''' <summary>
    ''' This button is enabled only when a CC box was supplied, as set in BindColumns.
    ''' </summary>
    Private Sub cmdCC_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCC.Click

        If lvwRecipients.SelectedItems.Count > 0 Then
            Call AddMail(lvwRecipients.SelectedItems(0).Text, CCTexBox)
        End If
    End Sub

    ''' <summary>
    ''' The BCC button handler follows the same first-selected-row rule as To and CC.
    ''' </summary>
    Private Sub cmdBCC_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BccButton.Click

        If lvwRecipients.SelectedItems.Count > 0 Then
            Call AddMail(lvwRecipients.SelectedItems(0).Text, BCCTexBox)
        End If

    End Sub

    ''' <summary>
    ''' Opens the details form modally with the same language code, passing the row's Text as the
    ''' display name and its Name key as the e-mail. The form is disposed after ShowDialog returns.
    ''' </summary>
    Private Sub cmdProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdProperties.Click
        Dim frmProperties As ContactDetailsForm

        Try
            If lvwRecipients.SelectedItems.Count > 0 Then
                frmProperties = New ContactDetailsForm(m_lanucode)
                frmProperties.DisplayName = lvwRecipients.SelectedItems(0).Text
                frmProperties.EMail = lvwRecipients.SelectedItems(0).Name
                frmProperties.ShowDialog()
                frmProperties.Dispose()
                frmProperties = Nothing
            End If
        Catch eX As Exception
            WriteToLogFile(gstrProductLogFilePath, Err.Number, eX.Message, StringTable.LoadText226(), StringTable.LoadText227())
            MessageBox.Show(eX.Message, gstrProductLongName & StringTable.LoadText228(), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        ' Exit the form
        Me.Close()
    End Sub

    ''' <summary>
    ''' Re-selecting the first selected item keeps the current selection marked when a key is
    ''' pressed.
    ''' </summary>
    Private Sub lvwRecipients_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lvwRecipients.KeyDown
        If lvwRecipients.SelectedItems.Count > 0 Then
            lvwRecipients.SelectedItems(0).Selected = True
        End If
    End Sub

    Private Sub lvwRecipients_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwRecipients.MouseDown
        If lvwRecipients.SelectedItems.Count > 0 Then
            lvwRecipients.SelectedItems(0).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' After a click, the focused row is selected, so the row last clicked stays highlighted for
    ''' the To, CC, BCC and Properties buttons.
    ''' </summary>
    Private Sub lvwRecipients_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lvwRecipients.MouseUp
        If lvwRecipients.FocusedItem IsNot Nothing Then
            lvwRecipients.FocusedItem.Selected = True
        End If
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        MyBase.New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Language code 1041 loads one resource set and puts the product name first in the title; any
    ''' other code loads another set and puts the product name last. The code is stored for
    ''' BindColumns and the details form, and the control labels are then localized.
    ''' </summary>
    Public Sub New(ByVal LanguageCode As Short)
        Me.New()
        If LanguageCode = 1041 Then
            m_resmanager = New ResourceManager(StringTable.Ћ(), System.Reflection.Assembly.GetExecutingAssembly())
            Me.Text = gstrProductShortName & StringTable.Ќ() & m_resmanager.GetString(StringTable.Ў())
        Else
            m_resmanager = New ResourceManager(StringTable.Џ(), System.Reflection.Assembly.GetExecutingAssembly())
            Me.Text = m_resmanager.GetString(StringTable.Ў()) & StringTable.Ќ() & gstrProductShortName

        End If
        m_lanucode = LanguageCode
        Call SetResourceStrings()

    End Sub

    ''' <summary>
    ''' Any exception while reading resources is ignored, which leaves the designer text on the
    ''' remaining controls.
    ''' </summary>
    Private Sub SetResourceStrings()
        Try
            If Not m_resmanager Is Nothing Then
                Me.lblFindNames.Text = m_resmanager.GetString(StringTable.LoadText204())
                Me.lblDisplayName.Text = m_resmanager.GetString(StringTable.LoadText205())
                Me.lblLastName.Text = m_resmanager.GetString(StringTable.LoadText206())
                Me.lblNoentries.Text = m_resmanager.GetString(StringTable.LoadText207())
                Me.lblTitle.Text = m_resmanager.GetString(StringTable.LoadText208())
                Me.Label9.Text = m_resmanager.GetString(StringTable.LoadText209())
                Me.Label10.Text = m_resmanager.GetString(StringTable.LoadText210())
                Me.Label7.Text = m_resmanager.GetString(StringTable.LoadText211())
                Me.Label8.Text = m_resmanager.GetString(StringTable.LoadText212())
                Me.Label11.Text = m_resmanager.GetString(StringTable.LoadText213())
                Me.Label12.Text = m_resmanager.GetString(StringTable.LoadText214())
                Me.cmdFind.Text = m_resmanager.GetString(StringTable.LoadText215())
                Me.Label3.Text = m_resmanager.GetString(StringTable.LoadText216())
                Me.cmdTo.Text = m_resmanager.GetString(StringTable.LoadText217())
                Me.cmdCC.Text = m_resmanager.GetString(StringTable.LoadText218())
                Me.BccButton.Text = m_resmanager.GetString(StringTable.LoadText219())
                Me.cmdProperties.Text = m_resmanager.GetString(StringTable.LoadText220())
                Me.cmdClose.Text = m_resmanager.GetString(StringTable.LoadText221())

            End If
        Catch eX As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each search rebuilds the list: columns are reset, the selected scope is mapped to its search
    ''' string, and, if any field conditions exist, the scope and conditions are wrapped between a
    ''' fixed prefix and suffix.
    ''' </summary>
    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdFind.Click
        Dim strSearchText As String = String.Empty
        Dim strSearchIn As String = ""
        Call BindColumns()
        'Find Names in.
        If cboFindNamesin.Items(cboFindNamesin.SelectedIndex) = StringTable.LoadText222() Then
            strSearchIn = StringTable.LoadText249()
        ElseIf cboFindNamesin.Items(cboFindNamesin.SelectedIndex) = StringTable.LoadText223() Then
            strSearchIn = StringTable.LoadText250()
        ElseIf cboFindNamesin.Items(cboFindNamesin.SelectedIndex) = StringTable.LoadText224() Then
            strSearchIn = StringTable.ќ()
        ElseIf cboFindNamesin.Items(cboFindNamesin.SelectedIndex) = StringTable.LoadText225() Then
            strSearchIn = StringTable.ў()
        End If

        strSearchText = GetRestrictionObject()
        ' With no field conditions the bare scope string is used as the filter without wrapping;
        ' for example, an empty form with the first scope searches with the LoadText249 value
        ' alone.
        If Not String.IsNullOrEmpty(strSearchText) Then
            strSearchIn = StringTable.LoadText251() & strSearchIn & strSearchText & StringTable.LoadText252()
        End If
        Call FillRecipientsList(strSearchIn)

        ' Selecting the first result lets To, CC, BCC and Properties act right away without
        ' another click.
        If lvwRecipients.Items.Count > 0 Then
            lvwRecipients.Items(0).Selected = True
        End If
    End Sub

End Class
End Namespace
