' Sorts the shared document collection behind lvDocs by one column at a time, runs timed document
' processing, and loads the current case's briefs into their own panel. Every sort handler follows
' the same order: stop the timers, mark the window busy, unbind lvDocs, quick-sort
' DocumentSorting.colDocuments in place over its whole index range, rebind, then call
' ResetAllSortButtons before switching that column's own buttons. Each column has Up, Down and
' Unsorted buttons that cycle Up to Down to Unsorted and back to Up, with one of the three visible
' after each click. The Unsorted step goes through SortOriginal, which reapplies the original
' order. Because the reset also clears the search fields, any sort drops the current search text,
' while ListBriefs either binds a case's briefs or falls back to the brief wizard when there are
' none.
Imports Microsoft.VisualBasic.FileIO.FileSystem

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32

Imports System.ComponentModel

Imports System.Drawing
Imports System.Drawing.Imaging

Imports System.Windows
Imports System.Windows.Controls

Partial Public Class DocMgrMain
    Inherits System.Windows.Window


    ''' <summary>
    ''' Leaving the classes submenu clears the selection in lvKHClasses; a SelectedIndex of -1 is
    ''' the WPF selector value for no selected item.
    ''' </summary>
    Private Sub lvDocs_SelectClassesSubMenu_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles lvDocs_SelectClassesSubMenu.MouseLeave
        lvKHClasses.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Passes False to KillMyTimers, where the sort handlers pass True. The verb handled comes from
    ''' the form-level field msPDVerb, so whatever value it holds when the timer fires decides what
    ''' DocumentHandler does.
    ''' </summary>
    Private Sub mdtProcessDocument_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mdtProcessDocument.Tick
        'Stop all timers to avoid overlap
        KillMyTimers(False)

        'Call this function to decide which verb to process
        DocumentHandler(msPDVerb)
    End Sub

    ''' <summary>
    ''' Ascending date sort and the first state of the date column's cycle: afterwards Up is hidden
    ''' and Down shown, so the next click on this column sorts descending.
    ''' </summary>
    Private Sub btnSortDateUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortDateUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        ' The list is unbound while the collection is reordered in place; rebinding the same
        ' collection afterwards makes lvDocs rebuild its rows in the new order instead of keeping
        ' the old ones.
        lvDocs.ItemsSource = Nothing

        ' Bounds are inclusive indices covering the whole collection, 0 to Count - 1; with ten
        ' documents that is 0 to 9, and with none it is 0 to -1.
        DocumentSorting.QuickSortDateUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ' The reset has to run before the two lines below, because it sets every column back to Up
        ' visible with Down and Unsorted hidden; run afterwards, it would undo this column's new
        ' state.
        ResetAllSortButtons()
        btnSortDateUp.Visibility = Windows.Visibility.Hidden
        btnSortDateDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending date sort, reached from the Down button shown after an ascending sort. After the
    ''' reset it hides Up and shows Unsorted, and Down is already hidden by the reset, so Unsorted
    ''' is the only date button left visible.
    ''' </summary>
    Private Sub btnSortDateDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortDateDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortDateDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortDateUp.Visibility = Windows.Visibility.Hidden
        btnSortDateUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Third state of the date cycle: restores the original order through SortOriginal, whose reset
    ''' brings the Up button back.
    ''' </summary>
    Private Sub btnSortDateUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortDateUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub

    ''' <summary>
    ''' Same sequence as the date sort, ordered through QuickSortDocUp; leaves Down as the document
    ''' column's visible button.
    ''' </summary>
    Private Sub btnSortDocUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortDocUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortDocUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortDocUp.Visibility = Windows.Visibility.Hidden
        btnSortDocDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending document sort; afterwards only btnSortDocUnsorted remains visible for this
    ''' column.
    ''' </summary>
    Private Sub btnSortDocDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortDocDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortDocDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortDocUp.Visibility = Windows.Visibility.Hidden
        btnSortDocUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Returns the document column to its Up state by restoring the original order.
    ''' </summary>
    Private Sub btnSortDocUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortDocUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub

    ''' <summary>
    ''' Ascending class sort through QuickSortClassUp; the class column's Down button becomes the
    ''' visible one.
    ''' </summary>
    Private Sub btnSortClassUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortClassUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortClassUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortClassUp.Visibility = Windows.Visibility.Hidden
        btnSortClassDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending class sort; after it the class column shows only its Unsorted button.
    ''' </summary>
    Private Sub btnSortClassDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortClassDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortClassDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortClassUp.Visibility = Windows.Visibility.Hidden
        btnSortClassUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Ends the class cycle by restoring the original order and showing Up again.
    ''' </summary>
    Private Sub btnSortClassUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortClassUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub

    ''' <summary>
    ''' Ascending action type sort; moves the action type column to its Down state.
    ''' </summary>
    Private Sub btnSortActionTypeUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortActionTypeUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortActionTypeUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortActionTypeUp.Visibility = Windows.Visibility.Hidden
        btnSortActionTypeDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending action type sort; hides Up and leaves Unsorted as the only action type button
    ''' shown.
    ''' </summary>
    Private Sub btnSortActionTypeDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortActionTypeDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortActionTypeDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortActionTypeUp.Visibility = Windows.Visibility.Hidden
        btnSortActionTypeUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Restores the original order, putting the action type column back at Up.
    ''' </summary>
    Private Sub btnSortActionTypeUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortActionTypeUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub

    ''' <summary>
    ''' Ascending process type sort; Down becomes the visible process type button.
    ''' </summary>
    Private Sub btnSortProcessTypeUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortProcessTypeUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortProcessTypeUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortProcessTypeUp.Visibility = Windows.Visibility.Hidden
        btnSortProcessTypeDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending process type sort; only the Unsorted button stays visible for this column.
    ''' </summary>
    Private Sub btnSortProcessTypeDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortProcessTypeDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortProcessTypeDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortProcessTypeUp.Visibility = Windows.Visibility.Hidden
        btnSortProcessTypeUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Back to the original order and the process type Up button.
    ''' </summary>
    Private Sub btnSortProcessTypeUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortProcessTypeUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub

    ''' <summary>
    ''' Ascending sort on the From column through QuickSortFromUp, then Down is shown.
    ''' </summary>
    Private Sub btnSortFromUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortFromUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortFromUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortFromUp.Visibility = Windows.Visibility.Hidden
        btnSortFromDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending From sort; Unsorted becomes the single visible From button.
    ''' </summary>
    Private Sub btnSortFromDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortFromDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortFromDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortFromUp.Visibility = Windows.Visibility.Hidden
        btnSortFromUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Restores the original order; the From column returns to Up.
    ''' </summary>
    Private Sub btnSortFromUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortFromUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub

    ''' <summary>
    ''' Ascending sort on the To column; Down is shown next.
    ''' </summary>
    Private Sub btnSortToUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortToUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortToUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortToUp.Visibility = Windows.Visibility.Hidden
        btnSortToDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending To sort; leaves only the Unsorted button for this column.
    ''' </summary>
    Private Sub btnSortToDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortToDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortToDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortToUp.Visibility = Windows.Visibility.Hidden
        btnSortToUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Restores the original order, so the To column shows Up again.
    ''' </summary>
    Private Sub btnSortToUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortToUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub

    ''' <summary>
    ''' Ascending Source sort; Down becomes the visible Source button.
    ''' </summary>
    Private Sub btnSortSourceUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortSourceUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortSourceUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortSourceUp.Visibility = Windows.Visibility.Hidden
        btnSortSourceDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending Source sort; only Unsorted remains visible for the Source column.
    ''' </summary>
    Private Sub btnSortSourceDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortSourceDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortSourceDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortSourceUp.Visibility = Windows.Visibility.Hidden
        btnSortSourceUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Restores the original order and the Source column's Up button.
    ''' </summary>
    Private Sub btnSortSourceUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortSourceUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub

    ''' <summary>
    ''' Ascending Subject sort; the Subject column moves to its Down state.
    ''' </summary>
    Private Sub btnSortSubjectUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortSubjectUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortSubjectUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortSubjectUp.Visibility = Windows.Visibility.Hidden
        btnSortSubjectDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending Subject sort; Unsorted becomes the only Subject button shown.
    ''' </summary>
    Private Sub btnSortSubjectDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortSubjectDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortSubjectDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortSubjectUp.Visibility = Windows.Visibility.Hidden
        btnSortSubjectUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Restores the original order, returning the Subject column to Up.
    ''' </summary>
    Private Sub btnSortSubjectUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortSubjectUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub

    ''' <summary>
    ''' Ascending Type sort; Down becomes the visible Type button.
    ''' </summary>
    Private Sub btnSortTypeUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortTypeUp.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortTypeUp(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortTypeUp.Visibility = Windows.Visibility.Hidden
        btnSortTypeDown.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Descending Type sort; afterwards the Type column shows only Unsorted.
    ''' </summary>
    Private Sub btnSortTypeDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortTypeDown.Click
        KillMyTimers(True)

        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortTypeDown(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
        btnSortTypeUp.Visibility = Windows.Visibility.Hidden
        btnSortTypeUnsorted.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Shared by every Unsorted button: sorts the collection back into its original order with
    ''' QuickSortOriginal over the full inclusive range 0 to Count - 1, then resets all columns to
    ''' their Up state. Unlike the other sort paths it sets no column-specific buttons after the
    ''' reset, so every column ends at Up.
    ''' </summary>
    Private Sub SortOriginal()
        KillMyTimers(True)
        BusyOrNot.SetBusy()

        lvDocs.ItemsSource = Nothing

        DocumentSorting.QuickSortOriginal(0, DocumentSorting.colDocuments.Count - 1)

        lvDocs.ItemsSource = DocumentSorting.colDocuments

        ResetAllSortButtons()
    End Sub

    ''' <summary>
    ''' Ends the Type cycle through SortOriginal, which shows the Type Up button again.
    ''' </summary>
    Private Sub btnSortTypeUnsorted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSortTypeUnsorted.Click
        KillMyTimers(True)

        SortOriginal()
    End Sub


    ''' <summary>
    ''' Puts every sortable column back to its starting state, Up visible with Down and Unsorted
    ''' hidden, so only the column just clicked shows a different button afterwards. Besides the
    ''' buttons it empties msSearch and both search text boxes and hides txtSearch, so each sort or
    ''' restore also clears any search text.
    ''' </summary>
    Private Sub ResetAllSortButtons()

        btnSortActionTypeUp.Visibility = Windows.Visibility.Visible
        btnSortActionTypeDown.Visibility = Windows.Visibility.Hidden
        btnSortActionTypeUnsorted.Visibility = Windows.Visibility.Hidden

        btnSortClassUp.Visibility = Windows.Visibility.Visible
        btnSortClassDown.Visibility = Windows.Visibility.Hidden
        btnSortClassUnsorted.Visibility = Windows.Visibility.Hidden

        btnSortDateUp.Visibility = Windows.Visibility.Visible
        btnSortDateDown.Visibility = Windows.Visibility.Hidden
        btnSortDateUnsorted.Visibility = Windows.Visibility.Hidden

        btnSortDocUp.Visibility = Windows.Visibility.Visible
        btnSortDocDown.Visibility = Windows.Visibility.Hidden
        btnSortDocUnsorted.Visibility = Windows.Visibility.Hidden

        btnSortFromUp.Visibility = Windows.Visibility.Visible
        btnSortFromDown.Visibility = Windows.Visibility.Hidden
        btnSortFromUnsorted.Visibility = Windows.Visibility.Hidden

        btnSortProcessTypeUp.Visibility = Windows.Visibility.Visible
        btnSortProcessTypeDown.Visibility = Windows.Visibility.Hidden
        btnSortProcessTypeUnsorted.Visibility = Windows.Visibility.Hidden

        btnSortToUp.Visibility = Windows.Visibility.Visible
        btnSortToDown.Visibility = Windows.Visibility.Hidden
        btnSortToUnsorted.Visibility = Windows.Visibility.Hidden

        btnSortSourceUp.Visibility = Windows.Visibility.Visible
        btnSortSourceDown.Visibility = Windows.Visibility.Hidden
        btnSortSourceUnsorted.Visibility = Windows.Visibility.Hidden

        btnSortSubjectUp.Visibility = Windows.Visibility.Visible
        btnSortSubjectDown.Visibility = Windows.Visibility.Hidden
        btnSortSubjectUnsorted.Visibility = Windows.Visibility.Hidden

        btnSortTypeUp.Visibility = Windows.Visibility.Visible
        btnSortTypeDown.Visibility = Windows.Visibility.Hidden
        btnSortTypeUnsorted.Visibility = Windows.Visibility.Hidden

        msSearch = ""
        txtSearch.Text = ""
        txtSearch.Visibility = Windows.Visibility.Hidden

        txtMainSearch.Text = ""
    End Sub

    ''' <summary>
    ''' Shows the plain Types, Docs and Classes buttons and hides their F counterparts, returning
    ''' each of the three pairs to its plain button.
    ''' </summary>
    Private Sub ResetAllFilterButtons()
        btnTypes.Visibility = Windows.Visibility.Visible
        btnTypesF.Visibility = Windows.Visibility.Hidden

        btnDocs.Visibility = Windows.Visibility.Visible
        btnDocsF.Visibility = Windows.Visibility.Hidden

        btnClasses.Visibility = Windows.Visibility.Visible
        btnClassesF.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Switches the main area from documents to the current case's briefs. Without a case code it
    ''' shows a warning and changes nothing. Otherwise it hides every document, brief and preview
    ''' panel first, then shows either the brief list or, when there are no briefs to show, the
    ''' brief wizard after BackToFirstBAGrid.
    ''' </summary>
    Private Sub ListBriefs()
        If String.IsNullOrEmpty(msCaseCode) Then

            MsgBox("Select a Case first", MsgBoxStyle.Exclamation, "Can't work with Briefs")

            Exit Sub
        End If
        'Begin fullscreen for briefs
        moCurrentSection = Nothing
        ' Section, section item and section selection are cleared together, so no section state
        ' picked earlier carries over into the newly loaded briefs.
        moCurrentSectionItem = Nothing
        moCurrentSectionSelection = Nothing
        gDocs.Visibility = Windows.Visibility.Hidden
        grdDocSearch.Visibility = Windows.Visibility.Hidden

        ribBrief.Visibility = Windows.Visibility.Collapsed
        gBriefs.Visibility = Windows.Visibility.Hidden

        ribBriefMaintenance.Visibility = Windows.Visibility.Collapsed
        gBriefWizard.Visibility = Windows.Visibility.Hidden
        gBriefMaintenance.Visibility = Windows.Visibility.Hidden
        gBriefGenerationWizard.Visibility = Windows.Visibility.Hidden
        ribBriefDragDrop.Visibility = Windows.Visibility.Collapsed
        ribBriefTemplates.Visibility = Windows.Visibility.Collapsed
        grdBriefSort.Visibility = Windows.Visibility.Hidden
        grdBriefActions.Visibility = Windows.Visibility.Hidden

        ' The preview is navigated to a blank page as well as hidden, and its grid column is set
        ' to zero width so the other columns take the freed space.
        wbPreview.Source = New Uri("about:blank")
        wbPreview.Visibility = Windows.Visibility.Hidden
        grdMainScreen.ColumnDefinitions(1).Width = New GridLength(0)
        ribPreview.Visibility = Windows.Visibility.Collapsed


        ' The SQL text is a named statement, CaseBriefs, built for the current case code.
        Dim strSQL As String = ResCode.GetSQLStatement("CaseBriefs", msCaseCode)
        ' Unbinding here means that if the method leaves early below, lvBriefs shows nothing
        ' instead of the previous case's briefs.
        If lvBriefs.ItemsSource IsNot Nothing Then
            lvBriefs.ItemsSource = Nothing
        End If
        Dim lstBriefs As New List(Of BriefInfo)

        'Get all briefs and bind them into the list
        Dim ds As DataSet = DBCode.GetDataSet(strSQL)
        ' Three cases lead to the wizard instead of the list: no DataSet at all, a DataSet without
        ' tables, and a first table with no rows. Each one returns before the brief list panel is
        ' shown.
        If ds IsNot Nothing Then
            'If the case has no briefs yet, go to the first panel
            If ds.Tables.Count = 0 Then
                ds.Dispose()
                ds = Nothing
                BackToFirstBAGrid()
                gBriefWizard.Visibility = Windows.Visibility.Visible
                Exit Sub
            Else
                If ds.Tables(0).Rows.Count = 0 Then
                    ds.Dispose()
                    ds = Nothing
                    BackToFirstBAGrid()
                    gBriefWizard.Visibility = Windows.Visibility.Visible
                    Exit Sub
                End If
            End If

            ' One BriefInfo per row, added in the order the query returns the rows.
            For Each oRow In ds.Tables(0).Rows
                Dim oBrief As New BriefInfo

                oBrief.ID = oRow.Item("ID")

                ' TITLE and DESCRIPTION go through ToString, so a DBNull in either becomes an
                ' empty string; the other columns are assigned without that step.
                oBrief.TITLE = oRow.item("TITLE").ToString()
                oBrief.DESCRIPTION = oRow.item("DESCRIPTION").ToString()
                oBrief.Finalised = oRow.item("Finalised")
                ' Finalised chooses which of the two indicators is visible: 0 shows the open one
                ' and collapses the closed one, and any other value, for example 1, does the
                ' reverse.
                If oBrief.Finalised = 0 Then
                    oBrief.ShowAsClosed = Windows.Visibility.Collapsed
                    oBrief.ShowAsOpen = Windows.Visibility.Visible
                Else
                    oBrief.ShowAsClosed = Windows.Visibility.Visible
                    oBrief.ShowAsOpen = Windows.Visibility.Collapsed
                End If
                oBrief.CreationDate = oRow.item("CreationDate")
                oBrief.PublishDate = oRow.item("PublishDate")
                oBrief.Location = oRow.item("Location")
                oBrief.Author = oRow.item("Author")
                lstBriefs.Add(oBrief)
            Next
        Else
            BackToFirstBAGrid()
            gBriefWizard.Visibility = Windows.Visibility.Visible
            Exit Sub
        End If

        ' No brief in the freshly bound list is selected yet, so the settings, delete, lock,
        ' generate and open actions all start disabled, with their icons dimmed to one third
        ' opacity.
        gBriefs.Visibility = Windows.Visibility.Visible
        ribBriefMaintenance.Visibility = Windows.Visibility.Visible
        imgBriefSettings.Opacity = 0.33
        btnBriefSettings.IsEnabled = False
        imgBriefDelete.Opacity = 0.33
        btnBriefDelete.IsEnabled = False
        lvBriefs_DeleteBrief.IsEnabled = False

        grdBriefActions.Visibility = Windows.Visibility.Visible

        btnBriefLock2.Visibility = Windows.Visibility.Visible
        imgBriefLock2.Opacity = 0.33
        btnBriefLock2.IsEnabled = False

        ' Lock is shown and Unlock hidden, so the lock pair starts in its Lock state.
        btnBriefUnlock2.Visibility = Windows.Visibility.Hidden

        btnBriefGenerate2.Visibility = Windows.Visibility.Visible
        imgBriefGenerate2.Opacity = 0.33
        btnBriefGenerate2.IsEnabled = False

        btnBriefOpen2.Visibility = Windows.Visibility.Visible
        imgBriefOpen2.Opacity = 0.33
        btnBriefOpen2.IsEnabled = False

        ' Bound only after every row has been read, so an error inside the loop leaves lvBriefs
        ' unbound.
        lvBriefs.ItemsSource = lstBriefs

        ' The DataSet is released once the list is built; the early exits above release it too,
        ' except on the path where GetDataSet returned Nothing.
        ds.Dispose()
        ds = Nothing
    End Sub


    ''' <summary>
    ''' Menu entry on the document list that opens the briefs of the current case.
    ''' </summary>
    Private Sub lvDocs_Briefs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles lvDocs_Briefs.Click
        ListBriefs()
    End Sub


End Class
