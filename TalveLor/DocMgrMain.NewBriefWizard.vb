Imports GalvoNix
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Data
Imports System.Xml.XPath
Imports Microsoft.Win32


Partial Public Class DocMgrMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' A six-step wizard for creating a new brief, where each step is one of the grids gBA01Welcome
    ''' to gBA06Overview. Every Next and Previous handler hides all the step grids and then shows
    ''' one. Which step comes next is worked out again each time from the ticked boxes and from how
    ''' many items lvMostRecentBrief and lvCaseBriefTemplates hold, rather than from a stored step
    ''' history. Step data comes from ResCode.GetSQLStatement plus DBCode.GetDataSet and is bound to
    ''' the ListViews as lists of item objects. Finish turns the choices into flags for a single
    ''' GenerateBrief statement. The same file also holds the expand and collapse handlers for
    ''' section rows and the toggles for the help panels.
    ''' </summary>
    Private Sub btngBriefsCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBriefsCancel.Click
        BackToFirstGrid()
    End Sub

    ''' <summary>
    ''' Clearing these three fields drops the menu target and the stored document selection that the
    ''' context-menu handlers test before enabling Paste, so the next maintenance session starts
    ''' with Paste disabled.
    ''' </summary>
    Private Sub btngBriefMaintenanceCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBriefMaintenanceCancel.Click
        moCurrentSection = Nothing
        moCurrentSectionItem = Nothing
        moCurrentSectionSelection = Nothing
        BackToFirstGrid()
    End Sub

    ''' <summary>
    ''' Resetting the wizard to its welcome step before leaving means the next visit to the wizard
    ''' starts at step 1 and not at the step where it was cancelled.
    ''' </summary>
    Private Sub btngBA01Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA01Cancel.Click
        BackToFirstBAGrid()
        BackToFirstGrid()
    End Sub

    ''' <summary>
    ''' Step 1 Next looks up the sections of this case's most recent brief. If any rows come back,
    ''' they are listed on step 2. A null dataset, a dataset with no tables or a table with no rows
    ''' all take the same skip path: the copy box is unticked and the wizard goes straight to
    ''' template selection.
    ''' </summary>
    Private Sub btngBA01Next_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA01Next.Click

        gBA01Welcome.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Hidden
        gBA05BriefInfo.Visibility = Visibility.Hidden
        gBA06Overview.Visibility = Visibility.Hidden

        Dim sSQL As String
        sSQL = ResCode.GetSQLStatement("GetBriefSections", {msCaseCode, "0"})

        ' Unbinding happens before any early exit, so on the skip paths lvMostRecentBrief is left
        ' with no items. The Previous handlers of steps 3, 4 and 5 rely on that empty count to
        ' know that step 2 was never shown.
        If Not (lvMostRecentBrief.ItemsSource Is Nothing) Then
            lvMostRecentBrief.ItemsSource = Nothing
        End If
        Dim oSectionData As New List(Of BriefSectionItem)

        Dim oDataset As DataSet = DBCode.GetDataSet(sSQL)
        If oDataset IsNot Nothing Then
            If oDataset.Tables.Count = 0 Then
                oDataset.Dispose()
                oDataset = Nothing
                ' The box must be unticked before the jump, because
                ' GoToBriefTemplateSelectionScreen branches on it; left ticked, it would skip
                ' templates and go to brief info as if a brief were being copied.
                chkBACopyMostRecentBrief.IsChecked = False
                GoToBriefTemplateSelectionScreen()
                Exit Sub
            End If
            If oDataset.Tables(0).Rows.Count = 0 Then
                oDataset.Dispose()
                oDataset = Nothing
                chkBACopyMostRecentBrief.IsChecked = False
                GoToBriefTemplateSelectionScreen()
                Exit Sub
            End If
            Dim oNewRow As BriefSectionItem
            ' Each row becomes a BriefSectionItem, and the CoverPage flag decides which of the two
            ' type indicators is visible. For example, CoverPage True gives bTypeCover Visible and
            ' bTypeNormal Hidden. Each row also carries the brief's ID and Title, which Finish and
            ' the summary step later read from Items(0).
            For Each oRow In oDataset.Tables(0).Rows
                oNewRow = New BriefSectionItem
                oNewRow.SectionID = oRow.item("SectionID")

                If oRow.item("CoverPage") Then
                    oNewRow.bTypeCover = Visibility.Visible
                    oNewRow.bTypeNormal = Visibility.Hidden
                Else
                    oNewRow.bTypeCover = Visibility.Hidden
                    oNewRow.bTypeNormal = Visibility.Visible
                End If
                oNewRow.Sequence = oRow.item("Sequence")
                oNewRow.Section = oRow.item("Section")
                oNewRow.BriefID = oRow.item("ID")
                oNewRow.BriefTitle = oRow.item("Title")
                oSectionData.Add(oNewRow)
            Next
        Else
            chkBACopyMostRecentBrief.IsChecked = False
            GoToBriefTemplateSelectionScreen()
            Exit Sub
        End If

        ' The list is bound and step 2 shown only on the path where rows were found; the dataset
        ' is disposed afterwards because the bound list holds its own BriefSectionItem objects
        ' built above.
        lvMostRecentBrief.ItemsSource = oSectionData
        gBA02CopyBrief.Visibility = Visibility.Visible

        oDataset.Dispose()
        oDataset = Nothing
    End Sub

    Private Sub btngBA02Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA02Cancel.Click
        BackToFirstBAGrid()
        BackToFirstGrid()
    End Sub

    ''' <summary>
    ''' When the copy box is ticked, template and populate choices do not apply. So this forces the
    ''' "no template" state, clears both template lists, selects DoNotCopy and goes straight to step
    ''' 5 with its defaults filled in. Otherwise it loads the case's templates and shows step 3, or
    ''' step 4 if no templates are found.
    ''' </summary>
    Private Sub GoToBriefTemplateSelectionScreen()
        gBA01Welcome.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Hidden
        gBA05BriefInfo.Visibility = Visibility.Hidden
        gBA06Overview.Visibility = Visibility.Hidden

        If chkBACopyMostRecentBrief.IsChecked Then
            chkBADoNotUseBriefTemplate.IsChecked = True
            lvCaseBriefTemplates.SelectedIndex = -1
            lvCaseBriefTemplates.ItemsSource = Nothing
            lvTemplateSections.ItemsSource = Nothing
            radBAPopulate_DoNotCopy.IsChecked = True
            gBA05BriefInfo.Visibility = Visibility.Visible
            SetBriefInfoDefaults()
            Exit Sub
        End If
        Dim sSQL As String
        sSQL = ResCode.GetSQLStatement("BriefTemplates", {msCaseCode})

        If Not (lvCaseBriefTemplates.ItemsSource Is Nothing) Then
            lvCaseBriefTemplates.ItemsSource = Nothing
        End If
        Dim oBriefTemplates As New List(Of BriefTemplateItem)

        Dim oDataset As DataSet = DBCode.GetDataSet(sSQL)
        If oDataset IsNot Nothing Then
            If oDataset.Tables.Count = 0 Then
                oDataset.Dispose()
                oDataset = Nothing
                ' With no templates, step 3 is skipped and the opt-out box is left unticked.
                ' Finish then reads a SelectedItem of Nothing, reading ID from it throws, and the
                ' empty Catch leaves nUseBriefTemplate at 0. The summary step shows "Do NOT use a
                ' Brief Template" because nothing is selected.
                chkBADoNotUseBriefTemplate.IsChecked = False
                gBA04Populate.Visibility = Visibility.Visible
                Exit Sub
            End If
            If oDataset.Tables(0).Rows.Count = 0 Then
                oDataset.Dispose()
                oDataset = Nothing
                chkBADoNotUseBriefTemplate.IsChecked = False
                gBA04Populate.Visibility = Visibility.Visible
                Exit Sub
            End If
            Dim oNewRow As BriefTemplateItem
            For Each oRow In oDataset.Tables(0).Rows
                oNewRow = New BriefTemplateItem
                oNewRow.ID = oRow.item("ID")
                oNewRow.Title = oRow.item("Title")
                oBriefTemplates.Add(oNewRow)
            Next
        Else
            ' The null-dataset path shows step 4 without changing the opt-out box, unlike the two
            ' empty-result paths above.
            gBA04Populate.Visibility = Visibility.Visible
            Exit Sub
        End If

        lvCaseBriefTemplates.ItemsSource = oBriefTemplates
        gBA03BriefTemplate.Visibility = Visibility.Visible

        oDataset.Dispose()
        oDataset = Nothing
    End Sub


    Private Sub btngBA02Next_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA02Next.Click
        GoToBriefTemplateSelectionScreen()
    End Sub


    ''' <summary>
    ''' Step 2 only appears after step 1, so going back from it always returns to the welcome grid.
    ''' </summary>
    Private Sub btngBA02Previous_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA02Previous.Click
        gBA06Overview.Visibility = Visibility.Hidden
        gBA05BriefInfo.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA01Welcome.Visibility = Visibility.Visible
    End Sub

    Private Sub btngBA03Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA03Cancel.Click
        BackToFirstBAGrid()
        BackToFirstGrid()
    End Sub

    ''' <summary>
    ''' This checks the choice before leaving step 3. An empty template list counts as "no template"
    ''' and ticks the opt-out box. A non-empty list needs either a selected template or the ticked
    ''' opt-out box; otherwise the user is prompted and stays on step 3.
    ''' </summary>
    Private Sub btngBA03Next_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA03Next.Click
        If lvCaseBriefTemplates.Items.Count = 0 Then
            chkBADoNotUseBriefTemplate.IsChecked = True
        Else
            If lvCaseBriefTemplates.SelectedIndex < 0 Then
                If Not chkBADoNotUseBriefTemplate.IsChecked Then
                    MsgBox("Please select a Brief Template or check the box below the list if you do not want to use a Brief Template", vbInformation + vbOKOnly, "Choose a Brief Template")
                    Exit Sub
                End If
            End If
        End If

        gBA01Welcome.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Visible
        gBA05BriefInfo.Visibility = Visibility.Hidden
        gBA06Overview.Visibility = Visibility.Hidden

        ' The default populate option follows the template choice: no selection gives CopyAll, and
        ' a selected template gives CopyMatching. The user can still change it on step 4.
        If lvCaseBriefTemplates.SelectedIndex < 0 Then
            radBAPopulate_CopyAll.IsChecked = True
        Else
            radBAPopulate_CopyMatching.IsChecked = True
        End If
    End Sub


    ''' <summary>
    ''' Step 2 exists only if recent brief sections were loaded, so the item count of
    ''' lvMostRecentBrief decides whether going back lands on step 2 or on the welcome grid.
    ''' </summary>
    Private Sub btngBA03Previous_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA03Previous.Click
        gBA01Welcome.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Hidden
        gBA05BriefInfo.Visibility = Visibility.Hidden
        gBA06Overview.Visibility = Visibility.Hidden

        If lvMostRecentBrief.Items.Count = 0 Then
            gBA01Welcome.Visibility = Visibility.Visible
        Else
            gBA02CopyBrief.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Going back rebuilds the path that led here: step 3 if templates were listed, otherwise step
    ''' 2 if recent brief sections were listed, otherwise the welcome grid.
    ''' </summary>
    Private Sub btngBA04Previous_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA04Previous.Click
        gBA01Welcome.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Hidden
        gBA05BriefInfo.Visibility = Visibility.Hidden
        gBA06Overview.Visibility = Visibility.Hidden

        If lvCaseBriefTemplates.Items.Count > 0 Then
            gBA03BriefTemplate.Visibility = Visibility.Visible
        Else
            If lvMostRecentBrief.Items.Count > 0 Then
                gBA02CopyBrief.Visibility = Visibility.Visible
            Else
                gBA01Welcome.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Private Sub btngBA04Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA04Cancel.Click
        BackToFirstBAGrid()
        BackToFirstGrid()
    End Sub

    ''' <summary>
    ''' SetBriefInfoDefaults runs on every move from step 4 to step 5. When it completes, any name,
    ''' author or description typed on an earlier visit to step 5 is replaced.
    ''' </summary>
    Private Sub btngBA04Next_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA04Next.Click
        gBA01Welcome.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Hidden

        SetBriefInfoDefaults()
        gBA05BriefInfo.Visibility = Visibility.Visible
        gBA06Overview.Visibility = Visibility.Hidden

    End Sub


    ''' <summary>
    ''' Going back goes to step 4 only when templates were listed. On the copy-recent path
    ''' lvCaseBriefTemplates was unbound, so its count is 0 and this returns to step 2, which is the
    ''' step that actually came before.
    ''' </summary>
    Private Sub btngBA05Previous_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA05Previous.Click
        gBA01Welcome.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Hidden
        gBA05BriefInfo.Visibility = Visibility.Hidden
        gBA06Overview.Visibility = Visibility.Hidden

        If lvCaseBriefTemplates.Items.Count > 0 Then
            gBA04Populate.Visibility = Visibility.Visible
        Else
            If lvMostRecentBrief.Items.Count > 0 Then
                gBA02CopyBrief.Visibility = Visibility.Visible
            Else
                gBA01Welcome.Visibility = Visibility.Visible
            End If
        End If

    End Sub


    Private Sub btngBA05Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA05Cancel.Click
        BackToFirstBAGrid()
        BackToFirstGrid()
    End Sub

    ''' <summary>
    ''' Builds the read-only list of planned actions shown on step 6. The copy-recent path gives the
    ''' copy row plus title and author. Otherwise template and populate rows are added; for example,
    ''' a chosen template with CopyMatching gives five rows, and CopyAll gives six because it adds a
    ''' second row about unknown document classes.
    ''' </summary>
    Private Sub btngBA05Next_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA05Next.Click
        Dim oData As New List(Of BriefActions)

        lvBAReady.ItemsSource = Nothing

        Dim oNewRow As BriefActions
        oNewRow = New BriefActions
        If chkBACopyMostRecentBrief.IsChecked = True Then
            oNewRow.DoAction = True
            ' The brief title shown is taken from the first listed section row of the most recent
            ' brief.
            oNewRow.Action = "Copy the most recent Brief for this Case (" & DirectCast(lvMostRecentBrief.Items(0), BriefSectionItem).BriefTitle & ")"
        Else
            oNewRow.DoAction = False
            oNewRow.Action = "Do NOT copy the most recent Brief for this Case"
        End If
        oData.Add(oNewRow)
        If Not chkBACopyMostRecentBrief.IsChecked = True Then
            oNewRow = New BriefActions
            ' A template counts as used only when the opt-out box is clear and an item is
            ' selected, which matches the condition Finish uses when it reads the template ID.
            If Not chkBADoNotUseBriefTemplate.IsChecked = True AndAlso lvCaseBriefTemplates.SelectedItem IsNot Nothing Then
                oNewRow.DoAction = True
                oNewRow.Action = "Use Brief Template: " & DirectCast(lvCaseBriefTemplates.SelectedItem, BriefTemplateItem).Title
            Else
                oNewRow.DoAction = False
                oNewRow.Action = "Do NOT use a Brief Template"
            End If
            oData.Add(oNewRow)

            oNewRow = New BriefActions
            If radBAPopulate_DoNotCopy.IsChecked Then
                oNewRow.DoAction = False
                oNewRow.Action = "Do NOT copy any Case Documents into this brief"
            Else
                If radBAPopulate_CopyMatching.IsChecked Then
                    oNewRow.DoAction = True
                    oNewRow.Action = "Copy Case Documents into the Brief if the Brief contains a Section that matches the Document Class"
                Else
                    If radBAPopulate_CopyAll.IsChecked Then
                        oNewRow.DoAction = True
                        oNewRow.Action = "Copy ALL Case Documents into the Brief"
                        ' CopyAll adds its first row here, and its second row is added by the
                        ' shared Add after the If block.
                        oData.Add(oNewRow)
                        oNewRow = New BriefActions
                        oNewRow.DoAction = True
                        oNewRow.Action = "Brief Sections will be added for all unknown Document Classes found in the Case"
                    End If
                End If
            End If
            oData.Add(oNewRow)
        End If

        oNewRow = New BriefActions
        oNewRow.DoAction = True
        oNewRow.Action = "Brief Title: " & txtBABriefName.Text
        oData.Add(oNewRow)

        oNewRow = New BriefActions
        oNewRow.DoAction = True
        oNewRow.Action = "Brief Author: " & txtBABriefAuthor.Text
        oData.Add(oNewRow)

        ' The summary is rebuilt from scratch on each entry to step 6, so going back and changing
        ' a choice is reflected the next time Next is clicked.
        lvBAReady.ItemsSource = oData

        gBA01Welcome.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Hidden
        gBA05BriefInfo.Visibility = Visibility.Hidden

        gBA06Overview.Visibility = Visibility.Visible
    End Sub

    Private Sub btngBA06Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA06Cancel.Click
        BackToFirstBAGrid()
        BackToFirstGrid()
    End Sub

    Private Sub btngBA06Previous_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA06Previous.Click
        gBA01Welcome.Visibility = Visibility.Hidden
        gBA02CopyBrief.Visibility = Visibility.Hidden
        gBA03BriefTemplate.Visibility = Visibility.Hidden
        gBA04Populate.Visibility = Visibility.Hidden
        gBA06Overview.Visibility = Visibility.Hidden

        gBA05BriefInfo.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Turns the wizard's state into text fields and integer flags and sends them as one
    ''' GenerateBrief statement, with the parameters in a fixed order. On the copy-recent path the
    ''' template and document-copy flags are 0, and nCopyAll keeps its default of 0. On success it
    ''' returns to the first grid and reloads the brief list.
    ''' </summary>
    Private Sub btngBA06Finish_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btngBA06Finish.Click
        Dim nCopyMostRecentBrief As Integer
        Dim nCopyFromBrief As Integer
        Dim nUseBriefTemplate As Integer
        Dim nCopyDocuments As Integer
        Dim nCopyAll As Integer

        If chkBACopyMostRecentBrief.IsChecked = True Then
            ' If lvMostRecentBrief is empty, Items(0) throws. The Catch then sets the copy flag to
            ' 0, and nCopyFromBrief stays at its default of 0.
            Try
                nCopyFromBrief = DirectCast(lvMostRecentBrief.Items(0), BriefSectionItem).BriefID
                nCopyMostRecentBrief = 1
            Catch ex As Exception
                nCopyMostRecentBrief = 0
            End Try

            nUseBriefTemplate = 0
            nCopyDocuments = 0

        Else
            nCopyFromBrief = 0
            nCopyMostRecentBrief = 0

            If chkBADoNotUseBriefTemplate.IsChecked = True Then
                nUseBriefTemplate = 0
            Else
                Try
                    nUseBriefTemplate = DirectCast(lvCaseBriefTemplates.SelectedItem, BriefTemplateItem).ID
                Catch ex As Exception

                End Try
            End If

            ' Either copy option sets nCopyDocuments to 1, and nCopyAll separates the two: CopyAll
            ' gives 1 and CopyMatching gives 0.
            If radBAPopulate_DoNotCopy.IsChecked Then
                nCopyDocuments = 0
                nCopyAll = 0
            Else
                nCopyDocuments = 1
                If radBAPopulate_CopyAll.IsChecked Then
                    nCopyAll = 1
                Else
                    nCopyAll = 0
                End If

            End If

        End If

        Dim sBriefName As String
        sBriefName = txtBABriefName.Text.Trim

        Dim sBriefDescription As String
        sBriefDescription = txtBABriefDescription.Text.Trim

        Dim sBriefAuthor As String
        sBriefAuthor = txtBABriefAuthor.Text.Trim

        Dim sBriefFileName As String
        ' The path joins the location text, "\Brief_", the name made path-safe and ".pdf". For
        ' example, location "Briefs" and name "Smith" give "Briefs\Brief_Smith.pdf".
        sBriefFileName = txtBABriefLocation.Text & "\Brief_" & MakeFilePathSafe(txtBABriefName.Text.Trim) & ".pdf"

        Dim sDateCreated As String
        ' Both dates are sent as yyyyMMdd strings built from the date pickers' SelectedDate
        ' values.
        sDateCreated = Format(dpBABriefCreated.SelectedDate, "yyyyMMdd")

        Dim sBriefDate As String
        sBriefDate = Format(dpBABriefPublished.SelectedDate, "yyyyMMdd")

        Dim sSQL As String
        sSQL = ResCode.GetSQLStatement("GenerateBrief", {msCurrentHandler, msCaseCode,
                                       sBriefName,
                                       sBriefDescription,
                                       sBriefAuthor,
                                       sBriefFileName,
                                       sDateCreated,
                                       sBriefDate,
                                       nCopyMostRecentBrief.ToString,
                                       nCopyFromBrief.ToString,
                                       nUseBriefTemplate.ToString,
                                       nCopyDocuments.ToString,
                                       nCopyAll.ToString})
        ' Both the return value and mnLastErrorCode are checked. A True result with a non-zero
        ' error code is reported as a failure and the wizard stays open. A False result with a
        ' zero code shows no message.
        If DBCode.ExecuteQuery(sSQL) Then
            If DBCode.mnLastErrorCode <> 0 Then
                MsgBox("Error Creating Brief: " & DBCode.mnLastErrorCode.ToString() & " - " & DBCode.msLastError)
            Else
                BackToFirstGrid()
                ListBriefs()
            End If
        Else
            If DBCode.mnLastErrorCode <> 0 Then
                MsgBox("Error Creating Brief: " & DBCode.mnLastErrorCode.ToString() & " - " & DBCode.msLastError)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Collapses one section row. It updates the bound item's visibility properties and also sets
    ''' the elements directly. The layout expected is a Grid parent holding the expand button at
    ''' child 0 and the collapse button at child 1, inside a StackPanel whose child 1 is the
    ''' documents ListView. Each direct change has its own Try, so a different layout only skips
    ''' that one change.
    ''' </summary>
    Private Sub CollapseSection(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim oDataItem As BriefSectionItem = DirectCast(DirectCast(sender, Button).DataContext, BriefSectionItem)

        oDataItem.ShowDocuments = Visibility.Collapsed
        oDataItem.CanExpand = Visibility.Visible
        oDataItem.CanCollapse = Visibility.Hidden

        Try
            CType(DirectCast(DirectCast(DirectCast(sender, Button).Parent, Grid).Parent, StackPanel).Children.Item(1), ListView).Visibility = Visibility.Collapsed
        Catch ex As Exception

        End Try
        Try
            CType(DirectCast(DirectCast(sender, Button).Parent, Grid).Children.Item(0), Button).Visibility = Visibility.Visible
        Catch ex As Exception

        End Try

        Try
            CType(DirectCast(DirectCast(sender, Button).Parent, Grid).Children.Item(1), Button).Visibility = Visibility.Hidden
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The mirror of CollapseSection. It shows the documents ListView, hides the expand button at
    ''' child 0 and shows the collapse button at child 1, on both the bound item and the elements
    ''' themselves.
    ''' </summary>
    Private Sub ExpandSection(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim oDataItem As BriefSectionItem = DirectCast(DirectCast(sender, Button).DataContext, BriefSectionItem)

        oDataItem.ShowDocuments = Visibility.Visible
        oDataItem.CanExpand = Visibility.Hidden
        oDataItem.CanCollapse = Visibility.Visible

        Try
            CType(DirectCast(DirectCast(DirectCast(sender, Button).Parent, Grid).Parent, StackPanel).Children.Item(1), ListView).Visibility = Visibility.Visible
        Catch ex As Exception
        End Try

        Try
            CType(DirectCast(DirectCast(sender, Button).Parent, Grid).Children.Item(0), Button).Visibility = Visibility.Hidden
        Catch ex As Exception
        End Try

        Try
            CType(DirectCast(DirectCast(sender, Button).Parent, Grid).Children.Item(1), Button).Visibility = Visibility.Visible
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Ticking the opt-out box clears the selection, which also empties the section list through
    ''' SelectionChanged, and disables the template list. Unticking only enables the list again, so
    ''' a template must be chosen afresh.
    ''' </summary>
    Private Sub chkBADoNotUseBriefTemplate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkBADoNotUseBriefTemplate.Click
        If chkBADoNotUseBriefTemplate.IsChecked Then
            lvCaseBriefTemplates.SelectedIndex = -1
            lvCaseBriefTemplates.IsEnabled = False
            lvTemplateSections.ItemsSource = Nothing
        Else
            lvCaseBriefTemplates.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Each help panel switches between Collapsed and Visible; a panel in any other state becomes
    ''' Collapsed on the first click.
    ''' </summary>
    Private Sub btnBAPopulate_ExplainCopyAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBAPopulate_ExplainCopyAll.Click
        If gBAPopulate_ExplainCopyAll.Visibility = Visibility.Collapsed Then
            gBAPopulate_ExplainCopyAll.Visibility = Visibility.Visible
        Else
            gBAPopulate_ExplainCopyAll.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub btnBAPopulate_ExplainCopyMatching_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBAPopulate_ExplainCopyMatching.Click
        If gBAPopulate_ExplainCopyMatching.Visibility = Visibility.Collapsed Then
            gBAPopulate_ExplainCopyMatching.Visibility = Visibility.Visible
        Else
            gBAPopulate_ExplainCopyMatching.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub btnBAPopulate_ExplainDoNotCopy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBAPopulate_ExplainDoNotCopy.Click
        If gBAPopulate_ExplainDoNotCopy.Visibility = Visibility.Collapsed Then
            gBAPopulate_ExplainDoNotCopy.Visibility = Visibility.Visible
        Else
            gBAPopulate_ExplainDoNotCopy.Visibility = Visibility.Collapsed
        End If
    End Sub

End Class
