' Handles the document list's actions: opening, printing and emailing the selected document,
' previewing it on selection, filtering the list by type, class and search text, and reclassifying
' a document. DocumentOpen and DocumentPrint only store a verb in msPDVerb and start an
' idle-priority timer. DocumentHandler does the work for a verb: it resolves the selected item to
' a path, through IManageHandler or by copying FilePath into msTempFolder. It then hands that path
' to the shell, or for "Email" writes the subject and attachment into two data files and brings
' Outlook forward through DoMailOut. The filter handlers rebuild msTypeFilter, msClassFilter or
' msSearch and reload the list through ListDocuments.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

#Region "Document Events"

    ''' <summary>
    ''' Defers printing by storing the verb in msPDVerb, then starting a new DispatcherTimer at
    ''' ApplicationIdle priority with a 200 ms interval, so the work waits until the dispatcher is
    ''' idle rather than running inside the menu click.
    ''' </summary>
    Private Sub DocumentPrint()
        ' Kill any modal events
        KillMyTimers(False)
        msPDVerb = "Print"

        Try
            mdtProcessDocument = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
            mdtProcessDocument.Interval = TimeSpan.FromMilliseconds(200)
            mdtProcessDocument.Start()
        Catch Ex As Exception
            ' If creating or starting the timer throws, nothing is deferred and only the cursor is
            ' reset to the arrow.
            System.Windows.Input.Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' Same deferral as DocumentPrint; the only difference is the verb string stored in msPDVerb.
    ''' </summary>
    Private Sub DocumentOpen()
        ' Kill any modal events
        KillMyTimers(False)
        msPDVerb = "Open"

        Try
            mdtProcessDocument = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
            mdtProcessDocument.Interval = TimeSpan.FromMilliseconds(200)
            mdtProcessDocument.Start()
        Catch Ex As Exception
            System.Windows.Input.Mouse.SetCursor(System.Windows.Input.Cursors.Arrow)
        End Try
    End Sub

    ''' <summary>
    ''' Performs sVerb on the single selected document. The path comes from
    ''' IManageHandler.GetIMDocument when mbIManageActive is set and the item has an IMDocID,
    ''' otherwise from a copy of FilePath in msTempFolder. Every failure to launch falls back to
    ''' opening Explorer on the document's folder.
    ''' </summary>
    Private Sub DocumentHandler(ByVal sVerb As String)

        Dim tmpDocument As DocumentListItem
        Dim procDoc As System.Diagnostics.Process
        Dim infoDoc As System.Diagnostics.ProcessStartInfo
        Dim sDocument As String = ""
        Dim sIMDocID As String = ""

        ' Kill any modal events
        KillMyTimers(False)

        ' No selection or a multi-selection does nothing, because the action needs exactly one
        ' document.
        If Not lvDocs.SelectedItems.Count = 1 Then
            Exit Sub
        End If

        tmpDocument = DirectCast(lvDocs.SelectedItems(0), DocumentListItem)

        'If IManage
        If mbIManageActive Then

            ' A failure while reading IMDocID aborts the whole action rather than falling back to
            ' FilePath.
            Try
                ' check to see if this is an imanage document
                sIMDocID = tmpDocument.IMDocID

            Catch ex As Exception
                Exit Sub

            End Try
        Else
            ' not in imanage, so no need to scan for imanage properties
            sIMDocID = ""
        End If

        ' not in imanage, or imanage document not found
        If Not sIMDocID = "" Then
            sDocument = IManageHandler.GetIMDocument(sIMDocID, msTempFolder)
        End If

        ' Reached with no IMDocID, or when GetIMDocument returned an empty string, so the
        ' file-system path is used instead.
        If sDocument = "" Then

            ' get the document path
            Try
                sDocument = tmpDocument.FilePath
            Catch ex As Exception
                Exit Sub
            End Try

            If sDocument = "" Then Exit Sub

            Dim sFileName As String = ""

            ' configs requires that file be copied locally
            ' Pull out the name

            Try
                ' Takes the text after the last backslash, so "C:\Cases\brief.docx" gives
                ' "brief.docx". With no backslash LastIndexOf is -1 and the whole path is kept; a
                ' path ending in a backslash yields "" and stops below.
                sFileName = sDocument.Substring(sDocument.LastIndexOf("\") + 1)

            Catch ex As Exception

            End Try

            If sFileName = "" Then
                Exit Sub

            End If

            ' Copy the file to the local folder
            Try
                ' An earlier copy with the same name is deleted first, since File.Copy without
                ' overwrite throws when the target exists.
                If System.IO.File.Exists(msTempFolder & "\" & sFileName) Then
                    System.IO.File.Delete(msTempFolder & "\" & sFileName)
                End If

                ' If the delete or copy throws, the next line is skipped and sDocument keeps the
                ' original path, so the action proceeds on the source file.
                System.IO.File.Copy(sDocument, msTempFolder & "\" & sFileName)

                sDocument = msTempFolder & "\" & sFileName

            Catch ex As Exception
                ' Copy failed for some reason - maybe permissions?
            End Try
        End If

        ' if Email -  open with logic that adds email attachment and closes dialogue when complete
        If sVerb = "Email" Then
            Dim lLen As Int32
            Dim lRet As Int32
            Dim sSection As String
            Dim sKey As String
            Dim sDefault As String

            Dim fPath As String
            Dim sPrefix As String
            Dim sSubject As String

            ' send out email using our code

            ' need Case Code Prefix
            sPrefix = Space(256)
            ' GetPrivateProfileString fills the 256-space buffer and returns the count of
            ' characters copied, so Substring(0, lRet) trims the padding; a missing key returns 0
            ' and gives an empty value.
            lLen = 256

            sSection = "Site"
            sKey = "PREFIX"
            sDefault = ""
            lRet = GetPrivateProfileString(sSection, sKey, sDefault, sPrefix, lLen, msSamIni)
            Try
                sPrefix = sPrefix.Substring(0, lRet)
            Catch ex As Exception

            End Try
            If String.IsNullOrEmpty(sPrefix) Then
                sPrefix = ""
            End If

            ' subject function
            sSubject = Space(256)
            lLen = 256

            sSection = "EmailSettings"
            sKey = "SetSubject"
            sDefault = ""
            ' SetSubject is read first from emails.ini beside console.ini; Replace is
            ' case-sensitive by default, so only a lower-case "console.ini" in the path is
            ' swapped.
            lRet = GetPrivateProfileString(sSection, sKey, sDefault, sSubject, lLen, Replace(msConsoleIni, "console.ini", "emails.ini"))
            Try
                sSubject = sSubject.Substring(0, lRet)
            Catch ex As Exception

            End Try
            If String.IsNullOrEmpty(sSubject) Then
                sSubject = ""
            End If

            ' check sam.ini
            If sSubject = "" Then

                ' Only an empty console-side value falls back to emails.ini beside sam.ini, and
                ' this lookup defaults to "0", which leads to no subject line.
                sSubject = Space(256)
                lLen = 256

                sSection = "EmailSettings"
                sKey = "SetSubject"
                sDefault = "0"
                lRet = GetPrivateProfileString(sSection, sKey, sDefault, sSubject, lLen, Replace(msSamIni, "sam.ini", "emails.ini"))
                Try
                    sSubject = sSubject.Substring(0, lRet)
                Catch ex As Exception

                End Try
                If String.IsNullOrEmpty(sSubject) Then
                    sSubject = ""
                End If
            End If

            ' setsubject of '1' means pull subject line code from console.ini or sam.ini
            If sSubject = "1" Then
                ' The SubjectLine value read here is a code passed to the GetSubjectLine query,
                ' not the final text; the console-side file is tried before the sam-side one.
                sSubject = Space(256)
                lLen = 256

                sSection = "EmailSettings"
                sKey = "SubjectLine"
                sDefault = ""
                lRet = GetPrivateProfileString(sSection, sKey, sDefault, sSubject, lLen, Replace(msConsoleIni, "console.ini", "emails.ini"))
                Try
                    sSubject = sSubject.Substring(0, lRet)
                Catch ex As Exception

                End Try
                If String.IsNullOrEmpty(sSubject) Then
                    sSubject = ""
                End If

                If sSubject = "" Then
                    sSubject = Space(256)
                    lLen = 256

                    sSection = "EmailSettings"
                    sKey = "SubjectLine"
                    sDefault = ""
                    lRet = GetPrivateProfileString(sSection, sKey, sDefault, sSubject, lLen, Replace(msSamIni, "sam.ini", "emails.ini"))
                    Try
                        sSubject = sSubject.Substring(0, lRet)
                    Catch ex As Exception

                    End Try
                    If String.IsNullOrEmpty(sSubject) Then
                        sSubject = ""
                    End If
                End If
            Else
                ' Any SetSubject value other than "1", including the "0" default, leaves the
                ' subject empty and skips the database lookup.
                sSubject = ""

            End If

            ' if a subject line has been chosen then pull its Subject Line

            If Not sSubject = "" Then
                ' get Subject Line from Case_Subject_Lines table
                Dim sSQL As String
                Dim DSValue As DataSet
                Dim RowValue As DataRow
                ' Positional arguments: msCaseCode, then the site prefix, then the subject code.
                sSQL = ResCode.GetSQLStatement("GetSubjectLine", New String() _
                        {msCaseCode, sPrefix, sSubject})

                DSValue = DBCode.GetDataSet(sSQL)

                ' Check for data
                If DSValue.Tables.Count = 0 Then
                    ' When the lookup returns no table or no row, the email is abandoned entirely:
                    ' no data files are written and DoMailOut is not called.
                    DSValue = Nothing
                    GC.Collect()
                    Exit Sub
                End If

                If DSValue.Tables(0).Rows.Count = 0 Then
                    Try
                        DSValue.Dispose()
                    Catch ex As Exception

                    End Try

                    DSValue = Nothing
                    GC.Collect()
                    Exit Sub
                End If
                RowValue = DSValue.Tables(0).Rows(0)


                Try
                    ' If the SubjectLine column is missing or DBNull, the conversion throws and is
                    ' swallowed, so sSubject keeps the code read from the ini file.
                    sSubject = RowValue("SubjectLine")
                Catch ex As Exception

                End Try
            End If
            'Cleanup subject of hard returns or newlines
            sSubject = sSubject.Replace(vbCrLf, " ").Replace(vbCr, "").Replace(vbLf, "")

            ' The mail data is three empty lines, the subject, msCaseCode and a final line break;
            ' subject "Hearing notes" with case "A100" gives CRLF CRLF CRLF "Hearing notes" CRLF
            ' "A100" CRLF.
            Dim sData As String = ""

            sData = sData & vbCrLf
            sData = sData & vbCrLf
            sData = sData & vbCrLf & sSubject
            sData = sData & vbCrLf & msCaseCode
            sData = sData & vbCrLf

            ' Both files go into the application's folder under the roaming AppData path;
            ' WriteAllText replaces earlier contents, and UPAttach.dat holds only the resolved
            ' document path.
            fPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            ' write out UPEmail.dat

            System.IO.File.WriteAllText(fPath + "\Evlavel\" + "UPEmail.dat", sData)
            System.IO.File.WriteAllText(fPath + "\Evlavel\" + "UPAttach.dat", sDocument)

            ' The Email verb ends here once Outlook is brought forward, so the shell launch below
            ' is never reached for it.
            DoMailOut()

            Exit Sub

        End If


        ' A failure while building the Process or its start info opens Explorer on the folder part
        ' of sDocument, which is msTempFolder when the local copy succeeded.
        Try
            procDoc = New System.Diagnostics.Process

        Catch ex As Exception
            Try
                ' Extension may be unknown, show the directory instead
                sDocument = sDocument.Substring(0, sDocument.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sDocument)
            Catch ex2 As Exception

            End Try
            Exit Sub
        End Try

        Try
            infoDoc = New System.Diagnostics.ProcessStartInfo(sDocument)

        Catch ex As Exception
            procDoc = Nothing

            Try
                ' Extension may be unknown, show the directory instead
                sDocument = sDocument.Substring(0, sDocument.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sDocument)
            Catch ex2 As Exception

            End Try
            Exit Sub
        End Try

        If infoDoc Is Nothing Or procDoc Is Nothing Then
            procDoc = Nothing
            infoDoc = Nothing

            Try
                ' Opening failed, extension may be unknown, show the directory instead
                sDocument = sDocument.Substring(0, sDocument.LastIndexOf("\"))
                System.Diagnostics.Process.Start("explorer.exe", sDocument)
            Catch ex As Exception


            End Try

        Else
            Try
                ' With UseShellExecute the verb, such as "Open" or "Print", is carried out by the
                ' application the shell has registered for the file's extension; a verb it cannot
                ' run throws and reaches the Explorer fallback.
                infoDoc.UseShellExecute = True
                infoDoc.Verb = sVerb
                infoDoc.WindowStyle = ProcessWindowStyle.Normal

                procDoc.StartInfo = infoDoc

                procDoc.Start()
            Catch ex As Exception
                procDoc = Nothing
                infoDoc = Nothing
                Try
                    ' Opening failed, extension may be unknown, show the directory instead
                    sDocument = sDocument.Substring(0, sDocument.LastIndexOf("\"))
                    System.Diagnostics.Process.Start("explorer.exe", sDocument)
                Catch ex2 As Exception

                End Try

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Brings an Outlook explorer window to the foreground without composing any message. It
    ''' attaches to a running Outlook, else tries GetObject and then CreateObject, and returns
    ''' silently if all three fail.
    ''' </summary>
    Private Sub DoMailOut()
        ' send out email using outlook code

        ' get the active screen
        Dim hWnd As IntPtr
        Dim oOutlook As Microsoft.Office.Interop.Outlook.Application = Nothing
        Dim olExp As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        Dim olIns As Microsoft.Office.Interop.Outlook.Inspector = Nothing

        ' Obtain a handle to the active application, if it exists.
        Try
            ' GetActiveObject throws when no instance is registered as running, so the exception
            ' only means Outlook must be started.
            oOutlook = Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application")
        Catch ex As Exception


        End Try

        ' Not running, so let's start it.
        If oOutlook Is Nothing Then
            Try
                oOutlook = GetObject("", "Outlook.Application")
            Catch ex As Exception
                Try
                    oOutlook = CreateObject("Outlook.Application")
                Catch ex2 As Exception

                End Try
            End Try
        End If


        ' outlook app failed to launch
        If oOutlook Is Nothing Then
            Exit Sub
        End If


        ' Get a handle to an Explorer object or create the inbox.
        If oOutlook.ActiveExplorer() Is Nothing Then
            ' With no open explorer, displaying the default Inbox through the MAPI namespace
            ' creates one, and that explorer is used.
            Dim myNamespace As Microsoft.Office.Interop.Outlook.NameSpace = oOutlook.GetNamespace("MAPI")
            Dim checkInbox As Microsoft.Office.Interop.Outlook.MAPIFolder = myNamespace.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            checkInbox.Display()
            olExp = checkInbox.GetExplorer()
        Else
            olExp = oOutlook.ActiveExplorer()
        End If

        If Not olExp Is Nothing Then
            olExp.Activate()
        End If

        Dim oleRet As IOleWindow
        ' The window handle comes through IOleWindow; if the cast or GetWindow fails, hWnd stays
        ' IntPtr.Zero and the restore step is skipped.
        oleRet = TryCast(olExp, IOleWindow)
        If Not oleRet Is Nothing Then
            Try
                oleRet.GetWindow(hWnd)
            Catch ex As Exception

            End Try

        End If

        Try
            ' A minimised window is restored before SetForegroundWindow; the comparison sits
            ' inside Try, so any conversion exception just skips this step.
            If Not hWnd.ToInt32() = IntPtr.Zero.ToInt32() Then
                Try
                    If IsIconic(hWnd) Then
                        ShowWindow(hWnd, SW_RESTORE)
                    End If
                    SetForegroundWindow(hWnd)
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception

        End Try

        ' Pumps pending Windows messages so Outlook can handle the activation before the second
        ' attempt.
        System.Windows.Forms.Application.DoEvents()

        ' try and use explorer and inspector to activate the window
        Try
            ' The restore-and-foreground step is repeated after the message pump, with the handle
            ' again taken from the explorer.
            olIns = oOutlook.ActiveInspector

            oleRet = TryCast(olExp, IOleWindow)
            If Not oleRet Is Nothing Then
                Try
                    oleRet.GetWindow(hWnd)
                Catch ex As Exception

                End Try

            End If

            Try
                If Not hWnd.ToInt32() = IntPtr.Zero.ToInt32() Then
                    Try
                        If IsIconic(hWnd) Then
                            ShowWindow(hWnd, SW_RESTORE)
                        End If
                        SetForegroundWindow(hWnd)
                    Catch ex As Exception

                    End Try

                End If
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Enables the send email menu item when any document row is selected. Clears and hides the
    ''' preview unless the grid is visible, exactly one document is selected and the preview column
    ''' has width.
    ''' </summary>
    Private Sub DocumentSelection(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvDocs.SelectionChanged
        ' Selection has changed, update the preview

        Dim tmpDocument As DocumentListItem
        Dim sDocument As String = ""
        Dim sIMDocID As String = ""

        ' The email item follows any non-empty selection here; lvDocs_ContextMenuOpening sets it
        ' again from the right-clicked row.
        If Me.lvDocs.SelectedItems.Count > 0 Then
            Me.lvDocs_MnuEmail.IsEnabled = True
        Else
            Me.lvDocs_MnuEmail.IsEnabled = False
        End If

        ' Kill any modal events
        KillMyTimers(False)

        ' Each exit path loads about:blank and hides the browser, so no stale preview remains
        ' after the grid is hidden or the selection changes.
        If gDocs.Visibility = System.Windows.Visibility.Visible Then
            ' Continue
        Else
            wbPreview.Source = New Uri("about:blank")
            wbPreview.Visibility = System.Windows.Visibility.Hidden
            Exit Sub
        End If

        If Not lvDocs.SelectedItems.Count = 1 Then
            wbPreview.Source = New Uri("about:blank")
            wbPreview.Visibility = System.Windows.Visibility.Hidden
            Exit Sub
        End If

        tmpDocument = DirectCast(lvDocs.SelectedItems(0), DocumentListItem)

        Try
            ' FilePath is read before IMDocID, so an item whose FilePath throws gets no preview
            ' even when it has an IMDocID.
            sDocument = tmpDocument.FilePath
        Catch ex As Exception
            wbPreview.Source = New Uri("about:blank")
            wbPreview.Visibility = System.Windows.Visibility.Hidden
            Exit Sub
        End Try

        If mbIManageActive Then

            Try
                ' check to see if this is an imanage document
                sIMDocID = tmpDocument.IMDocID

            Catch ex As Exception
                wbPreview.Source = New Uri("about:blank")
                wbPreview.Visibility = System.Windows.Visibility.Hidden
                Exit Sub

            End Try
        Else
            ' not in imanage, so no need to scan for imanage properties
            sIMDocID = ""
        End If

        Try
            ' Column 1 holds the preview, and a width value of 0 means it is collapsed. Star and
            ' pixel widths both report their number through Value, so only a zero-sized column
            ' stops here.
            If grdMainScreen.ColumnDefinitions(1).Width.Value = 0.0 Then
                wbPreview.Source = New Uri("about:blank")
                wbPreview.Visibility = System.Windows.Visibility.Hidden
                Exit Sub
            End If

            ' submit preview
            ' need to check the state of the chkAdobe
            If chkAdobe.IsChecked.GetValueOrDefault Then
                ' is checked
                Preview.mbUseAdobe = True
            Else
                'not checked
                Preview.mbUseAdobe = False
            End If
            ' The chkAdobe state is copied into Preview.mbUseAdobe on every selection change just
            ' before SubmitPreview receives the path, the IMDocID (empty when mbIManageActive is
            ' off) and the browser control.
            Preview.SubmitPreview(sDocument, sIMDocID, msTempFolder, wbPreview)
        Catch ex As Exception
            ' Errors here are shown to the user with the full exception text rather than
            ' swallowed.
            MsgBox("Error submitting Preview: " & ex.ToString & " - " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Document Type Events"

    ''' <summary>
    ''' Builds msTypeFilter from the checked entries of colDocumentTypes: the string starts as "***"
    ''' and each selected Filter is appended without its first three characters, so "***AB" and
    ''' "***CD" give "***ABCD". With none selected "***" becomes "", meaning no type filter; a
    ''' Filter shorter than three characters throws in Substring and is skipped.
    ''' </summary>
    Private Sub DoTypeFilter()
        Dim tmpType As TypeSelection
        Dim sBuild As String = "***"

        ' Returns at once while mbClearing is set, leaving the filter and the list unchanged.
        If mbClearing Then Exit Sub

        ' Loop thru the list, and update the filter
        For Each tmpType In colDocumentTypes
            If tmpType.IsSelected Then
                Try
                    sBuild += tmpType.Filter.Substring(3)
                Catch ex As Exception

                End Try
            End If
        Next

        mbReloadClassesAndTypes = False

        If sBuild = "***" Then
            sBuild = ""
        End If

        If msTypeFilter = sBuild Then
            ' same as last time.  avoids a double-filter
            Exit Sub
        End If

        ' The new filter is kept and msListedCaseCode cleared before the list reloads.
        msTypeFilter = sBuild
        msListedCaseCode = ""


        ' btnTypes and btnTypesF swap so the second one shows whenever a type filter is active.
        If msTypeFilter = "" Then
            btnTypes.Visibility = System.Windows.Visibility.Visible
            btnTypesF.Visibility = System.Windows.Visibility.Hidden
        Else
            btnTypes.Visibility = System.Windows.Visibility.Hidden
            btnTypesF.Visibility = System.Windows.Visibility.Visible
        End If


        ' Submit to the ListDocuments function
        ListDocuments(1000)
    End Sub

    Private Sub TypeFilter(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DoTypeFilter()
    End Sub


#End Region

#Region "Class Events"

    ''' <summary>
    ''' Unlike DoTypeFilter, the first selected ClassCode is kept whole, prefix included, and only
    ''' later ones lose their first three characters: "***X1" then "***Y2" gives "***X1Y2". No
    ''' selection leaves "", and a result of exactly "***" also counts as no filter.
    ''' </summary>
    Private Sub DoClassFilter()
        Dim tmpClass As ClassSelection
        Dim sBuild As String = ""

        If mbClearing Then Exit Sub

        ' Loop thru class list
        For Each tmpClass In colDocumentClasses
            If tmpClass.IsSelected Then

                Try
                    If sBuild = "" Then
                        sBuild = tmpClass.ClassCode
                    Else
                        sBuild += tmpClass.ClassCode.Substring(3)
                    End If
                Catch ex As Exception

                End Try
            End If
        Next

        mbReloadClassesAndTypes = False

        If sBuild = "***" Then
            sBuild = ""
        End If

        If msClassFilter = sBuild Then
            ' same as last time.  avoids a double-filter
            Exit Sub
        End If


        msClassFilter = sBuild
        msListedCaseCode = ""


        If msClassFilter = "" Then
            btnClasses.Visibility = System.Windows.Visibility.Visible
            btnClassesF.Visibility = System.Windows.Visibility.Hidden
        Else
            btnClasses.Visibility = System.Windows.Visibility.Hidden
            btnClassesF.Visibility = System.Windows.Visibility.Visible
        End If


        ' Submit to the ListDocumentsfunction
        ListDocuments(1000)
    End Sub

    Private Sub ClassFilter(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DoClassFilter()
    End Sub

#End Region

#Region "Search Events"

    ''' <summary>
    ''' Runs on every key event from txtSearch: Escape empties and hides the box and clears
    ''' msSearch, and any other key copies the current text into msSearch.
    ''' </summary>
    Private Sub SearchDoc(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' User has hit the enter key, so submit the doc name to string

        Select Case e.Key
            Case Key.Escape
                txtSearch.Text = ""
                msSearch = ""
                txtSearch.Visibility = System.Windows.Visibility.Hidden
            Case Key.Enter
                msSearch = txtSearch.Text
            Case Else
                msSearch = txtSearch.Text

        End Select
        ' A non-empty search shows btnDocsF instead of btnDocs as the active-filter marker.
        If Not msSearch = "" Then
            btnDocs.Visibility = System.Windows.Visibility.Hidden
            btnDocsF.Visibility = System.Windows.Visibility.Visible
        Else
            btnDocs.Visibility = System.Windows.Visibility.Visible
            btnDocsF.Visibility = System.Windows.Visibility.Hidden
        End If
        mbReloadClassesAndTypes = False
        msListedCaseCode = ""
        ' ListDocuments gets 1000 while the box is still visible and 0 once Escape has hidden it.
        If txtSearch.Visibility = System.Windows.Visibility.Visible Then
            ListDocuments(1000)
        Else
            ListDocuments(0)
        End If
    End Sub

#End Region


#Region "Drop down closed"


    ''' <summary>
    ''' Closing either drop-down applies the filter from the current checkboxes; the same-as-last
    ''' checks stop a second reload when ClassFilter or TypeFilter already applied it.
    ''' </summary>
    Private Sub cboClasses_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs) Handles cboClasses.DropDownClosed
        DoClassFilter()
    End Sub

    Private Sub cboTypes_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs) Handles cboTypes.DropDownClosed
        DoTypeFilter()
    End Sub

#End Region

#Region "Document List Context Menu"

    Private Sub lvDocs_MnuOpen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles lvDocs_MnuOpen.Click
        DocumentOpen()
    End Sub

    ''' <summary>
    ''' All four items start disabled and are enabled only when the row under the mouse is the
    ''' selected item, so the actions, which use the selection, apply to the row right-clicked.
    ''' </summary>
    Private Sub lvDocs_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles lvDocs.ContextMenuOpening
        lvDocs_MnuOpen.IsEnabled = False
        lvDocs_MnuPrint.IsEnabled = False
        lvDocs_MnuEmail.IsEnabled = False
        lvDocs_SelectClassesMenu.IsEnabled = False

        If lvDocs.Items.Count = 0 Then Exit Sub

        If lvDocs.SelectedIndex < 0 Then Exit Sub

        Dim sender2 As Object = Nothing
        Dim dliDoc As DocumentListItem
        Dim tbSender As System.Windows.Controls.TextBlock = Nothing

        dliDoc = Nothing

        Try
            ' First attempt: the clicked element's DataContext, read late-bound; a source without
            ' one throws and is caught.
            sender2 = e.OriginalSource

            Try
                sender2 = sender2.DataContext
            Catch ex As Exception
                sender2 = Nothing
            End Try

            If Not sender2 Is Nothing Then
                Try
                    dliDoc = TryCast(sender2, DocumentListItem)
                    sender2 = Nothing
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try

        If dliDoc Is Nothing Then
            ' Second attempt for clicks on text: walk from the TextBlock through its
            ' TemplatedParent ContentPresenter to the parent Border and take its DataContext. Any
            ' failed cast leaves dliDoc Nothing and the menu disabled.
            Try
                sender2 = Nothing
                tbSender = CType(e.OriginalSource, System.Windows.Controls.TextBlock)
                sender2 = CType(CType(tbSender.TemplatedParent, ContentPresenter).Parent, Border).DataContext
            Catch ex As Exception

            End Try

            If Not sender2 Is Nothing Then
                Try
                    dliDoc = TryCast(sender2, DocumentListItem)
                    sender2 = Nothing
                Catch ex As Exception

                End Try
            End If
        End If

        If Not dliDoc Is Nothing Then
            ' Reference comparison, so the row must be the very object that is selected.
            If dliDoc Is lvDocs.SelectedItem Then
                lvDocs_MnuOpen.IsEnabled = True
                lvDocs_MnuPrint.IsEnabled = True
                lvDocs_MnuEmail.IsEnabled = True
                lvDocs_SelectClassesMenu.IsEnabled = True
            End If
        End If

    End Sub


    Private Sub lvDocs_ClearFilters_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles lvDocs_ClearFilters.Click
        Dim sCaseCode As String

        ' The case code is captured before ClearAll and put back into txtCaseCode so ProcessMatter
        ' runs for the same case after the filters are reset.
        sCaseCode = msCaseCode
        ClearAll()
        txtCaseCode.Text = sCaseCode
        ProcessMatter()
        ' If Globals.ClosingDown is set once ProcessMatter returns, KillMyTimers is called with
        ' True and the window closes.
        If Globals.ClosingDown Then
            Try
                KillMyTimers(True)
                Me.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub lvDocs_MnuPrint_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles lvDocs_MnuPrint.Click
        DocumentPrint()
    End Sub

    Private Sub lvDocs_MnuEmail_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles lvDocs_MnuEmail.Click
        DocumentEmail()
    End Sub

#End Region

#Region "Change Class Events"

    ''' <summary>
    ''' Reclassifies the selected document to the class clicked in lvKHClasses. Nothing changes
    ''' without a selected document or when TrackReference is below 1.
    ''' </summary>
    Private Sub lvKHClasses_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles lvKHClasses.MouseLeftButtonUp
        ' Change Class
        Dim tmpClassSel As ClassSelection
        Dim tmpDocument As DocumentListItem
        Dim sSQL As String

        If lvDocs.SelectedIndex = -1 Then
            lvKHClasses.SelectedIndex = -1
            Exit Sub
        End If

        tmpDocument = CType(lvDocs.SelectedItem, DocumentListItem)


        If tmpDocument.TrackReference < 1 Then
            lvKHClasses.SelectedIndex = -1
            MsgBox("You cannot change the classification of a document that is not part of the Evlavel Case system.")
            Exit Sub
        End If
        If lvKHClasses.SelectedIndex > -1 Then
            tmpClassSel = CType(lvKHClasses.SelectedItem, ClassSelection)
            ' New String(1) declares a two-element array: index 0 holds the track reference and
            ' index 1 the class code.
            sSQL = ResCode.GetSQLStatement("UpdateDocumentClass", New String(1) {tmpDocument.TrackReference.ToString(), _
            tmpClassSel.ClassCode})

            ' On success the ItemsSource is detached and reattached to
            ' DocumentSorting.colDocuments so the list redraws the new DocumentClassDescription,
            ' and the same document is reselected; a failed update changes nothing and shows no
            ' message.
            If DBCode.ExecuteQuery(sSQL) Then
                ' Success. remove this doc from the current list
                lvDocs.ItemsSource = Nothing
                tmpDocument.DocumentClassDescription = tmpClassSel.Description
                lvDocs.ItemsSource = DocumentSorting.colDocuments
                lvDocs.SelectedItem = tmpDocument
            End If
        End If
        ' The class list selection is cleared after every attempt, so no class stays highlighted.
        lvKHClasses.SelectedIndex = -1

    End Sub


#End Region

End Class
