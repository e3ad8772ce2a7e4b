' Loads and shows the document list for the current case in the DocMgrMain window, and handles the
' filter, search and cancel controls around that list. A one-shot tick of mdtListDocuments runs
' one query that returns four tables: document classes, document types, a total count and the
' document rows. From these it fills the class and type combo boxes, builds a DocumentListItem for
' each row, and links non-mail items to the e-mail that shares their action. It keeps only the
' rows that match the search box, then binds DocumentSorting.colDocuments to lvDocs. Search
' key-ups clear mbReloadClassesAndTypes before calling ListDocuments, so the next listing keeps
' the combo boxes and the stored total. DocumentEmail records a verb and starts a separate
' dispatcher timer.
Option Explicit On

Imports System.ComponentModel
Imports System.Security
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Drawing

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' Does one full listing for each start of mdtListDocuments, using the shared state
    ''' msCurrentHandler, msCaseCode, msClassFilter, msTypeFilter, msSearch and
    ''' mbReloadClassesAndTypes. Each table is read inside its own Try, so a bad value in one table
    ''' stops only that table's loop and keeps the items added before it.
    ''' </summary>
    Private Sub mdtListDocuments_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtListDocuments.Tick

        ' Stopping and dropping the timer first means this handler does not fire again until
        ' something starts a new timer. Failures here are ignored.
        If Not (mdtListDocuments Is Nothing) Then
            Try
                mdtListDocuments.Stop()
            Catch ex As Exception

            End Try
            Try
                mdtListDocuments = Nothing
            Catch ex As Exception

            End Try
        End If

        Call KillMyTimers(True)

        Call BackToFirstGrid()

        msTempFolder = CreateATempFolder(True)

        Dim nCheck As Integer
        Dim ds As DataSet = Nothing
        Dim dr As DataRow
        Dim dt As DataTable
        ' The statement is built with the fixed arguments "1", "999999" and "0" besides the
        ' handler, case, filters and search. Tables 0 to 3 of the result are read as classes,
        ' types, total count and document rows.
        Dim sProc As String = ResCode.GetSQLStatement("GetDocumentsPage", msCurrentHandler, msCaseCode, "1", "999999", "0", msClassFilter, msTypeFilter, msSearch)
        Dim colActionItems As Collection
        ' Maps the key "ACTION" plus an ActionID to a Collection of the DocumentListItems that
        ' share that action. It is used after the row loop to set the attached-to links.
        Dim colActionGroups As New Collection
        Dim bStrippedPrefix As Boolean

        Call BusyOrNot.SetBusy()

        ' The list is unbound while it is rebuilt. DocumentSorting.colDocuments is then replaced
        ' with a new list, not cleared.
        Me.lvDocs.ItemsSource = Nothing

        DocumentSorting.colDocuments = New List(Of DocumentListItem)

        ' If the query fails, its error is shown and ds stays Nothing. The class and type lists
        ' then come back empty, mnTotalDocsFound keeps its previous value and no documents are
        ' listed.
        Try
            ds = GetDataSet(sProc)
            If ds Is Nothing Then MsgBox("Cannot list documents: " & msLastError, MsgBoxStyle.Exclamation, "Cannot list documents")
        Catch ex As Exception

        End Try

        Dim oDocumentClass As ClassSelection
        Dim oDocumentType As TypeSelection

        ' True means a full reload: the combos are rebuilt from tables 0 and 1, and
        ' mnTotalDocsFound is reset from table 2. False, as set by the search key-up, keeps both
        ' combos and the total from the last full reload.
        If mbReloadClassesAndTypes = True Then

            Call ResetAllSortButtons()

            ' mbClearing is True only while both combo sources are being set to Nothing.
            mbClearing = True

            Me.cboClasses.ItemsSource = Nothing

            Me.cboTypes.ItemsSource = Nothing

            mbClearing = False

            colDocumentClasses = New List(Of ClassSelection)

            Try
                If Not (ds Is Nothing) Then

                    dt = ds.Tables(0)
                    For Each dr In dt.Rows

                        oDocumentClass = New ClassSelection

                        oDocumentClass.IsSelected = False
                        oDocumentClass.EvlavelClass = 0
                        oDocumentClass.IMClass = 0
                        ' A column value that cannot be assigned throws here and ends the class
                        ' loop, so only the classes read before it are listed.
                        oDocumentClass.ClassCode = dr("ClassCode")
                        oDocumentClass.Description = dr("ClassDescription")
                        colDocumentClasses.Add(oDocumentClass)

                    Next

                End If
            Catch ex As Exception

            End Try

            colDocumentTypes = New List(Of TypeSelection)

            Try
                If Not (ds Is Nothing) Then

                    dt = ds.Tables(1)
                    For Each dr In dt.Rows

                        oDocumentType = New TypeSelection

                        oDocumentType.IsSelected = False
                        oDocumentType.Description = dr("Type")
                        oDocumentType.Filter = dr("Filter")
                        colDocumentTypes.Add(oDocumentType)

                    Next

                End If
            Catch ex As Exception

            End Try

            ' Both combos are bound only after both lists are complete. On a failed query they are
            ' bound to empty lists.
            Me.cboClasses.ItemsSource = colDocumentClasses

            Me.cboTypes.ItemsSource = colDocumentTypes

            Try
                If Not (ds Is Nothing) Then

                    dt = ds.Tables(2)
                    For Each dr In dt.Rows

                        ' Val reads the leading number, so "40" gives 40. A conversion that fails
                        ' leaves the total at 0, which shows as "no". If the table has several
                        ' rows, the last one wins.
                        mnTotalDocsFound = 0
                        Try
                            mnTotalDocsFound = Val(dr("totaldocs"))
                        Catch ex As Exception

                        End Try

                        Try
                            If mnTotalDocsFound = 0 Then
                                Me.lblDocsFound.Content = "no"
                            Else
                                Me.lblDocsFound.Content = mnTotalDocsFound.ToString
                            End If
                            Me.lblFiltered.Visibility = Windows.Visibility.Collapsed
                        Catch ex As Exception

                        End Try

                    Next

                End If
            Catch ex As Exception

            End Try

        Else

            Try
                If Not (ds Is Nothing) Then

                    dt = ds.Tables(2)
                    For Each dr In dt.Rows

                        ' With a total of 40 and a table count of "5" this shows "5 of 40". The
                        ' label is set again after the rows are read, from the number of rows that
                        ' pass the search box.
                        If dr("totaldocs").ToString = "0" Then
                            Me.lblDocsFound.Content = "none of " & mnTotalDocsFound.ToString
                        Else
                            Me.lblDocsFound.Content = dr("totaldocs").ToString & " of " & mnTotalDocsFound.ToString
                        End If
                        Me.lblFiltered.Visibility = Windows.Visibility.Visible

                    Next
                End If
            Catch ex As Exception

            End Try

        End If

        If Not (ds Is Nothing) Then

            Try
                nCheck = 0
                ' nCheck numbers the rows 1, 2, 3 and so on in query order. It is stored as
                ' OriginalOrder so the query order can be restored.
                dt = ds.Tables(3)
                For Each dr In dt.Rows

                    nCheck = nCheck + 1

                    Dim oDocListItem As New DocumentListItem()

                    oDocListItem.OriginalOrder = nCheck

                    ' All ten icon flags start Hidden, and the Select below makes exactly one of
                    ' them Visible.
                    oDocListItem.bTypeAudio = Visibility.Hidden
                    oDocListItem.bTypeExcel = Visibility.Hidden
                    oDocListItem.bTypeHTML = Visibility.Hidden
                    oDocListItem.bTypeImage = Visibility.Hidden
                    oDocListItem.bTypeMail = Visibility.Hidden
                    oDocListItem.bTypeMovie = Visibility.Hidden
                    oDocListItem.bTypePDF = Visibility.Hidden
                    oDocListItem.bTypePowerPoint = Visibility.Hidden
                    oDocListItem.bTypeUnknown = Visibility.Hidden
                    oDocListItem.bTypeWord = Visibility.Hidden


                    ' The extension is upper-cased, so "Jpeg" matches "JPEG" and becomes Image.
                    ' Any value not listed, including an empty one, falls to Unknown.
                    Select Case dr("TYPE").ToString.ToUpper

                        Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF"
                            oDocListItem.bTypeImage = Visibility.Visible
                            oDocListItem.sType = "Image"

                        Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF"
                            oDocListItem.bTypeMovie = Visibility.Visible
                            oDocListItem.sType = "Multimedia"

                        Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
                            oDocListItem.bTypeAudio = Visibility.Visible
                            oDocListItem.sType = "Audio"

                        Case "HTML", "HTM", "XML"
                            oDocListItem.bTypeHTML = Visibility.Visible
                            oDocListItem.sType = "Web Page"

                        Case "XLS", "XLSX", "CSV", "ODS"
                            oDocListItem.bTypeExcel = Visibility.Visible
                            oDocListItem.sType = "Spreadsheet"

                        Case "MSG", "EML"
                            oDocListItem.bTypeMail = Visibility.Visible
                            oDocListItem.sType = "E-Mail"

                        Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
                            oDocListItem.bTypeWord = Visibility.Visible
                            oDocListItem.sType = "Document"

                        Case "PDF"
                            oDocListItem.bTypePDF = Visibility.Visible
                            oDocListItem.sType = "PDF"

                        Case "PPT", "PPTX", "ODP"
                            oDocListItem.bTypePowerPoint = Visibility.Visible
                            oDocListItem.sType = "Presentation"

                        Case Else
                            oDocListItem.bTypeUnknown = Visibility.Visible
                            oDocListItem.sType = "Unknown"

                    End Select

                    oDocListItem.DocumentClassDescription = dr("DocumentClassDescription").ToString

                    ' A name that is blank after trimming shows "(no subject)" for mail rows and
                    ' "(no name)" otherwise. The EMAIL test is an exact, case-sensitive match on
                    ' "Y".
                    If String.IsNullOrEmpty(dr("Document").ToString.Trim) = True Then
                        If dr("EMAIL").ToString = "Y" Then
                            oDocListItem.DocumentDescription = "(no subject)"
                        Else
                            oDocListItem.DocumentDescription = "(no name)"
                        End If
                    Else
                        oDocListItem.DocumentDescription = dr("Document").ToString
                    End If

                    If dr("EMAIL").ToString = "Y" Then
                        oDocListItem.bShowSubject = Visibility.Visible
                    Else
                        oDocListItem.bShowSubject = Visibility.Collapsed
                    End If
                    oDocListItem.Subject = dr("SUBJECT").ToString

                    ' SortSubject is the upper-cased subject with leading RE:, FW: and FWD:
                    ' prefixes removed in any order and any number, followed by a trim each time.
                    ' Example: "Re: FW: re: [Draft] 'Plan'" loses RE:, FW: and RE: in turn,
                    ' leaving "[DRAFT] 'PLAN'", and the removals below then turn it into "DRAFT
                    ' PLAN".
                    oDocListItem.SortSubject = oDocListItem.Subject.ToUpper
                    bStrippedPrefix = True
                    Do While bStrippedPrefix = True
                        bStrippedPrefix = False
                        ' The length checks keep Substring in range. A subject of just "RE:"
                        ' becomes "", and the loop then runs once more without stripping anything
                        ' and ends.
                        If oDocListItem.SortSubject.Length > 2 Then
                            Try
                                If oDocListItem.SortSubject.Substring(0, 3) = "RE:" Then
                                    oDocListItem.SortSubject = oDocListItem.SortSubject.Substring(3).Trim
                                    bStrippedPrefix = True
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                        If oDocListItem.SortSubject.Length > 2 Then
                            Try
                                If oDocListItem.SortSubject.Substring(0, 3) = "FW:" Then
                                    oDocListItem.SortSubject = oDocListItem.SortSubject.Substring(3).Trim
                                    bStrippedPrefix = True
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                        ' FWD: needs four characters, so this check uses a length above 3.
                        If oDocListItem.SortSubject.Length > 3 Then
                            Try
                                If oDocListItem.SortSubject.Substring(0, 4) = "FWD:" Then
                                    oDocListItem.SortSubject = oDocListItem.SortSubject.Substring(4).Trim
                                    bStrippedPrefix = True
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Loop
                    ' Quotes, brackets and parentheses are removed only after the prefix loop. So
                    ' "[RE: X]" becomes "RE: X" and keeps its inner prefix.
                    oDocListItem.SortSubject = oDocListItem.SortSubject.Replace("""", "")
                    oDocListItem.SortSubject = oDocListItem.SortSubject.Replace("'", "")
                    oDocListItem.SortSubject = oDocListItem.SortSubject.Replace("[", "")
                    oDocListItem.SortSubject = oDocListItem.SortSubject.Replace("]", "")
                    oDocListItem.SortSubject = oDocListItem.SortSubject.Replace("(", "")
                    oDocListItem.SortSubject = oDocListItem.SortSubject.Replace(")", "")
                    oDocListItem.SortSubject = oDocListItem.SortSubject.Trim

                    oDocListItem.ActionType = dr("ACTIONTYPE").ToString
                    oDocListItem.ActionTypeDescription = dr("ActionTypeDescription").ToString

                    oDocListItem.ProcessType = dr("PROCESSTYPE").ToString

                    ' A DBNull source converts to "", so only a non-empty DOCUMENTSOURCE shows the
                    ' source line.
                    If String.IsNullOrEmpty(dr("DOCUMENTSOURCE").ToString) = False Then
                        oDocListItem.bShowSource = Visibility.Visible
                    Else
                        oDocListItem.bShowSource = Visibility.Collapsed
                    End If
                    oDocListItem.DocSource = dr("DOCUMENTSOURCE").ToString

                    oDocListItem.FilePath = dr("FILEPATH").ToString
                    oDocListItem.IMDocID = dr("IMDocID").ToString

                    ' DocumentDate, ActionID and TrackReference are assigned straight from their
                    ' columns. A value that cannot be assigned throws and ends the whole row loop.
                    ' A failed Format leaves the display date as "".
                    oDocListItem.DocumentDate = dr("DocumentDate")
                    Try
                        oDocListItem.DocumentDisplayDate = ""
                        oDocListItem.DocumentDisplayDate = Format(oDocListItem.DocumentDate, "dd MMM yyyy")
                    Catch ex As Exception

                    End Try

                    oDocListItem.ActionID = dr("ACTIONID")
                    oDocListItem.TrackReference = dr("TRACKREFERENCE")

                    oDocListItem.EMAIL = dr("EMAIL").ToString

                    ' Starts collapsed. Only the action-group pass after the loop can make it
                    ' Visible.
                    oDocListItem.bShowAttachedTo = Visibility.Collapsed

                    oDocListItem.EMAILFROM = dr("EMAILADDRESS").ToString
                    oDocListItem.EMAILTO = dr("ADDRESSTO").ToString

                    ' Rows whose ActionID is not "0" are grouped under a key such as "ACTION17".
                    ' Grouping happens before the search filter, so rows that are hidden still
                    ' belong to their group.
                    If dr("ActionID").ToString <> "0" Then
                        colActionItems = Nothing
                        Try
                            If colActionGroups.Contains("ACTION" & dr("ActionID").ToString) = True Then
                                colActionItems = colActionGroups("ACTION" & dr("ActionID").ToString)
                            End If
                        Catch ex As Exception
                        End Try
                        If colActionItems Is Nothing Then
                            colActionItems = New Collection
                            colActionGroups.Add(colActionItems, "ACTION" & dr("ActionID").ToString)
                        End If
                        colActionItems.Add(oDocListItem)
                    End If

                    ' The filter reads txtMainSearch.Text directly, not msMainSearch. A row is
                    ' kept if the text occurs in any listed field, ignoring case under the current
                    ' culture.
                    If Me.txtMainSearch.Text = "" Then
                        DocumentSorting.colDocuments.Add(oDocListItem)
                    Else
                        ' A row is added once, by the first field that matches. Matching on
                        ' SortSubject lets the search "draft plan" find a subject such as "'Draft'
                        ' (Plan)".
                        If oDocListItem.DocumentDescription.IndexOf(Me.txtMainSearch.Text, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            DocumentSorting.colDocuments.Add(oDocListItem)
                        ElseIf oDocListItem.DocumentClassDescription.IndexOf(Me.txtMainSearch.Text, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            DocumentSorting.colDocuments.Add(oDocListItem)
                        ElseIf oDocListItem.Subject.IndexOf(Me.txtMainSearch.Text, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            DocumentSorting.colDocuments.Add(oDocListItem)
                        ElseIf oDocListItem.EMAIL.IndexOf(Me.txtMainSearch.Text, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            DocumentSorting.colDocuments.Add(oDocListItem)
                        ElseIf oDocListItem.EMAILFROM.IndexOf(Me.txtMainSearch.Text, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            DocumentSorting.colDocuments.Add(oDocListItem)
                        ElseIf oDocListItem.EMAILTO.IndexOf(Me.txtMainSearch.Text, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            DocumentSorting.colDocuments.Add(oDocListItem)
                        ElseIf oDocListItem.DocSource.IndexOf(Me.txtMainSearch.Text, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            DocumentSorting.colDocuments.Add(oDocListItem)
                        ElseIf oDocListItem.SortSubject.IndexOf(Me.txtMainSearch.Text, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            DocumentSorting.colDocuments.Add(oDocListItem)
                        End If
                    End If

                Next
            Catch ex As Exception

            End Try

        End If

        ' The final label compares the stored total with the number of rows kept. A total of 0
        ' shows "no". An equal count shows the plain number. No rows kept with a total of 40 shows
        ' "none of 40", and 12 kept shows "12 of 40". The filtered marker is visible only in the
        ' last two cases.
        If mnTotalDocsFound = 0 Then
            Me.lblDocsFound.Content = "no"
            Me.lblFiltered.Visibility = Windows.Visibility.Collapsed
        Else
            If mnTotalDocsFound = DocumentSorting.colDocuments.Count Then
                Me.lblDocsFound.Content = mnTotalDocsFound.ToString
                Me.lblFiltered.Visibility = Windows.Visibility.Collapsed
            Else
                If DocumentSorting.colDocuments.Count = 0 Then
                    Me.lblDocsFound.Content = "none of " & mnTotalDocsFound.ToString
                    Me.lblFiltered.Visibility = Windows.Visibility.Visible
                Else
                    Me.lblDocsFound.Content = DocumentSorting.colDocuments.Count.ToString & " of " & mnTotalDocsFound.ToString
                    Me.lblFiltered.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If

        Dim oDocListEmailItem As DocumentListItem
        Dim sEMAIL As String

        ' In each action group, the description of the last mail item in row order becomes
        ' AttachedTo on every non-mail item of that group. Example: a group holding mail "Invoice
        ' query", a PDF and a DOC shows both files as attached to "Invoice query". Groups without
        ' a mail item are left alone.
        For Each colActionItems In colActionGroups
            sEMAIL = ""
            For Each oDocListEmailItem In colActionItems
                If oDocListEmailItem.EMAIL = "Y" Then
                    sEMAIL = oDocListEmailItem.DocumentDescription
                End If
            Next
            If sEMAIL <> "" Then
                For Each oDocListEmailItem In colActionItems
                    If oDocListEmailItem.EMAIL <> "Y" Then
                        oDocListEmailItem.bShowAttachedTo = Visibility.Visible
                        oDocListEmailItem.AttachedTo = sEMAIL
                    End If
                Next
            End If
        Next

        ' The list is bound only after every item and attachment link has been set.
        Me.lvDocs.ItemsSource = DocumentSorting.colDocuments

    End Sub

    ''' <summary>
    ''' Hides the search box when the pointer leaves it, but only while the box is empty.
    ''' </summary>
    Private Sub txtSearch_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles txtSearch.MouseLeave

        If Me.txtSearch.Text = "" Then
            Me.txtSearch.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    ''' <summary>
    ''' Escape clears both the box and msMainSearch, and any other key copies the box text into
    ''' msMainSearch. Clearing mbReloadClassesAndTypes makes the next listing keep the combos and
    ''' the stored total and show filtered counts. ListDocuments gets 0 for Enter and Escape and
    ''' 1000 for any other key.
    ''' </summary>
    Private Sub txtMainSearch_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtMainSearch.KeyUp

        Select Case e.Key
            Case Key.Escape
                Me.txtMainSearch.Text = ""
                msMainSearch = ""
            Case Key.Enter
                msMainSearch = Me.txtMainSearch.Text
            Case Else
                msMainSearch = Me.txtMainSearch.Text
        End Select

        mbReloadClassesAndTypes = False
        msListedCaseCode = ""

        Select Case e.Key
            Case Key.Enter, Key.Escape
                Call ListDocuments(0)
            Case Else
                Call ListDocuments(1000)
        End Select

    End Sub

    ''' <summary>
    ''' The case code is read before ClearAll and written back to txtCaseCode, so ProcessMatter runs
    ''' again for the same case. If ClosingDown is True afterwards, the timers are stopped and the
    ''' window closes, and errors are ignored.
    ''' </summary>
    Private Sub btnMainCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMainCancel.Click

        Dim sCaseCode As String

        sCaseCode = msCaseCode

        Call ClearAll()

        Me.txtCaseCode.Text = sCaseCode

        Call ProcessMatter()

        If ClosingDown = True Then
            Try
                Call KillMyTimers(True)
                Me.Close()
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Sub btnEditBriefs_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEditBriefs.Click

        Call ListBriefs()

    End Sub

    ''' <summary>
    ''' The plain and F buttons for classes do the same thing: stop the timers with
    ''' KillMyTimers(True), then open the class drop-down.
    ''' </summary>
    Private Sub btnClasses_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClasses.Click

        Call KillMyTimers(True)

        Me.cboClasses.IsDropDownOpen = True

    End Sub

    Private Sub btnClassesF_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClassesF.Click

        Call KillMyTimers(True)

        Me.cboClasses.IsDropDownOpen = True

    End Sub
    ''' <summary>
    ''' The plain and F buttons for types do the same thing: stop the timers with
    ''' KillMyTimers(True), then open the type drop-down.
    ''' </summary>
    Private Sub btnTypes_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTypes.Click

        Call KillMyTimers(True)

        Me.cboTypes.IsDropDownOpen = True

    End Sub

    Private Sub btnTypesF_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTypesF.Click

        Call KillMyTimers(True)

        Me.cboTypes.IsDropDownOpen = True

    End Sub

    ''' <summary>
    ''' Toggles the search box and gives it focus only when it is shown. btnDocsF behaves the same.
    ''' </summary>
    Private Sub btnDocs_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDocs.Click

        If Me.txtSearch.Visibility = Windows.Visibility.Hidden Then
            Me.txtSearch.Visibility = Windows.Visibility.Visible
            Me.txtSearch.Focus()
        Else
            Me.txtSearch.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    Private Sub btnDocsF_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDocsF.Click

        If Me.txtSearch.Visibility = Windows.Visibility.Hidden Then
            Me.txtSearch.Visibility = Windows.Visibility.Visible
            Me.txtSearch.Focus()
        Else
            Me.txtSearch.Visibility = Windows.Visibility.Hidden
        End If

    End Sub
    ''' <summary>
    ''' Calls KillMyTimers with False, stores "Email" in msPDVerb and only then starts
    ''' mdtProcessDocument, so the verb is in place before the first tick. A new timer is made on
    ''' each call. It runs at ApplicationIdle priority, so its ticks wait until the dispatcher is
    ''' idle, with a 200 ms interval. If creating or starting it fails, the cursor is set back to
    ''' the arrow.
    ''' </summary>
    Private Sub DocumentEmail()

        Call KillMyTimers(False)

        msPDVerb = "Email"

        Try
            mdtProcessDocument = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
            mdtProcessDocument.Interval = TimeSpan.FromMilliseconds(200)
            mdtProcessDocument.Start()
        Catch ex As Exception
            Mouse.SetCursor(Cursors.Arrow)
        End Try

    End Sub

End Class
