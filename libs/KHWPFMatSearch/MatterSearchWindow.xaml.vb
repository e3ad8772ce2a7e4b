Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' The dialog of MatSearch.AdvancedMatterSearch: search text, "Only my matters", the matters found, OK and
''' Cancel. OK or a double click chooses the selected matter; the dialog result is then True.
''' </summary>
Partial Public Class MatterSearchWindow

    Private moSearch As MatSearch
    Private msHandler As String

    ''' <summary>The chosen matter; Nothing until OK.</summary>
    Public Property SelectedMatter As MatterListEntry

    Public Sub New(oSearch As MatSearch, sHandler As String, sSearch As String, bMyMattersOnly As Boolean)
        InitializeComponent()
        moSearch = oSearch
        msHandler = sHandler
        chkMyMatters.IsChecked = bMyMattersOnly
        ' Without a handler code there is nothing to limit the search to.
        chkMyMatters.IsEnabled = Not String.IsNullOrEmpty(sHandler)
        txtSearch.Text = sSearch
        If sSearch <> "" Then RunSearch()
        txtSearch.Focus()
    End Sub

    ''' <summary>
    ''' Lists the matters that contain the search text; a failure shows its message in the status line.
    ''' </summary>
    Private Sub RunSearch()
        Dim colFound As List(Of MatterListEntry)

        lvResults.ItemsSource = Nothing
        Try
            Mouse.OverrideCursor = Cursors.Wait
            colFound = moSearch.FindMatters(txtSearch.Text.Trim(), If(chkMyMatters.IsChecked = True, msHandler, ""))
            lvResults.ItemsSource = colFound
            lblStatus.Text = colFound.Count & " matter(s) found"
            If colFound.Count > 0 Then lvResults.SelectedIndex = 0
        Catch ex As Exception
            lblStatus.Text = "Search failed: " & ex.Message
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Private Sub ChooseSelected()
        If lvResults.SelectedItem Is Nothing Then Return
        SelectedMatter = CType(lvResults.SelectedItem, MatterListEntry)
        DialogResult = True
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        RunSearch()
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        If e.Key = Key.Enter Then
            e.Handled = True
            RunSearch()
        End If
    End Sub

    Private Sub lvResults_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lvResults.SelectionChanged
        btnOK.IsEnabled = lvResults.SelectedItem IsNot Nothing
    End Sub

    Private Sub lvResults_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvResults.MouseDoubleClick
        ChooseSelected()
    End Sub

    Private Sub lvResults_KeyDown(sender As Object, e As KeyEventArgs) Handles lvResults.KeyDown
        If e.Key = Key.Enter Then
            e.Handled = True
            ChooseSelected()
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ChooseSelected()
    End Sub

End Class
