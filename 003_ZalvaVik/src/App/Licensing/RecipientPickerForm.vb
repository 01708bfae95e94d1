Imports System.DirectoryServices
Imports System.Threading
Imports ZalvaVik

Namespace App.Licensing
Friend Class RecipientPickerForm

    Private WithEvents bkgSearch As New DirectoryQuery

#Region " Private Members "
    ''' <summary>
    ''' This flag guards Activated so the first search runs once, not each time the dialog regains
    ''' focus.
    ''' </summary>
    Private mblnControlsLoaded As Boolean
    Private mcolItems As System.Collections.ObjectModel.Collection(Of RecipientSelectionInfo)

    ' Private variable to store the selected object.
    Private mstrAttribute As String

    ''' <summary>
    ''' The value is placed directly after the LDAP prefix, so it must be a host with an optional
    ''' ":port".
    ''' </summary>
    Private DesignatedServernameWithPortNo As String
    Private DesignatedOrganizationName As String

    Private DesignatedRecipientObjectClassName As String

    Private mstrUserName As String
    Private mstrPassword As String

    Private strSpecifications As String
    Private mstrPickerDialogText As String
    Private mstrPickerDialogDesc As String

    ' Directory property names the search loads and reads. Their texts are not in the tree, so,
    ' like a StringTable member whose slice is unknown, they are Nothing.
    Private Const adsGroup As String = Nothing
    Private Const adsUser As String = Nothing
    Private Const adsName As String = Nothing

    Private mstrADsPath As String
    Private mstrADsPathFilter As String

    ''' <summary>
    ''' Results wait here before being added to the list in batches. The field is Nothing when no
    ''' results are pending.
    ''' </summary>
    Private Items() As ListViewItem
    ''' <summary>
    ''' A new thread is created for each search. An earlier thread is only told to stop through
    ''' ISThreadStoped.
    ''' </summary>
    Private thThread As Thread
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Designated Constructor; instantiates an object picker dialog to support 
    ''' domain searches.
    ''' </summary>
    ''' <param name="strServerNameWithPortNo"></param>
    ''' <param name="strOrganizationName"></param>
    ''' <param name="strRecipientObjectClassName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <param name="lngHandle"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal strServerNameWithPortNo As String, _
                    ByVal strOrganizationName As String, _
                    ByVal strRecipientObjectClassName As String, _
                    ByVal strUserName As String, _
                    ByVal strPassword As String, _
                    ByVal lngHandle As Long)

        ' This call is required by Windows Form Designer.
        InitializeComponent()

        DesignatedServernameWithPortNo = strServerNameWithPortNo
        DesignatedOrganizationName = strOrganizationName
        DesignatedRecipientObjectClassName = strRecipientObjectClassName
        mstrUserName = strUserName
        mstrPassword = strPassword

    End Sub

    ''' <summary>
    ''' Overloaded Constructor; instantiates an object picker dialog to support domain
    ''' searches.
    ''' </summary>
    ''' <param name="strServerNameWithPortNo"></param>
    ''' <param name="strOrganizationName"></param>
    ''' <param name="strRecipientObjectClassName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <param name="strSpecification"></param>
    ''' <param name="strPickerDialogText"></param>
    ''' <param name="strPickerDialogDesc"></param>
    ''' <param name="lngHandle"></param>
    ''' <param name="strAdsPath"></param>
    ''' <param name="strAdsPathFilter"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal strServerNameWithPortNo As String, _
                    ByVal strOrganizationName As String, _
                    ByVal strRecipientObjectClassName As String, _
                    ByVal strUserName As String, _
                    ByVal strPassword As String, _
                    ByVal strSpecification As String, _
                    ByVal strPickerDialogText As String, _
                    ByVal strPickerDialogDesc As String, _
                    ByVal lngHandle As Long, _
                    Optional ByVal strAdsPath As String = Nothing, _
                    Optional ByVal strAdsPathFilter As String = Nothing)

        'This call is required by Windows Form Designer.
        InitializeComponent()

        DesignatedServernameWithPortNo = strServerNameWithPortNo
        DesignatedOrganizationName = strOrganizationName
        DesignatedRecipientObjectClassName = strRecipientObjectClassName
        mstrUserName = strUserName
        mstrPassword = strPassword
        strSpecifications = strSpecification
        mstrPickerDialogText = strPickerDialogText
        mstrPickerDialogDesc = strPickerDialogDesc
        mstrADsPath = strAdsPath
        mstrADsPathFilter = strAdsPathFilter

    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' If the dialog was accepted, contains the collection of items selected by the 
    ''' user.  Otherwise, the value of this property is Nothing.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RecipientObjectsInfo() As System.Collections.ObjectModel.Collection(Of RecipientSelectionInfo)
        Get
            ' This stays Nothing until OK is pressed with a selection, unless a caller set it.
            Return mcolItems
        End Get
        Set(ByVal value As System.Collections.ObjectModel.Collection(Of RecipientSelectionInfo))
            mcolItems = value
        End Set
    End Property
