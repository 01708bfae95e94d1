Imports System.DirectoryServices

Namespace ZalvaVik
    ''' <summary>
    ''' The "check names" picker: lists the directory entries found for a name; a double click or
    ''' Enter on one takes its name, Escape closes without a choice.
    ''' </summary>
    Friend Class UserSelectionForm
        Inherits Form

        ''' <summary>
        ''' WithEvents lets the Handles clause below attach the DoubleClick handler to this list.
        ''' </summary>
        Private WithEvents lstNames As New ListBox()

        ''' <summary>
        ''' Filled only by TakeSelectedName, so it keeps its previous value when the dialog is
        ''' cancelled or nothing is selected.
        ''' </summary>
        Public Property UserDisplayName As String
        Public Property ISDeleteThisList As Boolean
        ''' <summary>
        ''' Read once, when the form loads; Nothing leaves the list empty.
        ''' </summary>
        Public Property SearchResultCollection As SearchResultCollection
        Public Property ToAddressName As String

        Public Sub New(ByVal LanguageCode As Short)
            lstNames.Dock = DockStyle.Fill
            Controls.Add(lstNames)
            StartPosition = FormStartPosition.CenterParent
            ' With KeyPreview on, the form's KeyDown sees Enter and Escape even while the list has
            ' focus.
            KeyPreview = True
        End Sub

        Private Sub UserSelectionForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            Text = ToAddressName
            If SearchResultCollection Is Nothing Then Exit Sub
            For Each result As SearchResult In SearchResultCollection
                ' Entries without this property are skipped; for the others, only the property's
                ' first value is listed.
                If result.Properties.Contains(App.Licensing.StringTable.DecodeAt20338Len4()) Then
                    lstNames.Items.Add(result.Properties(App.Licensing.StringTable.DecodeAt20338Len4())(0).ToString())
                End If
            Next
        End Sub

        Private Sub TakeSelectedName()
            ' With no selection, Enter or a double click does nothing and the dialog stays open.
            If lstNames.SelectedItem Is Nothing Then Exit Sub
            UserDisplayName = lstNames.SelectedItem.ToString()
            ' Setting DialogResult closes the form when it is shown modally.
            DialogResult = DialogResult.OK
        End Sub

        Private Sub lstNames_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstNames.DoubleClick
            TakeSelectedName()
        End Sub

        Private Sub UserSelectionForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
            If e.KeyCode = Keys.Enter Then
                TakeSelectedName()
            ElseIf e.KeyCode = Keys.Escape Then
                DialogResult = DialogResult.Cancel
            End If
        End Sub
    End Class
End Namespace
