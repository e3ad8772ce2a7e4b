Imports System.IO
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

#Region "Setup Briefs Buttons"

    ''' <summary>
    ''' Supports both the new-brief wizard and the brief maintenance screen. For the wizard it fills
    ''' the brief info defaults from the file-locations query (creating folders as needed), resets
    ''' the step grids and lists the sections of the chosen template. For maintenance it sets up the
    ''' context menus, moves selected documents between sections by drag and drop, previews a single
    ''' selected document and reorders sections. Edits are gated on the Finalised flag of
    ''' lvBriefs.SelectedItem. The handlers share moCurrentSection, moCurrentSectionItem and
    ''' moCurrentSectionSelection, and after each successful database change they redraw the view
    ''' through BriefOpen.
    ''' </summary>
    Private Sub SetBriefInfoDefaults()
        Dim sSQL As String
        Dim oData As DataSet = Nothing

        Dim vParams(1) As String
        vParams(0) = msCaseCode
        vParams(1) = msDocumentNamingMethod
        sSQL = ResCode.GetSQLStatement("GetFileLocations", vParams)
        Debug.Print(sSQL)

        oData = DBCode.GetDataSet(sSQL)

        If oData Is Nothing Then Exit Sub
        If oData.Tables.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Exit Sub
        End If
        If oData.Tables(0).Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Exit Sub
        End If

        ' A non-zero Continue column means the location lookup refused. Its Error text is shown
        ' and nothing is filled in, so the step 5 fields keep whatever they held before.
        If oData.Tables(0).Rows(0).Item("Continue") <> 0 Then
            MsgBox(oData.Tables(0).Rows(0).Item("Error").ToString, MsgBoxStyle.Exclamation, "Cannot establish Client Folder")
            oData.Dispose()
            oData = Nothing
            Exit Sub
        End If

        Dim sBriefFolder As String
        Dim sName As String
        Dim sUNCBriefFolder As String

        sBriefFolder = oData.Tables(0).Rows(0).Item("DocumentFolder")
        sUNCBriefFolder = oData.Tables(0).Rows(0).Item("UNCDocumentFolder")

        ' The three folders are created in order, starting with the UNCSCWPFolder location, then
        ' the client folder, then the brief folder, each inside its own Try so that one failure
        ' does not stop the others. Failures are silent, and the location box is still set to the
        ' UNC brief folder.
        Try
            If Not Directory.Exists(oData.Tables(0).Rows(0).Item("UNCSCWPFolder")) Then
                Directory.CreateDirectory(oData.Tables(0).Rows(0).Item("UNCSCWPFolder"))
            End If
        Catch ex As Exception

        End Try
        Try
            If Not Directory.Exists(oData.Tables(0).Rows(0).Item("UNCClientFolder")) Then
                Directory.CreateDirectory(oData.Tables(0).Rows(0).Item("UNCClientFolder"))
            End If
        Catch ex As Exception

        End Try
        Try
            If Not Directory.Exists(sUNCBriefFolder) Then
                Directory.CreateDirectory(sUNCBriefFolder)
            End If
        Catch ex As Exception

        End Try

        txtBABriefLocation.Text = sUNCBriefFolder
        dpBABriefCreated.SelectedDate = Date.Now.Date
        dpBABriefPublished.SelectedDate = Date.Now.Date
        txtBABriefAuthor.Text = msCurrentHandlerName
        ' The description keeps any line breaks. The name has vbNewLine replaced by spaces and is
        ' cut to 200 characters. For example, a 250-character case description gives "Brief for "
        ' followed by its first 190 characters.
        sName = "Brief for " & msCaseDescription
        txtBABriefDescription.Text = sName
        sName = sName.Replace(vbNewLine, " ")
        If sName.Length > 200 Then
            sName = sName.Substring(0, 200)
        End If
        txtBABriefName.Text = sName

        oData.Dispose()
        oData = Nothing
    End Sub

    ''' <summary>
    ''' Resets the wizard to step 1. The Cancel handlers call this before BackToFirstGrid, so the
    ''' wizard starts over on its next use.
    ''' </summary>
    Private Sub BackToFirstBAGrid()
        gBA06Overview.Visibility = Windows.Visibility.Hidden
        gBA05BriefInfo.Visibility = Windows.Visibility.Hidden
        gBA04Populate.Visibility = Windows.Visibility.Hidden
        gBA03BriefTemplate.Visibility = Windows.Visibility.Hidden
        gBA02CopyBrief.Visibility = Windows.Visibility.Hidden
        gBA01Welcome.Visibility = Windows.Visibility.Visible
    End Sub


    ''' <summary>
    ''' Shows the sections of the selected template in lvTemplateSections. A negative index,
    ''' including the one set by the opt-out box, empties that list. The rows are built as in step
    ''' 1's recent-brief list, except that SectionID comes from the ID column and no brief ID or
    ''' title is set.
    ''' </summary>
    Private Sub lvCaseBriefTemplates_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvCaseBriefTemplates.SelectionChanged
        If lvCaseBriefTemplates.SelectedIndex < 0 Then
            lvTemplateSections.ItemsSource = Nothing
            Exit Sub
        End If

        Dim oSection As BriefSectionItem
        Dim colNewCollection As List(Of BriefSectionItem)
        Dim oTemplate As BriefTemplateItem
        Dim sSQL As String
        Dim oData As DataSet
        Dim oRow As Object

        ' SelectedItem is converted to BriefTemplateItem here, and if that conversion throws, the
        ' section list is cleared and nothing is queried.
        Try
            oTemplate = lvCaseBriefTemplates.SelectedItem
        Catch ex As Exception
            lvTemplateSections.ItemsSource = Nothing
            Exit Sub
        End Try

        Dim vParams(0) As String
        vParams(0) = oTemplate.ID.ToString
        sSQL = ResCode.GetSQLStatement("BriefTemplateSections", vParams)

        If lvTemplateSections.ItemsSource IsNot Nothing Then
            lvTemplateSections.ItemsSource = Nothing
        End If

        colNewCollection = New List(Of BriefSectionItem)

        oData = DBCode.GetDataSet(sSQL)

        ' The list was already unbound above, so a template with no sections, or a failed query,
        ' leaves the section list empty.
        If oData Is Nothing Then Exit Sub
        If oData.Tables.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Exit Sub
        End If
        If oData.Tables(0).Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Exit Sub
        End If

        For Each oRow In oData.Tables(0).Rows
            oSection = New BriefSectionItem
            oSection.SectionID = oRow.Item("ID")
            If oRow.Item("CoverPage") Then
                oSection.bTypeCover = Visibility.Visible
                oSection.bTypeNormal = Visibility.Hidden
            Else
                oSection.bTypeCover = Visibility.Hidden
                oSection.bTypeNormal = Visibility.Visible
            End If

            oSection.Sequence = oRow.Item("Sequence")
            oSection.Section = oRow.Item("Section")

            colNewCollection.Add(oSection)
        Next

        lvTemplateSections.ItemsSource = colNewCollection
        oData.Dispose()
        oData = Nothing

    End Sub