#End Region

#Region " Event Listeners "
    Private Delegate Sub ObjectFoundHandler(ByVal ObjectName As String, ByVal ObjectPath As String)
    Private Delegate Sub UpdateListHandler()

    ''' <summary>
    ''' Handles the click event of the OK Button.  If one or more entries are 
    ''' selected in the listview, the selected objects are added to the collection
    ''' of ADObjects.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim objRSI As RecipientSelectionInfo
        Dim recipientListItem As ListViewItem
        ' With nothing selected, the dialog stays open and the collection is left unchanged.
        If RecipientsListview.SelectedItems.Count > 0 Then
            ' Each accepted OK replaces the collection; it is not appended to.
            mcolItems = Nothing
            mcolItems = New System.Collections.ObjectModel.Collection(Of RecipientSelectionInfo)

            For Each recipientListItem In RecipientsListview.SelectedItems
                objRSI = New RecipientSelectionInfo
                objRSI.Name = recipientListItem.Text
                ' SubItems(1) is the path column that AddRecipient adds after the name.
                objRSI.ObjectPath = recipientListItem.SubItems(1).Text
                mcolItems.Add(objRSI)
                ' removing objRSI
                objRSI = Nothing
            Next

            ' DialogResult is set before Close so ShowDialog returns OK.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            ExitSearch()
            Me.Close()
        Else
            MessageBox.Show("Select an item in the list and press OK", "Select Recipient Object(s)", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
    End Sub

    ''' <summary>
    ''' Handles the click event of the Cancel Button.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' The search is flagged to stop before the form closes. FormClosing also stops it for
        ' closes through the title bar.
        ExitSearch()
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' Starts the first search when the dialog is activated.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub searchDialog_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        'Verifies if the controls are loaded.
        If mblnControlsLoaded = False Then

            'Sets the value to true so this would not repeat itself.
            mblnControlsLoaded = True

            'Show progress bar.
            Me.ProgressBar.Visible = True

            'Show the items.
            SearchGC(String.Empty)

        End If

    End Sub

    ''' <summary>
    ''' Creates the listview.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateListView()
        With Me.RecipientsListview
            .Items.Clear()
            .Columns.Clear()

            ' setting
            .View = View.Details
            .LabelEdit = False
            .HideSelection = False
            .FullRowSelect = True
            ' MultiSelect lets OK return more than one recipient.
            .MultiSelect = True

            .SmallImageList = Me.imgListReports


            ' columns
            .Columns.Add("", "Account Name", 150)
            .Columns.Add("", "Recipient Path", 200)

        End With
    End Sub

    ''' <summary>
    ''' Goes to the Active Directory and gets the entries from GC and sort them.
    ''' </summary>
    ''' <param name="strFilterText"></param>
    ''' <remarks></remarks>
    Private Sub SearchGC(ByVal strFilterText As String)
        Dim strFilter As String = String.Empty
        Dim strGCPath As String = String.Empty
        Dim strSearchBasePath As String = String.Empty
        Dim strSearchBaseDN As String = String.Empty
        Dim deDomain As DirectoryEntry = Nothing

        Try

            ' Without a recipient class no filter can be built, so no search starts.
            If String.IsNullOrEmpty(DesignatedRecipientObjectClassName) Then
                MessageBox.Show("Unable to execute query. No recipient object specified.", gstrProductLongName & " - Select recipients", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            'Builds the LDAP query.
            strFilter = GetLDAPFilterString(DesignatedRecipientObjectClassName)

            'Add sFilterText property specified by user.
            If Not String.IsNullOrEmpty(strFilterText) Then
                ' The term is inserted before the filter's last character, so the filter must end
                ' with the ")" that closes its outer clause. For a filter such as
                ' "(&(objectClass=user))" and the term "(attr=*ab*)", the result is
                ' "(&(objectClass=user)(attr=*ab*))".
                strFilter = strFilter.Insert(strFilter.Length - 1, strFilterText)
            End If

            'Search filter constructed; now set the filter path.
            If Not String.IsNullOrEmpty(strFilter) Then

                ' Uses GC.
                strGCPath = StringTable.ServerRootDsePrefix() & DesignatedServernameWithPortNo & "/rootDSE"

                ' If succeed in connecting to GC, get base path and base dn and try to bind to the base patch; otherwise exit.
                If OpenDirectoryEntryObject(strGCPath, mstrUserName, mstrPassword, AuthenticationTypes.Secure, deDomain) Then

                    'Gets the base path.
                    strSearchBasePath = deDomain.Properties("defaultNamingContext")(0).ToString

                    ' An empty naming context ends the search silently. The controls were not yet
                    ' disabled, so they stay usable.
                    If Not String.IsNullOrEmpty(strSearchBasePath) Then

                        ' The search is rebound from rootDSE to the default naming context on the
                        ' same server. For example, "dc01:3268" with "DC=corp,DC=local" gives a
                        ' root path ending in "dc01:3268/DC=corp,DC=local".
                        strGCPath = StringTable.ServerRootDsePrefix() & DesignatedServernameWithPortNo & "/" & strSearchBasePath

                        'must close deDomain and set to nothing before continuing to avoide error "RootDse" on Set deDomain = gcGetObject(strGCPath) - they are different objects
                        deDomain.Close()
                        deDomain = Nothing

                        'Try to bind to the base path; if success apply search criteria.
                        'Sets the LDAP filter string and then sets the path.
                        ExitSearch()
                        bkgSearch = New DirectoryQuery
                        With bkgSearch

                            .RootPath = strGCPath
                            .FilterString = strFilter
                            If Not String.IsNullOrEmpty(mstrUserName) Then
                                .UserID = mstrUserName
                                .Password = mstrPassword
                                .IntegratedAuthentication = True
                            End If

                            ' for the new search
                            RecipientsListview.Items.Clear()
                            Items = Nothing
                            SelectedObjectLabel.Text = String.Empty

                            'The Maximum number of items to return while searching.
                            .PageSize = 1000

                            'Add the properties to load.
                            .PropertiesToLoad = New String() {adsGroup, adsUser, adsName, "objectclass"}

                            'To enable and disable some controls while running search.
                            ControlsEnabler(False)

                            'starting search
                            thThread = New Thread(AddressOf bkgSearch.StartSearch)
                            thThread.Start()
                        End With
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If

            End If

        Catch excError As Exception

            ' Log the error number, error message, component name (module and function), and warning message to the log file.
            WriteToLogFile(gstrProductLogFilePath, Err.Number, excError.Message, "RecipientPickerForm", "SearchGC")

            ' Show Error message to the user.
            MessageBox.Show(excError.Message, gstrProductLongName & " - Select recipients", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            If deDomain IsNot Nothing Then
                deDomain.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Enables and disables the controls.
    ''' </summary>
    ''' <param name="blnEnable"> whether to enable or disables the controls</param>
    ''' <remarks></remarks>
    Private Sub ControlsEnabler(ByVal blnEnable As Boolean)
        'Searches and status:
        SearchTextbox.Enabled = blnEnable
        FindNowButton.Enabled = blnEnable

        'Sets the text on the stop button
        If Not blnEnable Then
            ' ClearButton_Click compares this text to "Stop" to decide what the button does, so
            ' both places must change together.
            ClearButton.Text = "Stop"
            ProgressLabel.Text = "Counting objects... (Press Stop if you don't want to wait)"
            ProgressBar.Visible = True
        Else
            ClearButton.Text = "Clear"
            ProgressBar.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Adds the new object name and path in a new ListViewItem.
    ''' </summary>
    ''' <param name="sr">A search result handed by the bkgSearch event</param>
    ''' <remarks></remarks>
    Private Sub ObjectReaderOnResultFound(ByVal sr As System.DirectoryServices.SearchResult) Handles bkgSearch.ResultFound
        Dim recipientListItem As ListViewItem
        Dim strRecipientName As String
        Dim strRecipientPath As String
        recipientListItem = New ListViewItem
        strRecipientName = String.Empty
        strRecipientPath = String.Empty

        'Verifies if the search result has the necessary properties.
        If sr.Properties.Contains(adsName) And sr.Properties.Contains(adsGroup) Then

            'Adds the users to the RecipientsListview
            If Not String.IsNullOrEmpty(sr.Properties(adsName)(0).ToString) Then
                strRecipientName = sr.Properties(adsName)(0).ToString
            Else
                ' The adsUser value is used only when the name value is empty.
                strRecipientName = sr.Properties(adsUser)(0).ToString
            End If

            'Gets the value of object's Path
            strRecipientPath = sr.Properties(adsGroup)(0).ToString

            ' Invokes the delegate to put the object in the RecipientsListview.
            Invoke(New ObjectFoundHandler(AddressOf AddRecipient), New Object() {strRecipientName, strRecipientPath})
        End If
    End Sub

    ''' <summary>
    ''' Make a new ListViewItem with the SearchResult and move the buffered
    ''' items to the listview at each 300th result.
    ''' </summary>
    ''' <param name="ObjectName"></param>
    ''' <param name="ObjectPath"></param>
    ''' <remarks></remarks>
    Private Sub AddRecipient(ByVal ObjectName As String, ByVal ObjectPath As String)
        Dim recipientListItem As ListViewItem
        recipientListItem = New ListViewItem

        If Items Is Nothing Then
            ReDim Preserve Items(0)
            recipientListItem.Text = ObjectName
            ' The icon shows only when the class name matches a key in imgListReports, such as
            ' "User" or "Mailbox". Otherwise the item has no icon.
            recipientListItem.ImageKey = DesignatedRecipientObjectClassName
            recipientListItem.SubItems.Add(ObjectPath)
            Items(Items.GetUpperBound(0)) = recipientListItem
        Else
            ReDim Preserve Items(Items.GetUpperBound(0) + 1)
            recipientListItem.Text = ObjectName
            recipientListItem.ImageKey = DesignatedRecipientObjectClassName
            recipientListItem.SubItems.Add(ObjectPath)
            Items(Items.GetUpperBound(0)) = recipientListItem
            ' The buffer is flushed when it holds 300 items (upper bound 299). Items is then reset
            ' to Nothing, so the next result starts a new buffer through the first branch.
            If Items.GetUpperBound(0) >= 299 Then
                Me.RecipientsListview.Items.AddRange(Items)
                ' The count shown here rises in steps of 300 while the search runs. The final
                ' count is written in addListviewItems.
                ProgressLabel.Text = Me.RecipientsListview.Items.Count & " Object(s) found"
                Items = Nothing
            End If
        End If
        recipientListItem = Nothing
    End Sub

    ''' <summary>
    ''' RecipientsListview gets loaded after search is complete, adjusts their display, 
    ''' and sets the first item selected.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddRecipientListview() Handles bkgSearch.SearchCompleted
        Dim Delegated As New UpdateListHandler(AddressOf addListviewItems)
        ' Invoke waits for the list to be filled before the completion handler returns.
        Me.Invoke(Delegated)
    End Sub

    Private Sub addListviewItems()
        Me.ProgressBar.Visible = False

        'Move all items to the RecipientsListview if anything is left in items after search is complete
        If Not Items Is Nothing Then
            ' This holds any leftover results (fewer than 300) that never reached a flush.
            Me.RecipientsListview.Items.AddRange(Items)
            ProgressLabel.Text = RecipientsListview.Items.Count & " Object(s) found"
            ' kill items
            Items = Nothing
        End If

        'Gives notice when there are no items to display
        If Me.RecipientsListview.Items.Count = 0 Then
            ' NoDataLabel was added to Controls after the list, so it sits below it. BringToFront
            ' is needed to show it over the list.
            Me.NoDataLabel.Visible = True
            Me.NoDataLabel.BringToFront()
            ProgressLabel.Text = String.Empty
        Else
            'Sets the cursor on the top of the RecipientsListview and select the first item.
            ' This addiontional line to control the listview with keyboard
            Me.RecipientsListview.Items.Item(0).Selected = True
            Me.NoDataLabel.Visible = False
            ' The label is sent back so it cannot cover the list.
            Me.NoDataLabel.SendToBack()
        End If

        'Enables the controls.
        ControlsEnabler(True)
    End Sub

    ''' <summary>
    ''' Called when the object is closed.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub searchDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ExitSearch()
    End Sub

    ''' <summary>
    ''' Calls the CreatListView to load and build the listview.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub searchDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        CreateListView()

    End Sub

    ''' <summary>
    ''' Event raised when the user changes the selection within the 
    ''' recipients ListView control.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lvRecipients_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RecipientsListview.SelectedIndexChanged
        ' SelectedIndexChanged fires on each selection change, so the count and the OK state track
        ' the list directly.
        SelectedObjectLabel.Text = RecipientsListview.SelectedItems.Count & " Object(s) selected"

        ' Enables or disables OK_Button.
        OK_Button.Enabled = RecipientsListview.SelectedItems.Count > 0

    End Sub

    ''' <summary>
    ''' Runs the method when the vbkeyReturn key is pressed while typing
    ''' a search term and the FindNowButton is pressed or clicked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FindNowButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindNowButton.Click
        Dim strFilterText As String = String.Empty
        'Stop all threads
        ExitSearch()
        NoDataLabel.Visible = False

        If Not String.IsNullOrEmpty(SearchTextbox.Text) Then
            ' The backslash is escaped first so the "\" in "\28", "\29" and "\00" is not escaped
            ' again. For example, "a(b" becomes "*a\28b*" in the name term. "*" is not escaped, so
            ' it still acts as a wildcard.
            strFilterText = "(" & adsName & "=*" & SearchTextbox.Text.Trim.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00") & "*)"
            Me.ProgressBar.Visible = True
        End If
        SearchGC(strFilterText)
    End Sub

    ''' <summary>
    ''' If Enter is pressed, the FindNowButton_Click will be called
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SearchTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SearchTextbox.KeyPress
        If e.KeyChar = Chr(Keys.Enter) Then
            FindNowButton_Click(FindNowButton, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' The ClearList is run when Clear button is clicked.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ClearButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearButton.Click

        ' The same button means Stop or Clear, depending on the text ControlsEnabler gives it. The
        ' mode is read back from that text.
        If ClearButton.Text.ToLower = "Stop".ToLower Then
            ExitSearch()
            ' On Stop, the results buffered so far are still moved into the list and counted.
            addListviewItems()

            'Switch from Stop to Clear
            ControlsEnabler(True)
        Else
            'Clears the textbox and populates all items in the RecipientsListview.
            SearchTextbox.Clear()
            ' An empty search box gives an empty filter term, so the full unfiltered list is
            ' loaded again.
            FindNowButton_Click(FindNowButton, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Stops the thread by setting ISThreadStoped to true
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ExitSearch()
        bkgSearch.ISThreadStoped = True
    End Sub

#End Region
End Class
End Namespace
