' Resolves recipient text typed into rich text address boxes against the directory and opens the
' picker dialogs used to choose recipients. GetDisplayNames splits a box on semicolons, marks
' entries that fail LicenseManager.IsValidMailAddress in red underline, and then sends each such
' entry through ShowCheckNameDialog. ShowCheckNameDialog relies on ListMatchingADObjects and
' either takes a single match's value directly or opens UserSelectionForm so the user can choose.
' GetEMailAddressForADObjects and GetDisplayNameofEmailAddress wrap escaped input in StringTable
' filter fragments, open a DirectoryEntry on the default naming context and search its subtree.
' Every value placed in a filter passes through EscapeLdapFilterValue, and the methods that reach
' the directory or a dialog log caught exceptions through LicenseManager and show a message box
' instead of rethrowing.
Imports System.Text
Imports System.DirectoryServices
Imports App.Licensing

Namespace ZalvaVik

Public Class ActiveDirectory

#Region "Class Constants"

    Private Const c_strClassName As String = "ActiveDirectory"

#End Region

#Region "To get display names for given email address"

    ''' <summary>
    ''' Get display name for a given email address
    '''  </summary>
    ''' <param name="AddressTextBox">Text of the Address textbox containing email address</param>
    ''' <param name="m_LanguageCode">Language code of current culture</param>
    ''' <returns>Resolution state of the last processed name, as text</returns>
    ''' <remarks></remarks>
    Public Function GetDisplayNames(ByRef AddressTextBox As RichTextBox, _
                                    ByVal m_LanguageCode As Short) As String
        ' Every pass of the second loop overwrites this flag, so it reports only the last entry.
        ' For example, an unresolved entry followed by a resolved one still ends as True.
        Dim AllNamesAreExplicitAddresses As Boolean = False
        ' Set ByRef by ShowCheckNameDialog and reset at the start of each entry, so a delete
        ' choice never carries over to the next name.
        Dim blnIsDeleteThisList As Boolean = False
        Dim intIndex As Integer

        Dim strDisplayName As String = String.Empty
        ' Start offset for each IndexOf search. It keeps repeated text matched in order: in
        ' "bob;bob", the second search begins after the first "bob", so it finds the second one.
        Dim intEditBoxIndex As Integer
        Dim strAllNames As String = String.Empty
        Dim strNamesArray() As String
        Dim objListFont As Font
        Dim objResetFont As Font
        intEditBoxIndex = 0

        Try
            'check whether the TO,CC,BCC Address textbox is empty
            If Not String.IsNullOrEmpty(AddressTextBox.Text) Then
                strNamesArray = AddressTextBox.Text.Split(";"c)
                intEditBoxIndex = 0
                'mark all invalid mail address as underline
                For intIndex = 0 To strNamesArray.Length - 1
                    ' Empty pieces, such as the one left by a trailing semicolon, are skipped when
                    ' marking. Only pieces that fail the address check are coloured.
                    If (Not String.IsNullOrEmpty(strNamesArray(intIndex))) AndAlso Not LicenseManager.IsValidMailAddress(strNamesArray(intIndex)) Then
                        ' A new underline font is made for each marked entry and disposed right
                        ' after the RichTextBox has applied it to the selection.
                        objListFont = New Font(Control.DefaultFont, FontStyle.Underline)
                        'Search Text in TextBox and Starts with the particular index in TextBox.
                        AddressTextBox.Select(AddressTextBox.Text.IndexOf(strNamesArray(intIndex), intEditBoxIndex), _
                                               strNamesArray(intIndex).Length)
                        ' Moves the search start past this entry, so the next IndexOf cannot land
                        ' on text that has already been marked.
                        intEditBoxIndex = AddressTextBox.SelectionStart + AddressTextBox.SelectionLength
                        AddressTextBox.SelectionColor = Color.Red
                        AddressTextBox.SelectionFont = objListFont
                        objListFont.Dispose()
                    End If
                Next intIndex
                'verify whether am email address is invalid
                intEditBoxIndex = 0
                ' The second pass restarts at offset 0 because the first pass changed only
                ' formatting, not text, so the offsets are still valid.
                For intIndex = 0 To strNamesArray.Length - 1
                    strDisplayName = String.Empty
                    blnIsDeleteThisList = False
                    ' Empty or blank pieces also reach this branch. ShowCheckNameDialog returns at
                    ' once for a name that is empty after Trim, which leaves strDisplayName empty
                    ' and sends the entry to the False branch.
                    If Not LicenseManager.IsValidMailAddress(strNamesArray(intIndex)) Then
                        ' The trimmed text is looked up, and the chosen display name and the
                        ' delete choice come back through the ByRef arguments.
                        ShowCheckNameDialog(strNamesArray(intIndex).Trim, strDisplayName, blnIsDeleteThisList, m_LanguageCode)
                    Else
                        ' A valid address becomes its own display name. The replace branch below
                        ' then rewrites it in place with window-text colour and underline.
                        strDisplayName = strNamesArray(intIndex)
                        AllNamesAreExplicitAddresses = True
                    End If
                    If blnIsDeleteThisList = True Then
                        ' Deletes only the entry text and leaves its separating semicolon. The
                        ' offset stays at the removal point because the following text has shifted
                        ' left.
                        AddressTextBox.Select(AddressTextBox.Text.IndexOf(strNamesArray(intIndex), intEditBoxIndex), strNamesArray(intIndex).Length)
                        intEditBoxIndex = AddressTextBox.SelectionStart
                        AddressTextBox.SelectedText = String.Empty
                    ElseIf Not String.IsNullOrEmpty(strDisplayName) Then
                        objListFont = New Font(Control.DefaultFont, FontStyle.Underline)
                        AddressTextBox.Select(AddressTextBox.Text.IndexOf(strNamesArray(intIndex), intEditBoxIndex), strNamesArray(intIndex).Length)
                        ' The offset is computed from the replacement's length, since it can
                        ' differ from the original. Example: "bob" at position 10 replaced by "Bob
                        ' Smith" gives offset 19, and the selection below covers 10 to 19.
                        intEditBoxIndex = AddressTextBox.SelectionStart + strDisplayName.Length
                        AddressTextBox.SelectedText = strDisplayName
                        ' Assigning SelectedText collapses the selection, so the inserted text is
                        ' selected again before it is recoloured and underlined.
                        AddressTextBox.SelectionStart = intEditBoxIndex - strDisplayName.Length
                        AddressTextBox.SelectionLength = strDisplayName.Length
                        AddressTextBox.SelectionColor = SystemColors.WindowText
                        AddressTextBox.SelectionFont = objListFont
                        objListFont.Dispose()
                        ' Puts the caret at the end with a regular font, so text typed after this
                        ' does not inherit the underline.
                        AddressTextBox.SelectionStart = AddressTextBox.Text.Length
                        objResetFont = New Font(Control.DefaultFont, FontStyle.Regular)
                        AddressTextBox.SelectionFont = objResetFont
                        objResetFont.Dispose()
                        AllNamesAreExplicitAddresses = True
                    Else
                        AllNamesAreExplicitAddresses = False
                    End If

                Next intIndex

            End If

        Catch ex As Exception
            ' Logs the failure and reports it to the user. Processing of the remaining entries
            ' stops, and the Finally block still returns the current flag.
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.TextAt30150Len30(), StringTable.TextAt29610Len30())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.TextAt5646Len12(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ' Assigned in Finally, so a value is returned even after an exception. CStr turns the
            ' Boolean into "True" or "False".
            GetDisplayNames = CStr(AllNamesAreExplicitAddresses)
        End Try
    End Function

    ''' <summary>
    ''' Get the display names based on the given name
    ''' </summary>
    ''' <param name="ToAddressName">Displaying name to find the matching AD object</param>
    ''' <param name="DisplayName">Matched display name, reference for dialog / calling function or sub</param>
    ''' <param name="ISDeleteThisList">To know the user's option of searching names (Delete this list or Keep searching)</param>
    ''' <param name="m_LanguageCode">Calling form's language</param>
    ''' <returns>true if AD objects found, else false</returns>
    ''' <remarks></remarks>
    Public Function ShowCheckNameDialog(ByVal ToAddressName As String, _
                                        ByRef DisplayName As String, _
                                        ByRef ISDeleteThisList As Boolean, _
                                        ByVal m_LanguageCode As Short) As Boolean
        ' Only the dialog branch sets this. A single match fills DisplayName but still returns
        ' False, and so does an empty name or a failed search.
        Dim ADfound As Boolean = False
        Dim objSearchResultCollection As SearchResultCollection = Nothing
        Dim objSearchResult As SearchResult
        Dim objdlgCheckNames As UserSelectionForm = Nothing
        Try
            ' An empty name changes neither ByRef argument and returns False.
            If Not String.IsNullOrEmpty(ToAddressName) Then
                objSearchResultCollection = Nothing
                'find matching AD object based on the given name
                If ListMatchingADObjects(objSearchResultCollection, ToAddressName) Then
                    ' With no match or several matches the user must decide. The dialog offers the
                    ' results and the keep-searching or delete-this-list choice.
                    If (objSearchResultCollection.Count = 0) Or (objSearchResultCollection.Count > 1) Then
                        objdlgCheckNames = New UserSelectionForm(m_LanguageCode)
                        'pass objects to children ui elemnts
                        objdlgCheckNames.UserDisplayName = DisplayName
                        objdlgCheckNames.ISDeleteThisList = ISDeleteThisList
                        objdlgCheckNames.SearchResultCollection = objSearchResultCollection
                        objdlgCheckNames.ToAddressName = ToAddressName
                        'show dialog
                        objdlgCheckNames.ShowDialog()
                        ' On Cancel both ByRef values stay as passed in, so GetDisplayNames leaves
                        ' the entry unresolved.
                        If objdlgCheckNames.DialogResult <> Windows.Forms.DialogResult.Cancel Then
                            DisplayName = objdlgCheckNames.UserDisplayName
                            'user's option whether to keep on searching or to delete the name
                            ISDeleteThisList = objdlgCheckNames.ISDeleteThisList
                        End If
                        ' Set even when the dialog was cancelled, because it records that the
                        ' dialog was shown.
                        ADfound = True
                    ElseIf (objSearchResultCollection.Count = 1) Then
                        ' The loop runs once: it reads the first value of the property used as the
                        ' display name from the only result, then exits.
                        For Each objSearchResult In objSearchResultCollection
                            DisplayName = CType(objSearchResult.Properties(StringTable.DecodeAt20338Len4())(0), String)
                            Exit For
                        Next
                    End If
                Else
                    ' The search could not be run, so the display name is cleared.
                    DisplayName = String.Empty
                End If
            End If
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.TextAt30150Len30(), StringTable.TextAt28672Len38())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.TextAt27932Len14(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ShowCheckNameDialog = ADfound
            ' The dialog and the search results are released here. ListMatchingADObjects hands its
            ' collection over undisposed, so this method owns it.
            If objdlgCheckNames IsNot Nothing Then objdlgCheckNames.Dispose()
            objdlgCheckNames = Nothing
            If objSearchResultCollection IsNot Nothing Then objSearchResultCollection.Dispose()
        End Try
    End Function
        
    ''' <summary>
    ''' Finding matching recipients based on given input and showing the Drill-down dialog
    ''' </summary>
    ''' <param name="strServerNameWithPortNo">Outlook web server running on active directory</param>
    ''' <param name="strOrganizationName">OAU Id</param>
    ''' <param name="strRecipientObjectClassName">Type of recipient object user as filter object for drill-down dialog</param>
    ''' <param name="strUserName">User name to access the defined active directory/Outlook work server</param>
    ''' <param name="strPassword">Password to access the defined active directory/Outlook work server</param>
    ''' <param name="objRecipientSelectionInfo">Selected Active directory object(s)</param>
    ''' <param name="lngHandle">Handle value for retaining the drill-down dialog</param>
    ''' <returns>true if objects selected</returns>
    ''' <remarks></remarks>
    Public Function ShowBrowseForReceipientsDialog(ByVal strServerNameWithPortNo As String, _
                                                   ByVal strOrganizationName As String, _
                                                   ByVal strRecipientObjectClassName As String, _
                                                   ByVal strUserName As String, _
                                                   ByVal strPassword As String, _
                                                   ByVal lngHandle As Long, _
                                                   ByRef objRecipientSelectionInfo As System.Collections.ObjectModel.Collection(Of RecipientSelectionInfo)) As Boolean
        ' The caller's collection seeds the dialog's current selection. It is replaced by the
        ' dialog's collection only when the dialog closes with OK.
        Dim objdlgBrowseReciepeints As RecipientPickerForm
        Try

            objdlgBrowseReciepeints = New RecipientPickerForm(strServerNameWithPortNo, strOrganizationName, strRecipientObjectClassName, strUserName, strPassword, lngHandle)
            objdlgBrowseReciepeints.RecipientObjectsInfo = objRecipientSelectionInfo
            objdlgBrowseReciepeints.ShowDialog()
            ' Any result other than OK, such as Cancel or closing the window, returns False and
            ' leaves the caller's reference unchanged.
            If objdlgBrowseReciepeints.DialogResult = Windows.Forms.DialogResult.OK Then
                objRecipientSelectionInfo = objdlgBrowseReciepeints.RecipientObjectsInfo
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.TextAt30150Len30(), StringTable.TextAt3132Len48())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.TextAt26626Len16(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the overload above. This version also passes dialog text and description and an
    ''' optional AdsPath with its filter to RecipientPickerForm; the ByRef strings are only read
    ''' here.
    ''' </summary>
    Public Function ShowBrowseForReceipientsDialog(ByVal strServerNameWithPortNo As String, _
                                                   ByVal strOrganizationName As String, _
                                                   ByVal strRecipientObjectClassName As String, _
                                                   ByVal strUserName As String, _
                                                   ByVal strPassword As String, _
                                                   ByVal lngHandle As Long, ByRef strSpecification As String, ByRef strPickerDialogText As String, _
                                                   ByRef strPickerDialogDesc As String, ByRef objRecipientSelectionInfo As System.Collections.ObjectModel.Collection(Of RecipientSelectionInfo), _
                                                   Optional ByVal strAdspath As String = Nothing, Optional ByVal strAdsPathFilter As String = Nothing) As Boolean
        Dim objdlgBrowseReciepeints As RecipientPickerForm
        Try
            objdlgBrowseReciepeints = New RecipientPickerForm(strServerNameWithPortNo, strOrganizationName, strRecipientObjectClassName, strUserName, strPassword, strSpecification, strPickerDialogText, strPickerDialogDesc, lngHandle, strAdspath, strAdsPathFilter)
            objdlgBrowseReciepeints.RecipientObjectsInfo = objRecipientSelectionInfo
            objdlgBrowseReciepeints.ShowDialog()
            If objdlgBrowseReciepeints.DialogResult = Windows.Forms.DialogResult.OK Then
                objRecipientSelectionInfo = objdlgBrowseReciepeints.RecipientObjectsInfo
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.TextAt30150Len30(), StringTable.TextAt26224Len60())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.TextAt24496Len14(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        Finally
        End Try
    End Function
#End Region

#Region "To get email address for given AD objects"
    ''' <summary>
    ''' To get email address for given AD object
    ''' </summary>
    ''' <param name="ADObjectDisplayName">Display name of AD object</param>
    ''' <param name="ADObjectEmailAddress">Email address of the AD object</param>
    ''' <returns>true if email address found</returns>
    ''' <remarks></remarks>
    Public Function GetEMailAddressForADObjects(ByVal ADObjectDisplayName As String, _
                                                ByRef ADObjectEmailAddress As String) As Boolean
        Dim EmailFound As Boolean = False
        Try
            ' Wraps the single name in a one-element array so that the array overload performs the
            ' search.
            Dim ADObjectDisplayNames(0) As String
            ' Declaring the upper bound as -1 makes a zero-length array. The array overload
            ' resizes it when it finds matches, or sets it to Nothing when it finds none.
            Dim ADObjectEmailAddresses(-1) As String

            ADObjectDisplayNames(0) = ADObjectDisplayName
            If Me.GetEMailAddressForADObjects(ADObjectDisplayNames, ADObjectEmailAddresses) Then
                ADObjectDisplayName = ADObjectDisplayNames(0)
                ' Takes the first address found. If several directory objects match the name, the
                ' others are ignored.
                ADObjectEmailAddress = ADObjectEmailAddresses(0)
                EmailFound = True
            End If
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.TextAt30150Len30(), StringTable.TextAt24210Len54())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.TextAt45432Len18(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            EmailFound = False
        End Try
        Return EmailFound
    End Function

    ''' <summary>
    ''' To get email addresses for given AD objects
    ''' </summary>
    ''' <param name="ListofADObjectDisplayName">Display names of AD object</param>
    ''' <param name="ListofADObjectEmailAddress">Email addresses of the AD object</param>
    ''' <returns>true if email address found</returns>
    ''' <remarks></remarks>
    Public Function GetEMailAddressForADObjects(ByVal ListofADObjectDisplayName() As String, _
                                                ByRef ListofADObjectEmailAddress() As String) As Boolean
        Dim DefaultNamingContext As String = String.Empty
        Dim ADObjectMatchingPredicate As String = String.Empty
        Dim QueryFilter As String = String.Empty
        Dim ADObjectEmailAddressFound As Boolean = False
        Dim LoopIndex As Integer = 0
        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearcher As DirectorySearcher = Nothing
        Dim objResult As SearchResult
        Dim objAllResults As SearchResultCollection = Nothing
        Try
            ' Each name is escaped and wrapped in its own filter fragment, and the fragments are
            ' joined. With two names, the result is two fragments inside the single outer group
            ' added below.
            If ListofADObjectDisplayName.Length > 0 Then
                For LoopIndex = 0 To ListofADObjectDisplayName.GetUpperBound(0)
                    ADObjectMatchingPredicate &= [String].Concat(StringTable.DecodeAt20336Len8(), _
                                                                 EscapeLdapFilterValue(ListofADObjectDisplayName(LoopIndex)), _
                                                                 StringTable.LoadText252())
                Next
                ADObjectMatchingPredicate = [String].Concat(StringTable.TextAt5084Len4(), _
                                                            ADObjectMatchingPredicate, StringTable.LoadText252())
            End If

            ' An empty input array leaves the predicate empty, so a filter without a name
            ' predicate is used instead.
            If Not [String].IsNullOrEmpty(ADObjectMatchingPredicate) Then
                QueryFilter = [String].Concat(StringTable.TextAt5080Len566(), _
                                              ADObjectMatchingPredicate, StringTable.FilterClosingText())
            Else
                QueryFilter = StringTable.FilterWithoutPredicateText()
            End If

            'getting default naming context
            DefaultNamingContext = LicenseManager.GetDefalutNamingContext("")

            'open the directoryentry object
            If LicenseManager.OpenDirectoryEntryObject(DefaultNamingContext, String.Empty, String.Empty, _
                                        AuthenticationTypes.Secure, objDirectoryEntry) Then
                'open directorysearcher object to find matching object
                If LicenseManager.OpenDirectorySearcher(objDirectoryEntry, _
                                         SearchScope.Subtree, _
                                         New String() {StringTable.DecodeAt20338Len4(), _
                                                       StringTable.EmailAddressPropertyText()}, _
                                         QueryFilter, _
                                         objDirectorySearcher) Then
                    ' Searches the whole subtree under the default naming context, asking only for
                    ' the display-name and email properties.
                    objAllResults = objDirectorySearcher.FindAll()

                    If objAllResults.Count > 0 Then
                        ' The array is sized by the number of results, not the number of names.
                        ' Results come in directory order, so index i need not match input name i,
                        ' and a name with no match leaves no slot.
                        ReDim ListofADObjectEmailAddress(objAllResults.Count - 1)
                        LoopIndex = 0
                        For Each objResult In objAllResults
                            'getting the email address from search collection
                            Dim MailAddress As String = objResult.Properties(StringTable.EmailAddressPropertyText())(0).ToString()
                            ListofADObjectEmailAddress(LoopIndex) = MailAddress
                            MailAddress = String.Empty
                            LoopIndex = LoopIndex + 1
                        Next
                        ADObjectEmailAddressFound = True
                    Else
                        ' When nothing matches, the output becomes Nothing rather than an empty
                        ' array. Callers must check the return value before indexing it.
                        ListofADObjectEmailAddress = Nothing
                    End If
                End If
                objDirectorySearcher.Dispose()
            End If
            objDirectoryEntry.Close()

        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.TextAt30150Len30(), StringTable.TextAt24210Len54())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.TextAt30512Len16(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            ADObjectEmailAddressFound = False
        Finally
            ' Releases the results, then the searcher, then the entry, and returns the flag from
            ' Finally so that it is set on every path.
            If objAllResults IsNot Nothing Then objAllResults.Dispose()
            If objDirectorySearcher IsNot Nothing Then objDirectorySearcher.Dispose()
            If objDirectoryEntry IsNot Nothing Then objDirectoryEntry.Close()
            objDirectorySearcher = Nothing
            objDirectoryEntry = Nothing
            objAllResults = Nothing
            GetEMailAddressForADObjects = ADObjectEmailAddressFound
        End Try
    End Function

#End Region

#Region "To get display name for a given email address"

    ''' <summary>
    ''' Get the display name for the given email address
    ''' </summary>
    ''' <param name="EmailAddress">Email address to find the display name</param>
    ''' <returns>Display name</returns>
    ''' <remarks></remarks>
    Public Function GetDisplayNameofEmailAddress(ByVal EmailAddress As String) As String
        Dim DefaultNamingContext As String = String.Empty
        Dim ADObjectMatchingPredicate As String = String.Empty
        Dim QueryFilter As String = String.Empty
        Dim ADObjectDisplayNameFound As Boolean = False
        Dim objResult As SearchResult = Nothing
        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearcher As DirectorySearcher = Nothing
        Dim objAllResults As SearchResultCollection = Nothing
        Dim strDisplayName As String = ""
        Try
            'checking input email address is not null or empty
            If String.IsNullOrEmpty(EmailAddress) Then
                Return ""
            End If

            ' The escaped address goes into its own predicate, which is then wrapped in the same
            ' outer fragments as the email-address search.
            ADObjectMatchingPredicate = [String].Concat(StringTable.TextAt22170Len16(), _
                                                    EscapeLdapFilterValue(EmailAddress), _
                                                     StringTable.FilterClosingText())
            QueryFilter = [String].Concat(StringTable.TextAt5080Len566(), _
                                          ADObjectMatchingPredicate, StringTable.FilterClosingText())
            'getting default naming context 
            DefaultNamingContext = LicenseManager.GetDefalutNamingContext("")

            If LicenseManager.OpenDirectoryEntryObject(DefaultNamingContext, String.Empty, String.Empty, _
                                        AuthenticationTypes.Secure, objDirectoryEntry) Then
                'open directorysearcher object to find matching object
                If LicenseManager.OpenDirectorySearcher(objDirectoryEntry, _
                                         SearchScope.Subtree, _
                                         New String() {StringTable.DecodeAt20338Len4(), _
                                                       StringTable.EmailAddressPropertyText()}, _
                                         QueryFilter, _
                                         objDirectorySearcher) Then
                    objAllResults = objDirectorySearcher.FindAll()

                    ' If several objects match, only the first result's display name is used. With
                    ' no match the result stays an empty string.
                    If objAllResults.Count > 0 Then
                        objResult = objAllResults.Item(0)
                        strDisplayName = objResult.Properties(StringTable.DecodeAt20338Len4())(0).ToString()
                        ADObjectDisplayNameFound = True
                    End If
                End If
                objDirectorySearcher.Dispose()
            End If
            objDirectoryEntry.Close()
        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.TextAt30150Len30(), StringTable.TextAt40734Len56())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.TextAt19262Len16(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            ADObjectDisplayNameFound = False
        Finally
            If objAllResults IsNot Nothing Then objAllResults.Dispose()
            If objDirectorySearcher IsNot Nothing Then objDirectorySearcher.Dispose()
            If objDirectoryEntry IsNot Nothing Then objDirectoryEntry.Close()
            objDirectorySearcher = Nothing
            objDirectoryEntry = Nothing
            objAllResults = Nothing
        End Try
        ' Stays empty after a failed search or an exception, so callers cannot tell "not found"
        ' apart from "error".
        Return strDisplayName

    End Function

#End Region

#Region "To Display OutlookAddressbook Dialog"
    ''' <summary>
    ''' To Show Outlook Addressbook dialog window
    ''' </summary>
    ''' <param name="ToAddressBox">To Address Textbox</param>
    ''' <param name="Parent">Parent window for the addressbook dialog</param>
    ''' <param name="m_LanguageCode">Language code of current culture</param>
    ''' <remarks></remarks>
    Public Sub ShowAddressBookDialog(ByRef ToAddressBox As RichTextBox, _
                                     ByRef Parent As Object, _
                                     ByVal m_LanguageCode As Short)
        ' To-only form: the CC and BCC boxes are passed as Nothing.
        Me.ShowAddressBookDialog(ToAddressBox, Nothing, Nothing, Parent, m_LanguageCode)
    End Sub

    ''' <summary>
    ''' To Show Outlook Addressbook dialog window
    ''' </summary>
    ''' <param name="ToAddressBox">To Address Textbox</param>
    ''' <param name="Parent">Parent window for the addressbook dialog</param>
    ''' <remarks></remarks>
    Public Sub ShowAddressBookDialog(ByRef ToAddressBox As RichTextBox, _
                                     ByRef CCAddressBox As RichTextBox, _
                                     ByRef Parent As Object)
        ' No language code is given. Nothing converts to 0 for the Short parameter.
        Me.ShowAddressBookDialog(ToAddressBox, CCAddressBox, Nothing, Parent, Nothing)
    End Sub

    ''' <summary>
    ''' To Show Outlook Addressbook dialog window
    ''' </summary>
    ''' <param name="ToAddressBox">To Address Textbox</param>
    ''' <param name="Parent">Parent window for the addressbook dialog</param>
    ''' <remarks></remarks>
    Public Sub ShowAddressBookDialog(ByRef ToAddressBox As RichTextBox, _
                                     ByRef CCAddressBox As RichTextBox, _
                                     ByRef BCCAddressBox As RichTextBox, _
                                     ByRef Parent As Object, _
                                     ByVal m_LanguageCode As Short)
        Dim objFindNameDialog As FindNamesDialog
        Try
            ' The dialog gets the caller's boxes. Any of them may be Nothing, depending on which
            ' overload was called.
            objFindNameDialog = New FindNamesDialog(m_LanguageCode)

            objFindNameDialog.ToAddressBox = ToAddressBox
            objFindNameDialog.CCAddressBox = CCAddressBox
            objFindNameDialog.BCCAddressBox = BCCAddressBox
            ' Parent is cast to IWin32Window. An object that does not implement it raises
            ' InvalidCastException, which the Catch below reports.
            If Parent IsNot Nothing Then
                objFindNameDialog.ShowDialog(CType(Parent, IWin32Window))
            Else
                objFindNameDialog.ShowDialog()
            End If

            ' The modal dialog has closed by this point, so it is disposed right away.
            objFindNameDialog.Dispose()
            objFindNameDialog = Nothing

        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.TextAt30150Len30(), StringTable.TextAt38060Len42())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.TextAt9728Len14(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub
#End Region

#Region "To list matching AD objects based on given name"

    ''' <summary>
    ''' To find matching AD objects based on given name and organization
    ''' </summary>
    ''' <param name="objSearchResultCollection">Collection of matching AD objects</param>
    ''' <param name="ToAddressName">To address textbox content</param>
    ''' <returns>true if objects found, else false</returns>
    ''' <remarks></remarks>
    Private Function ListMatchingADObjects(ByRef objSearchResultCollection As SearchResultCollection, _
                                           ByVal ToAddressName As String) As Boolean
        Dim DefaultNamingContext As String = String.Empty
        Dim QueryFilter As String = String.Empty
        Dim AdsPath As String = String.Empty
        Dim ADObjectsListed As Boolean = False
        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearcher As DirectorySearcher = Nothing
        Try

            ' The escaped name is placed into the filter twice, between three StringTable
            ' fragments, so both places compare against the same input.
            QueryFilter = [String].Concat(StringTable.TextAt36304Len576(), _
                                    EscapeLdapFilterValue(ToAddressName), _
                                    StringTable.TextAt22788Len16(), _
                                    EscapeLdapFilterValue(ToAddressName), _
                                    StringTable.TextAt5244Len8())

            'getting default naming context
            DefaultNamingContext = LicenseManager.GetDefalutNamingContext("")
            'open the directoryentry object for matching AD objects
            If LicenseManager.OpenDirectoryEntryObject(DefaultNamingContext, String.Empty, String.Empty, _
                                        AuthenticationTypes.Secure, objDirectoryEntry) Then
                'open directorysearcher object to find matching object
                If LicenseManager.OpenDirectorySearcher(objDirectoryEntry, _
                                         SearchScope.Subtree, _
                                         New String() {StringTable.DecodeAt20338Len4(), _
                                                       StringTable.EmailAddressPropertyText()}, _
                                         QueryFilter, _
                                         objDirectorySearcher) Then
                    ' The collection is returned to the caller undisposed. ShowCheckNameDialog
                    ' disposes it in its Finally block.
                    objSearchResultCollection = objDirectorySearcher.FindAll()

                    ' True means the search ran, not that anything matched. The collection may be
                    ' empty.
                    ADObjectsListed = True
                End If
                objDirectorySearcher.Dispose()
            End If
            objDirectoryEntry.Close()

        Catch ex As Exception
            LicenseManager.WriteToLogFile(LicenseManager.gstrProductLogFilePath, Err.Number, ex.Message, StringTable.TextAt30150Len30(), StringTable.TextAt22304Len22())
            MessageBox.Show(ex.Message, LicenseManager.gstrProductLongName + StringTable.TextAt21886Len10(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            ADObjectsListed = False
        Finally
            If objDirectorySearcher IsNot Nothing Then objDirectorySearcher.Dispose()
            If objDirectoryEntry IsNot Nothing Then objDirectoryEntry.Close()
            objDirectorySearcher = Nothing
            objDirectoryEntry = Nothing
            ListMatchingADObjects = ADObjectsListed
        End Try
    End Function

    ''' <summary>
    ''' Escapes the characters that have a meaning in an LDAP search filter
    ''' </summary>
    ''' <param name="value">Value to place in a search filter</param>
    ''' <returns>Escaped value</returns>
    ''' <remarks></remarks>
    Private Function EscapeLdapFilterValue(ByVal value As String) As String
        ' Nothing is returned unchanged, so the filter concatenation receives Nothing.
        If value Is Nothing Then
            Return value
        End If
        Dim objBuilder As New StringBuilder()
        For Each chrValue As Char In value
            ' Each filter metacharacter becomes a backslash and two hex digits, and every other
            ' character passes through. Example: "a*(b)" becomes "a\2a\28b\29", so user text
            ' cannot add wildcards or change the filter's grouping.
            Select Case chrValue
                Case "\"c
                    objBuilder.Append("\5c")
                Case "*"c
                    objBuilder.Append("\2a")
                Case "("c
                    objBuilder.Append("\28")
                Case ")"c
                    objBuilder.Append("\29")
                Case ChrW(0)
                    objBuilder.Append("\00")
                Case Else
                    objBuilder.Append(chrValue)
            End Select
        Next
        Return objBuilder.ToString()
    End Function

#End Region

End Class

End Namespace