#End Region


#Region "Brief Maintenance"

    ''' <summary>
    ''' Context-menu handler for the document list of each section. The menu items are found by
    ''' position: 0 Copy, 1 Move to, 2 Paste, 3 Remove. The sender is recorded as moCurrentSection
    ''' for the menu commands. The Move-to list is refilled and items are enabled from the selection
    ''' and the stored document selection. The menu is then opened directly and the event marked
    ''' handled.
    ''' </summary>
    Private Sub CheckSectionContext(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs)
        Const CopyDocuments As Integer = 0
        Const MoveDocumentsToSection As Integer = 1
        Const PasteDocuments As Integer = 2
        Const RemoveDocuments As Integer = 3

        KillMyTimers(True)

        ' Both targets are reset on every opening so that a command can never act on the target of
        ' an earlier menu.
        moCurrentSection = Nothing
        moCurrentSectionItem = Nothing

        Dim oListView As ListView = TryCast(sender, ListView)
        If oListView Is Nothing Then Exit Sub

        ' Returning without marking the event handled leaves the main section list to
        ' lvBriefMaintenance_ContextMenuOpening.
        If oListView.Name = "lvBriefMaintenance" Then Exit Sub

        moCurrentSection = oListView

        Dim oContextMenu As ContextMenu = Nothing
        Dim oMenuCopy As MenuItem = Nothing
        Dim oMenuMoveTo As MenuItem = Nothing
        Dim oMenuPaste As MenuItem = Nothing
        Dim oMenuRemove As MenuItem = Nothing

        Try
            oContextMenu = oListView.ContextMenu
            If oContextMenu IsNot Nothing Then
                oMenuCopy = TryCast(oContextMenu.Items(CopyDocuments), MenuItem)
            End If

            If oContextMenu IsNot Nothing Then
                oMenuMoveTo = TryCast(oContextMenu.Items(MoveDocumentsToSection), MenuItem)
                Try
                    'need to run through the colection and take out all the sections that are already listed elsewhere
                    Dim colNewCollection As New List(Of BriefSectionItem)
                    ' Move-to targets are every section in lvBriefMaintenance except SectionID 0
                    ' and the section this list belongs to. For example, with sections 0, 12 and
                    ' 15 and this list showing section 12, only 15 is offered. The targets go into
                    ' a ListView named lvBSections inside the first sub-item; any failure here
                    ' leaves that list unchanged.
                    Dim oSecToCheck As BriefSectionItem = oListView.DataContext
                    For Each oIt As BriefSectionItem In lvBriefMaintenance.ItemsSource
                        If oIt.SectionID <> 0 And oIt.SectionID <> oSecToCheck.SectionID Then
                            colNewCollection.Add(oIt)
                        End If
                    Next

                    Dim oF2 As FrameworkElement = oMenuMoveTo.Items(0)
                    Dim oLB As ListView = LogicalTreeHelper.FindLogicalNode(oF2, "lvBSections")
                    oLB.ItemsSource = colNewCollection
                Catch ex As Exception

                End Try
            End If

            If oContextMenu IsNot Nothing Then
                oMenuPaste = TryCast(oContextMenu.Items(PasteDocuments), MenuItem)
            End If

            If oContextMenu IsNot Nothing Then
                oMenuRemove = TryCast(oContextMenu.Items(RemoveDocuments), MenuItem)
            End If

        Catch ex As Exception

        End Try

        Dim oSec As BriefSectionItem
        oSec = oListView.DataContext

        ' With nothing selected, Copy, Move and Remove are disabled. Remove is also never enabled
        ' for the section whose SectionID is 0, even when documents are selected.
        If oListView.SelectedItems.Count = 0 Then
            oMenuCopy.IsEnabled = False
            oMenuMoveTo.IsEnabled = False
            oMenuRemove.IsEnabled = False
        Else
            oMenuCopy.IsEnabled = True
            oMenuMoveTo.IsEnabled = True
            If oSec.SectionID = 0 Then
                oMenuRemove.IsEnabled = False
            Else
                oMenuRemove.IsEnabled = True
            End If
        End If

        ' Paste is enabled only when a stored selection exists, is not empty, and its first
        ' document's SectionID differs from this section's. For example, documents taken from
        ' section 12 cannot be pasted back into 12. Each exit opens the menu and marks the event
        ' handled.
        If moCurrentSectionSelection Is Nothing Then
            oMenuPaste.IsEnabled = False
            oContextMenu.IsOpen = True
            e.Handled = True
            Exit Sub
        End If

        If moCurrentSectionSelection.Count = 0 Then
            oMenuPaste.IsEnabled = False
            oContextMenu.IsOpen = True
            e.Handled = True
            Exit Sub
        End If

        Dim oDoc As BriefDocInfo = moCurrentSectionSelection.Item(0)

        If oDoc.SectionID = oSec.SectionID Then
            oMenuPaste.IsEnabled = False
            oContextMenu.IsOpen = True
            e.Handled = True
            Exit Sub
        End If

        oMenuPaste.IsEnabled = True
        oContextMenu.IsOpen = True
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Context-menu handler for the main section list. Positions 0, 2 and 3 are taken as Paste,
    ''' Delete Section and Toggle Type. A finalised brief or an empty selection disables all three.
    ''' Unlike CheckSectionContext, this handler does not open the menu itself or mark the event
    ''' handled, so the menu opens in the normal way.
    ''' </summary>
    Private Sub lvBriefMaintenance_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles lvBriefMaintenance.ContextMenuOpening
        Dim oListView As ListView
        Dim ob As BriefInfo
        Dim oContextMenu As ContextMenu = Nothing
        Dim oMenuPaste As MenuItem = Nothing
        Dim oMenuDeleteSection As MenuItem = Nothing
        Dim oMenuToggleType As MenuItem = Nothing

        KillMyTimers(True)

        ob = lvBriefs.SelectedItem

        moCurrentSection = Nothing
        moCurrentSectionItem = Nothing

        oListView = TryCast(sender, ListView)
        If oListView Is Nothing Then Exit Sub
        If oListView.Name <> "lvBriefMaintenance" Then Exit Sub

        Try
            oContextMenu = oListView.ContextMenu
            If oContextMenu IsNot Nothing Then
                oMenuPaste = TryCast(oContextMenu.Items(0), MenuItem)
                oMenuDeleteSection = TryCast(oContextMenu.Items(2), MenuItem)
                oMenuToggleType = TryCast(oContextMenu.Items(3), MenuItem)

            End If

        Catch ex As Exception

        End Try


        If ob.Finalised <> 0 Then
            oMenuPaste.IsEnabled = False
            oMenuDeleteSection.IsEnabled = False
            oMenuToggleType.IsEnabled = False
            Exit Sub
        End If

        If oListView.SelectedItems.Count = 0 Then
            oMenuPaste.IsEnabled = False
            oMenuDeleteSection.IsEnabled = False
            oMenuToggleType.IsEnabled = False
            Exit Sub
        End If

        ' When the selection is a section row, it becomes moCurrentSectionItem and
        ' moCurrentSection stays empty, so the commands act on the section itself and not on a
        ' document list.
        moCurrentSectionItem = TryCast(oListView.SelectedItem, BriefSectionItem)
        If moCurrentSectionItem IsNot Nothing Then
            moCurrentSection = Nothing
        End If

        ' Paste follows the same rule as in CheckSectionContext, tested against the selected
        ' section's SectionID.
        If moCurrentSectionSelection Is Nothing Then
            oMenuPaste.IsEnabled = False
        ElseIf moCurrentSectionSelection.Count = 0 Then
            oMenuPaste.IsEnabled = False
        Else 'disable target section
            Dim oDoc As BriefDocInfo = moCurrentSectionSelection.Item(0)

            If oDoc.SectionID = moCurrentSectionItem.SectionID Then
                oMenuPaste.IsEnabled = False
            Else
                oMenuPaste.IsEnabled = True
            End If

        End If

        ' Section 0 cannot be deleted or have its type toggled, whatever else is enabled.
        If moCurrentSectionItem.SectionID = 0 Then
            oMenuDeleteSection.IsEnabled = False
            oMenuToggleType.IsEnabled = False
        Else
            oMenuDeleteSection.IsEnabled = True
            oMenuToggleType.IsEnabled = True

        End If

    End Sub

    ''' <summary>
    ''' Starts a drag from a section's document list when the brief is not finalised, documents are
    ''' selected and the left button is down. The data carried is the ListView itself, so the drop
    ''' handlers read its DataContext to get the source section and its SelectedItems to get the
    ''' documents.
    ''' </summary>
    Private Sub CheckSectionDocDragDrop(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim oLV As ListView
        Dim ob As BriefInfo
        Dim oTextBox As TextBox = Nothing

        ob = lvBriefs.SelectedItem

        If ob.Finalised <> 0 Then Exit Sub

        oLV = TryCast(sender, ListView)
        If oLV Is Nothing Then Exit Sub

        If oLV.SelectedItems.Count = 0 Then Exit Sub

        If e.LeftButton <> System.Windows.Input.MouseButtonState.Pressed Then Exit Sub

        'need to check if we are dragging from a section name textbox. if so jump out
        Try
            oTextBox = TryCast(e.OriginalSource, TextBox)
        Catch ex As Exception

        End Try

        ' Moving the mouse inside a TextBox, where section names are edited, must not start a
        ' drag, so that text selection in the box still works.
        If oTextBox IsNot Nothing Then Exit Sub

        Try
            DragDrop.DoDragDrop(oLV, oLV, DragDropEffects.Move)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub DragEnterListItem(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)

    End Sub

    ''' <summary>
    ''' Sets the drag effect to Move or None while hovering. Move requires ListView data whose
    ''' DataContext is a section, plus a target found from the element under the pointer, trying a
    ''' ListView, then a Label, then an Image, then a Button, whose section ID differs from the
    ''' source's. When the brief is finalised, it returns without setting Effects or Handled.
    ''' </summary>
    Private Sub DragOverListItem(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        Dim ob As BriefInfo
        Dim oLV As ListView
        Dim oSectionFrom As BriefSectionItem = Nothing
        Dim oSectionTo As BriefSectionItem = Nothing

        oLV = Nothing
        Dim oButt As Button
        Dim oImage As Image
        Dim oLabel As Label
        Dim oListView As ListView
        oListView = Nothing
        oLabel = Nothing
        oImage = Nothing
        oButt = Nothing

        ob = lvBriefs.SelectedItem

        If ob.Finalised <> 0 Then Exit Sub

        If e.Data.GetDataPresent("System.Windows.Controls.ListView") = False Then
            e.Effects = DragDropEffects.None
            e.Handled = True
            Exit Sub
        End If

        Try
            oLV = e.Data.GetData("System.Windows.Controls.ListView")
        Catch ex As Exception
            e.Effects = DragDropEffects.None
            e.Handled = True
            Exit Sub
        End Try

        Try
            oSectionFrom = oLV.DataContext
        Catch ex As Exception

        End Try

        If oSectionFrom Is Nothing Then
            e.Effects = DragDropEffects.None
            e.Handled = True
            Exit Sub
        End If

        oListView = TryCast(e.Source, System.Windows.Controls.ListView)
        If oListView IsNot Nothing Then
            oSectionTo = oListView.DataContext
        End If
        If oSectionTo Is Nothing Then
            oLabel = TryCast(e.Source, System.Windows.Controls.Label)
            If oLabel IsNot Nothing Then
                oSectionTo = oLabel.DataContext
            End If
        End If

        If oSectionTo Is Nothing Then
            oImage = TryCast(e.Source, System.Windows.Controls.Image)
            If oImage IsNot Nothing Then
                oSectionTo = oImage.DataContext
            End If
        End If

        If oSectionTo Is Nothing Then
            oButt = TryCast(e.Source, System.Windows.Controls.Button)
            If oButt IsNot Nothing Then
                oSectionTo = oButt.DataContext
            End If
        End If

        If oSectionTo Is Nothing Then
            e.Effects = DragDropEffects.None
            e.Handled = True
            Exit Sub
        End If

        ' Dropping onto the section the documents came from is refused, because it would not move
        ' anything.
        If oSectionFrom.SectionID = oSectionTo.SectionID Then
            e.Effects = DragDropEffects.None
            e.Handled = True
            Exit Sub
        End If

        e.Effects = DragDropEffects.Move
        e.Handled = True

    End Sub

    Private Sub DragLeaveListItem(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
    End Sub

    ''' <summary>
    ''' Runs the same checks as DragOverListItem, then builds XML with a root docs element carrying
    ''' the target's tosection and briefid attributes and one doc element per selected document. The
    ''' XML is sent as the single parameter of MoveBriefDocuments. For example, two documents
    ''' dropped on section 15 of brief 7 give &lt;docs tosection="15" briefid="7"&gt; with two doc
    ''' children.
    ''' </summary>
    Private Sub DragDropListItem(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
        Dim ob As BriefInfo
        KillMyTimers(True)

        ob = lvBriefs.SelectedItem
        If ob.Finalised <> 0 Then Exit Sub

        If e.Data.GetDataPresent("System.Windows.Controls.ListView") = False Then Exit Sub

        Dim oLV As ListView
        Try
            oLV = e.Data.GetData("System.Windows.Controls.ListView")
        Catch ex As Exception
            Exit Sub
        End Try

        Dim oSectionFrom As BriefSectionItem = Nothing
        Dim oSectionTo As BriefSectionItem = Nothing

        Try
            oSectionFrom = oLV.DataContext
        Catch ex As Exception

        End Try
        If oSectionFrom Is Nothing Then Exit Sub

        Dim oButt As Button
        Dim oImage As Image
        Dim oLabel As Label
        Dim oListView As ListView
        oListView = Nothing
        oLabel = Nothing
        oImage = Nothing
        oButt = Nothing

        oListView = TryCast(e.Source, System.Windows.Controls.ListView)
        If oListView IsNot Nothing Then
            oSectionTo = oListView.DataContext
        End If
        If oSectionTo Is Nothing Then
            oLabel = TryCast(e.Source, System.Windows.Controls.Label)
            If oLabel IsNot Nothing Then
                oSectionTo = oLabel.DataContext
            End If
        End If

        If oSectionTo Is Nothing Then
            oImage = TryCast(e.Source, System.Windows.Controls.Image)
            If oImage IsNot Nothing Then
                oSectionTo = oImage.DataContext
            End If
        End If

        If oSectionTo Is Nothing Then
            oButt = TryCast(e.Source, System.Windows.Controls.Button)
            If oButt IsNot Nothing Then
                oSectionTo = oButt.DataContext
            End If
        End If
        If oSectionTo Is Nothing Then Exit Sub

        If oSectionFrom.SectionID = oSectionTo.SectionID Then Exit Sub

        ' Both section IDs are saved before the statement runs so that the redraw afterwards can
        ' pick one of them.
        Dim iFrom As Integer = oSectionFrom.SectionID
        Dim iTo As Integer = oSectionTo.SectionID
        Dim oXML As New XmlDocument
        Dim oDocsElement As XmlElement
        Dim oRootElement As XmlElement = oXML.CreateElement("docs")
        oXML.AppendChild(oRootElement)
        Dim oAttribute As XmlAttribute
        oAttribute = oXML.CreateAttribute("tosection")
        oAttribute.Value = oSectionTo.SectionID.ToString
        oRootElement.Attributes.Append(oAttribute)
        oAttribute = oXML.CreateAttribute("briefid")
        oAttribute.Value = oSectionTo.BriefID.ToString
        oRootElement.Attributes.Append(oAttribute)

        ' Each doc element records the document's recordid, name, IMDocID, TrackReference, date as
        ' yyyyMMdd, file location, type and class. An exception ends the loop, and the statement
        ' is still sent with the elements built up to that point.
        Try

            For Each odoc As BriefDocInfo In oLV.SelectedItems
                oDocsElement = oXML.CreateElement("doc")
                oRootElement.AppendChild(oDocsElement)

                oAttribute = oXML.CreateAttribute("recordid")
                oAttribute.Value = odoc.recordid.ToString
                oDocsElement.Attributes.Append(oAttribute)

                oAttribute = oXML.CreateAttribute("DocumentName")
                oAttribute.Value = odoc.DocumentName
                oDocsElement.Attributes.Append(oAttribute)

                oAttribute = oXML.CreateAttribute("IMDocID")
                oAttribute.Value = odoc.IMDocID
                oDocsElement.Attributes.Append(oAttribute)

                oAttribute = oXML.CreateAttribute("TrackReference")
                oAttribute.Value = odoc.TrackReference.ToString
                oDocsElement.Attributes.Append(oAttribute)

                oAttribute = oXML.CreateAttribute("DocumentDate")
                oAttribute.Value = Format(odoc.DocumentDateTime, "yyyyMMdd")
                oDocsElement.Attributes.Append(oAttribute)

                oAttribute = oXML.CreateAttribute("FileLocation")
                oAttribute.Value = odoc.FileLocation
                oDocsElement.Attributes.Append(oAttribute)

                oAttribute = oXML.CreateAttribute("DocumentType")
                oAttribute.Value = odoc.DocumentType
                oDocsElement.Attributes.Append(oAttribute)

                oAttribute = oXML.CreateAttribute("DocumentClass")
                oAttribute.Value = odoc.DocumentClass
                oDocsElement.Attributes.Append(oAttribute)

            Next
        Catch ex As Exception

        End Try

        Const ksSwitchSectionDocuments As String = "MoveBriefDocuments"

        Dim sSQL As String
        Dim vParams(0) As String
        vParams(0) = oXML.InnerXml
        sSQL = ResCode.GetSQLStatement(ksSwitchSectionDocuments, vParams)

        ' After a successful move, BriefOpen gets the source section's ID when chkStayInSection is
        ' ticked and the target's ID otherwise.
        If DBCode.ExecuteQuery(sSQL) Then
            If chkStayInSection.IsChecked Then
                BriefOpen(iFrom, 0)
            Else
                BriefOpen(iTo, 0)
            End If
        End If

    End Sub


#End Region

#Region "Preview"
    ''' <summary>
    ''' Previews a document only when exactly one item is selected; any other selection, or a
    ''' missing file location, blanks and hides the browser. DoEvents handles pending messages
    ''' before the selection is read, and nothing is done while the window is closing down. IMDocID
    ''' is passed only when mbIManageActive is set and is an empty string otherwise.
    ''' </summary>
    Private Sub LVSectionDocSelChange(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        'Preview doc if only 1 item selected. Blank otherwise
        KillMyTimers(True)

        System.Windows.Forms.Application.DoEvents()

        Dim oDoc As BriefDocInfo
        Dim sIMDocID As String
        Dim sFile As String

        If ClosingDown Then
            Try
                KillMyTimers(True)
            Catch ex As Exception

            End Try
            Exit Sub
        End If

        Dim oLV As ListView

        oLV = TryCast(sender, ListView)
        If oLV Is Nothing Then
            wbPreview.Source = New Uri("about:blank")
            wbPreview.Visibility = Windows.Visibility.Hidden
            Exit Sub
        End If

        If oLV.SelectedItems.Count <> 1 Then
            wbPreview.Source = New Uri("about:blank")
            wbPreview.Visibility = Windows.Visibility.Hidden
            Exit Sub
        End If

        oDoc = oLV.SelectedItems.Item(0)

        Try
            sFile = oDoc.FileLocation
        Catch ex As Exception
            wbPreview.Source = New Uri("about:blank")
            wbPreview.Visibility = Windows.Visibility.Hidden
            Exit Sub
        End Try

        If mbIManageActive Then
            Try
                sIMDocID = oDoc.IMDocID
            Catch ex As Exception
                wbPreview.Source = New Uri("about:blank")
                wbPreview.Visibility = Windows.Visibility.Hidden
                Exit Sub
            End Try
        Else
            sIMDocID = ""
        End If

        'check preview column

        Try
            ' A width of zero for column 1 of the main grid means the preview pane is closed, so
            ' nothing is submitted.
            If grdMainScreen.ColumnDefinitions(1).Width.Value = 0 Then
                wbPreview.Source = New Uri("about:blank")
                wbPreview.Visibility = Windows.Visibility.Hidden
                Exit Sub
            End If

            ' The Adobe setting is copied into Preview before each submit, so ticking or unticking
            ' chkAdobe takes effect on the next selection change.
            If chkAdobe.IsChecked Then
                Preview.mbUseAdobe = True
            Else
                Preview.mbUseAdobe = False
            End If

            e.Handled = True
            Preview.SubmitPreview(sFile, sIMDocID, msTempFolder, wbPreview)
        Catch ex As Exception
            MsgBox("Error submitting Preview: " & ex.ToString & " - " & ex.Message)
        End Try
    End Sub


#End Region


#Region "Document position routines"


    ''' <summary>
    ''' Clicking a section's image sends its SectionID to MoveSectionBottom. A finalised brief is
    ''' refused with a message. On success BriefOpen is called with 0 when the section's documents
    ''' were showing and with the SectionID otherwise.
    ''' </summary>
    Private Sub MoveSectionBottom(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim ob As BriefInfo = lvBriefs.SelectedItem
        If ob.Finalised <> 0 Then
            MsgBox("This Brief has been Finalised. You cannot change it at this time")
            Exit Sub
        End If

        Dim oiSection As Image = TryCast(sender, System.Windows.Controls.Image)
        If oiSection Is Nothing Then Exit Sub
        Dim oSection As BriefSectionItem = TryCast(oiSection.DataContext, BriefSectionItem)
        If oSection Is Nothing Then Exit Sub

        Const ksMoveSection As String = "MoveSectionBottom"

        Dim sSQL As String
        Dim vParams(0) As String
        vParams(0) = oSection.SectionID.ToString
        sSQL = ResCode.GetSQLStatement(ksMoveSection, vParams)

        If DBCode.ExecuteQuery(sSQL) Then
            If oSection.ShowDocuments = Visibility.Visible Then
                BriefOpen(0, 0)
            Else
                BriefOpen(oSection.SectionID, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like MoveSectionBottom, with the MoveSectionDown statement, the same finalised check
    ''' and the same choice of BriefOpen argument.
    ''' </summary>
    Private Sub MoveSectionDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim ob As BriefInfo = lvBriefs.SelectedItem
        If ob.Finalised <> 0 Then
            MsgBox("This Brief has been Finalised. You cannot change it at this time")
            Exit Sub
        End If

        Dim oiSection As Image = TryCast(sender, System.Windows.Controls.Image)
        If oiSection Is Nothing Then Exit Sub
        Dim oSection As BriefSectionItem = TryCast(oiSection.DataContext, BriefSectionItem)
        If oSection Is Nothing Then Exit Sub

        Const ksMoveSection As String = "MoveSectionDown"

        Dim sSQL As String
        Dim vParams(0) As String
        vParams(0) = oSection.SectionID.ToString
        sSQL = ResCode.GetSQLStatement(ksMoveSection, vParams)

        If DBCode.ExecuteQuery(sSQL) Then
            If oSection.ShowDocuments = Visibility.Visible Then
                BriefOpen(0, 0)
            Else
                BriefOpen(oSection.SectionID, 0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works like MoveSectionBottom, with the MoveSectionUp statement, the same finalised check and
    ''' the same choice of BriefOpen argument.
    ''' </summary>
    Private Sub MoveSectionUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim ob As BriefInfo = lvBriefs.SelectedItem
        If ob.Finalised <> 0 Then
            MsgBox("This Brief has been Finalised. You cannot change it at this time")
            Exit Sub
        End If

        Dim oiSection As Image = TryCast(sender, System.Windows.Controls.Image)
        If oiSection Is Nothing Then Exit Sub
        Dim oSection As BriefSectionItem = TryCast(oiSection.DataContext, BriefSectionItem)
        If oSection Is Nothing Then Exit Sub

        Const ksMoveSection As String = "MoveSectionUp"

        Dim sSQL As String
        Dim vParams(0) As String
        vParams(0) = oSection.SectionID.ToString
        sSQL = ResCode.GetSQLStatement(ksMoveSection, vParams)

        If DBCode.ExecuteQuery(sSQL) Then
            If oSection.ShowDocuments = Visibility.Visible Then
                BriefOpen(0, 0)
            Else
                BriefOpen(oSection.SectionID, 0)
            End If
        End If

    End Sub

#End Region


End Class
