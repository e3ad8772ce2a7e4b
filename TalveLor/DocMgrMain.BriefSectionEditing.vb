Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Input

Partial Public Class DocMgrMain
  Inherits System.Windows.Window

  ''' <summary>
  ''' Every editing handler in this file checks the selected brief's Finalised flag first and stops
  ''' with a message before touching the section or the database. This handler takes the section
  ''' from the clicked image's DataContext, so the image must be bound to a BriefSectionItem or
  ''' nothing happens.
  ''' </summary>
  Private Sub MoveSectionTop(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    Dim oItem = lvBriefs.SelectedItem
    Dim sSQL As String
    Dim oImage1 As Image
    Dim oSection As BriefSectionItem

    If CType(oItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If

    oImage1 = TryCast(sender, Image)
    If oImage1 Is Nothing Then Exit Sub

    oSection = TryCast(oImage1.DataContext, BriefSectionItem)
    If oSection Is Nothing Then Exit Sub

    sSQL = ResCode.GetSQLStatement("MoveSectionTop", _
                                            oSection.SectionID.ToString)
    ' The brief is reloaded only when the statement succeeds. A section whose documents are
    ' showing reopens with no arguments, and a collapsed one is passed by SectionID to BriefOpen.
    If DBCode.ExecuteQuery(sSQL) Then

      If oSection.ShowDocuments = Visibility.Visible Then
        BriefOpen()
      Else
        BriefOpen(oSection.SectionID)
      End If
    End If

  End Sub

  ''' <summary>
  ''' The four document-move handlers share one body and call the same
  ''' MoveBriefDocumentWithinSection statement. They differ only in the two flags passed after the
  ''' record id: Bottom 1/1, Down 1/0, Up 0/0, Top 0/1.
  ''' </summary>
  Private Sub MoveSectionDocumentBottom(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    Dim oItem = lvBriefs.SelectedItem
    Dim sSQL As String
    Dim oImage1 As Image
    Dim oBriefDoc As BriefDocInfo

    If CType(oItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If

    oImage1 = TryCast(sender, Image)
    If oImage1 Is Nothing Then Exit Sub

    ' The clicked image must be bound to a BriefDocInfo; a section or other item makes the handler
    ' return without running any statement.
    oBriefDoc = TryCast(oImage1.DataContext, BriefDocInfo)
    If oBriefDoc Is Nothing Then Exit Sub

    sSQL = ResCode.GetSQLStatement("MoveBriefDocumentWithinSection", _
                                          oBriefDoc.recordid.ToString, _
                                                  "1", "1")
    ' After a successful move, the brief reopens with both the section and the moved document's
    ' recordid, so the reload can return to that document.
    If DBCode.ExecuteQuery(sSQL) Then
      BriefOpen(oBriefDoc.SectionID, oBriefDoc.recordid)
    End If

  End Sub

  Private Sub MoveSectionDocumentDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    Dim oItem = lvBriefs.SelectedItem
    Dim sSQL As String
    Dim oImage1 As Image
    Dim oBriefDoc As BriefDocInfo

    If CType(oItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If

    oImage1 = TryCast(sender, Image)
    If oImage1 Is Nothing Then Exit Sub

    oBriefDoc = TryCast(oImage1.DataContext, BriefDocInfo)
    If oBriefDoc Is Nothing Then Exit Sub

    ' The flags are 1 then 0, unlike Bottom's 1 then 1; only this pair separates the two
    ' statements.
    sSQL = ResCode.GetSQLStatement("MoveBriefDocumentWithinSection", _
                                          oBriefDoc.recordid.ToString, _
                                                  "1", "0")
    If DBCode.ExecuteQuery(sSQL) Then
      BriefOpen(oBriefDoc.SectionID, oBriefDoc.recordid)
    End If

  End Sub

  Private Sub MoveSectionDocumentUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    Dim oItem = lvBriefs.SelectedItem
    Dim sSQL As String
    Dim oImage1 As Image
    Dim oBriefDoc As BriefDocInfo

    If CType(oItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If

    oImage1 = TryCast(sender, Image)
    If oImage1 Is Nothing Then Exit Sub

    oBriefDoc = TryCast(oImage1.DataContext, BriefDocInfo)
    If oBriefDoc Is Nothing Then Exit Sub

    ' The flags are 0 and 0; swapping either digit turns this into a Top or Down move.
    sSQL = ResCode.GetSQLStatement("MoveBriefDocumentWithinSection", _
                                          oBriefDoc.recordid.ToString, _
                                                  "0", "0")
    If DBCode.ExecuteQuery(sSQL) Then
      BriefOpen(oBriefDoc.SectionID, oBriefDoc.recordid)
    End If

  End Sub

  Private Sub MoveSectionDocumentTop(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    Dim oItem = lvBriefs.SelectedItem
    Dim sSQL As String
    Dim oImage1 As Image
    Dim oBriefDoc As BriefDocInfo

    If CType(oItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If

    oImage1 = TryCast(sender, Image)
    If oImage1 Is Nothing Then Exit Sub

    oBriefDoc = TryCast(oImage1.DataContext, BriefDocInfo)
    If oBriefDoc Is Nothing Then Exit Sub

    ' The flags are 0 then 1, the mirror of Down's 1 then 0.
    sSQL = ResCode.GetSQLStatement("MoveBriefDocumentWithinSection", _
                                          oBriefDoc.recordid.ToString, _
                                                  "0", "1")
    If DBCode.ExecuteQuery(sSQL) Then
      BriefOpen(oBriefDoc.SectionID, oBriefDoc.recordid)
    End If

  End Sub

  Private Sub btnNewBrief_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNewBrief.Click
    NewBrief()
  End Sub

  ''' <summary>
  ''' Hides every brief and document panel, resets the preview, then returns the wizard to its first
  ''' grid before showing it. Showing gBriefWizard last means it only appears after
  ''' BackToFirstBAGrid has reset it.
  ''' </summary>
  Private Sub NewBrief()

    ' Hidden keeps each grid's layout space, while the two ribbons are Collapsed and take no
    ' space.
    gDocs.Visibility = Visibility.Hidden
    grdDocSearch.Visibility = Visibility.Hidden
    ribBrief.Visibility = Visibility.Collapsed
    gBriefs.Visibility = Visibility.Hidden
    grdBriefActions.Visibility = Visibility.Hidden
    ribBriefMaintenance.Visibility = Visibility.Collapsed
    gBriefWizard.Visibility = Visibility.Hidden

    ' The InvokeScript command fails on the first call after opening a Brief
    wbPreview.Source = New Uri("about:blank")
    wbPreview.Visibility = Visibility.Hidden

    ' The wizard was hidden just above, so this reset happens while it is not on screen.
    BackToFirstBAGrid()

    gBriefWizard.Visibility = Visibility.Visible

  End Sub
  ''' <summary>
  ''' Opens the selected brief on double-click, but only while the briefs grid is visible.
  ''' Double-clicks elsewhere do nothing.
  ''' </summary>
  Private Sub BriefDoubleClick(sender As Object, e As MouseButtonEventArgs)

    Dim blnIsBriefsVisible As Boolean

    ' If reading the visibility throws, the message shows the exception and blnIsBriefsVisible
    ' stays False, so no brief is opened.
    Try

      blnIsBriefsVisible = (gBriefs.Visibility = Windows.Visibility.Visible)

    Catch ex As Exception
      MsgBox("Error checking Visibility: " & vbNewLine & _
             ex.ToString & vbNewLine & _
             ex.Message)

    End Try

    If blnIsBriefsVisible Then
      BriefOpen()
    End If

  End Sub

  Private Sub lvBriefs_MnuOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles lvBriefs_MnuOpen.Click
    BriefOpen()
  End Sub

  ''' <summary>
  ''' Both items are reset on every opening: Open starts disabled and the new-brief item enabled.
  ''' Each check below exits early and leaves Open disabled.
  ''' </summary>
  Private Sub lvBriefs_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles lvBriefs.ContextMenuOpening
    lvBriefs_MnuOpen.IsEnabled = False
    lvBriefs_Briefs.IsEnabled = True

    ' If no Briefs, then nothing, so disable MnuOpen
    If lvBriefs.Items.Count = 0 Then Exit Sub

    If lvBriefs.SelectedIndex < 0 Then Exit Sub ' If nothing selected, then nothing, so disable MnuOpen

    ' Open is enabled only when exactly one brief is selected. Two selected briefs leave it
    ' disabled even though SelectedIndex is valid.
    If lvBriefs.SelectedItems.Count <> 1 Then Exit Sub

    lvBriefs_MnuOpen.IsEnabled = True
  End Sub

  Private Sub lvBriefs_Briefs_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles lvBriefs_Briefs.Click
    NewBrief()
  End Sub

  ''' <summary>
  ''' Acts as a copy step for a later paste. It stores the focused section list's selected documents
  ''' and clears moCurrentSection, so PasteSectionDocs must find its target section afresh.
  ''' </summary>
  Private Sub CopySectionDocs(sender As Object, e As System.Windows.RoutedEventArgs)

    Dim oItem = lvBriefs.SelectedItem

    If CType(oItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If

    ' The previous clipboard selection is dropped before the null check, so a copy with no current
    ' section leaves nothing to paste.
    moCurrentSectionSelection = Nothing
    If moCurrentSection Is Nothing Then Exit Sub

    ' SelectedItems is held as the collection itself, not a snapshot of its items.
    moCurrentSectionSelection = moCurrentSection.SelectedItems
    moCurrentSection = Nothing
  End Sub
  ''' <summary>
  ''' Moves the copied documents into the target section with one MoveBriefDocuments statement. The
  ''' statement is given XML of the form &lt;docs tosection=.. briefid=..&gt;&lt;doc recordid=..
  ''' .../&gt;&lt;/docs&gt;, with one doc element per copied item.
  ''' </summary>
  Private Sub PasteSectionDocs(sender As Object, e As RoutedEventArgs)

    Dim sSQL As String
    Dim iSectionID As Integer
    Dim oSection As BriefSectionItem
    Dim oBriefDoc As BriefDocInfo

    Dim xmlDoc As New XmlDocument()
    Dim xmlDocs As XmlElement
    Dim xmlDoc1 As XmlElement
    Dim xmlAttr As XmlAttribute

    ' 20140615 upd 0.6.0
    Dim oItem = lvBriefs.SelectedItem

    If CType(oItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If

    ' Paste needs a prior CopySectionDocs; without a stored selection there is nothing to move.
    If moCurrentSectionSelection Is Nothing Then Exit Sub

    oSection = Nothing

    If moCurrentSection IsNot Nothing Then
      oSection = TryCast(moCurrentSection.DataContext, BriefSectionItem)
    End If

    ' When both moCurrentSection and moCurrentSectionItem are set, moCurrentSectionItem wins as
    ' the target section.
    If moCurrentSectionItem IsNot Nothing Then
      oSection = moCurrentSectionItem
    End If

    ' With no target section, both the target and the clipboard are cleared, so a second paste
    ' attempt also does nothing.
    If oSection Is Nothing Then
      moCurrentSection = Nothing
      moCurrentSectionSelection = Nothing
      Exit Sub
    End If

    xmlDocs = xmlDoc.CreateElement("docs")
    xmlDoc.AppendChild(xmlDocs)

    ' The tosection and briefid attributes come from the target section, not from the copied
    ' documents.
    xmlAttr = xmlDoc.CreateAttribute("tosection")
    xmlAttr.Value = oSection.SectionID.ToString
    xmlDocs.Attributes.Append(xmlAttr)

    xmlAttr = xmlDoc.CreateAttribute("briefid")
    xmlAttr.Value = oSection.BriefID.ToString
    xmlDocs.Attributes.Append(xmlAttr)

    Try
      For Each oBriefDoc In moCurrentSectionSelection

        ' iSectionID is overwritten on each pass, so it ends as the source section of the last
        ' copied document. If the selection is empty it stays 0.
        iSectionID = oBriefDoc.SectionID

        xmlDoc1 = xmlDoc.CreateElement("doc")
        xmlDocs.AppendChild(xmlDoc1)

        xmlAttr = xmlDoc.CreateAttribute("recordid")
        xmlAttr.Value = oBriefDoc.recordid.ToString
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("DocumentName")
        xmlAttr.Value = oBriefDoc.DocumentName
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("IMDocID")
        xmlAttr.Value = oBriefDoc.IMDocID
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("TrackReference")
        xmlAttr.Value = oBriefDoc.TrackReference.ToString
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("DocumentDate")
        ' The "yyyyMMdd" format gives an eight-digit year-month-day string with no separators.
        xmlAttr.Value = Format(oBriefDoc.DocumentDateTime, "yyyyMMdd")
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("FileLocation")
        xmlAttr.Value = oBriefDoc.FileLocation
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("DocumentType")
        xmlAttr.Value = oBriefDoc.DocumentType
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("DocumentClass")
        xmlAttr.Value = oBriefDoc.DocumentClass
        xmlDoc1.Attributes.Append(xmlAttr)

      Next
    Catch ex As Exception

    End Try

    sSQL = ResCode.GetSQLStatement("MoveBriefDocuments", _
                                      xmlDoc.InnerXml)

    If DBCode.ExecuteQuery(sSQL) Then
      ' With Stay in Section ticked, the brief reopens at the source section taken from the last
      ' document. Otherwise it reopens at the paste target. IsChecked being Nothing counts as
      ' unticked.
      If chkStayInSection.IsChecked Then
        BriefOpen(iSectionID)
      Else
        BriefOpen(oSection.SectionID)
      End If
    End If

    ' The clipboard is cleared whether or not the statement succeeded, so each copy can be pasted
    ' at most once.
    moCurrentSectionSelection = Nothing

  End Sub
  ''' <summary>
  ''' Removes the selected documents from their section by reusing MoveBriefDocuments with tosection
  ''' set to 0. Section 0 is what the rename handlers describe as the case documents not in the
  ''' brief. The selected documents go through moCurrentSectionSelection, so a delete also discards
  ''' any pending copy.
  ''' </summary>
  Private Sub DeleteSectionDocs(sender As Object, e As RoutedEventArgs)

    Dim sSQL As String
    Dim iSectionID As Integer
    Dim oBriefDoc As BriefDocInfo

    Dim xmlDoc As New XmlDocument()
    Dim xmlDocs As XmlElement
    Dim xmlDoc1 As XmlElement
    Dim xmlAttr As XmlAttribute

    If CType(lvBriefs.SelectedItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If

    moCurrentSectionSelection = Nothing
    If moCurrentSection Is Nothing Then Exit Sub

    ' As in CopySectionDocs, the selection is taken from the focused section list and
    ' moCurrentSection is cleared straight after.
    moCurrentSectionSelection = moCurrentSection.SelectedItems
    moCurrentSection = Nothing

    xmlDocs = xmlDoc.CreateElement("docs")
    xmlDoc.AppendChild(xmlDocs)

    xmlAttr = xmlDoc.CreateAttribute("tosection")
    ' A target of 0 sends the documents to the not-in-brief pseudo-section instead of another real
    ' section.
    xmlAttr.Value = "0"
    xmlDocs.Attributes.Append(xmlAttr)

    xmlAttr = xmlDoc.CreateAttribute("briefid")
    ' The brief id comes from the selected brief itself, because there is no target section object
    ' here to read it from.
    xmlAttr.Value = CType(lvBriefs.SelectedItem, BriefInfo).ID
    xmlDocs.Attributes.Append(xmlAttr)

    Try
      For Each oBriefDoc In moCurrentSectionSelection

        ' After the loop this holds the section of the last selected document, which is the
        ' section the brief reopens at.
        iSectionID = oBriefDoc.SectionID

        xmlDoc1 = xmlDoc.CreateElement("doc")
        xmlDocs.AppendChild(xmlDoc1)

        xmlAttr = xmlDoc.CreateAttribute("recordid")
        xmlAttr.Value = oBriefDoc.recordid.ToString
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("DocumentName")
        xmlAttr.Value = oBriefDoc.DocumentName
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("IMDocID")
        xmlAttr.Value = oBriefDoc.IMDocID
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("TrackReference")
        xmlAttr.Value = oBriefDoc.TrackReference.ToString
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("DocumentDate")
        xmlAttr.Value = Format(oBriefDoc.DocumentDateTime, "yyyyMMdd")
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("FileLocation")
        xmlAttr.Value = oBriefDoc.FileLocation
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("DocumentType")
        xmlAttr.Value = oBriefDoc.DocumentType
        xmlDoc1.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("DocumentClass")
        xmlAttr.Value = oBriefDoc.DocumentClass
        xmlDoc1.Attributes.Append(xmlAttr)
      Next
    Catch ex As Exception

    End Try

    sSQL = ResCode.GetSQLStatement("MoveBriefDocuments", _
                                      xmlDoc.InnerXml)
    If DBCode.ExecuteQuery(sSQL) Then
      BriefOpen(iSectionID)
    End If

    moCurrentSectionSelection = Nothing

  End Sub

  ''' <summary>
  ''' Runs the ToggleSectionType statement for the section selected in the maintenance list and
  ''' reloads the brief on success. The maintenance selection is checked before the Finalised flag,
  ''' so with nothing selected there no message appears.
  ''' </summary>
  Private Sub ToggleSectionType(sender As Object, e As RoutedEventArgs)

    Dim sSQL As String
    Dim oSection As BriefSectionItem

    If lvBriefMaintenance.SelectedIndex < 0 Then Exit Sub

    Dim oItem = lvBriefs.SelectedItem

    If CType(oItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If

    oSection = TryCast(lvBriefMaintenance.SelectedItem, BriefSectionItem)
    If oSection Is Nothing Then Exit Sub

    sSQL = ResCode.GetSQLStatement("ToggleSectionType", _
                                         oSection.SectionID.ToString)
    If DBCode.ExecuteQuery(sSQL) Then
      BriefOpen()
    End If
  End Sub

  ''' <summary>
  ''' Reorders all documents of the selected brief in one statement. It requires exactly one brief
  ''' selected before the Finalised check and the statement run.
  ''' </summary>
  Private Sub btnBriefSort_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBriefSort.Click
    Dim sSQL As String

    If lvBriefs.SelectedIndex < 0 Then Exit Sub
    If lvBriefs.SelectedItems.Count <> 1 Then Exit Sub

    Dim oItem = lvBriefs.SelectedItem

    If CType(oItem, BriefInfo).Finalised Then
      MsgBox("This Brief has been Finalised. You cannot change it at this time")
      Exit Sub
    End If
    sSQL = ResCode.GetSQLStatement("ReorderAllBriefDocuments", _
                                      CType(oItem, BriefInfo).ID.ToString)
    If DBCode.ExecuteQuery(sSQL) Then
      BriefOpen()
    End If

  End Sub

  ''' <summary>
  ''' Window state is saved when the pointer leaves the Stay in Section box, after any click on it
  ''' has been made.
  ''' </summary>
  Private Sub chkStayInSection_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles chkStayInSection.MouseLeave
    SaveWindowState()
  End Sub

  ''' <summary>
  ''' Starts an in-place rename of a section. It responds only to a left click made while either Alt
  ''' key is held, on a brief that is not finalised. It swaps the section's label for its edit box
  ''' and selects all of the box's text.
  ''' </summary>
  Private Sub ClickSectionName(sender As Object, e As MouseButtonEventArgs)

    Dim oSection As BriefSectionItem
    Dim oUIElement As UIElement
    Dim ctTextboxClicked As System.Windows.Controls.TextBox = Nothing
    Dim lbLabelClicked As Label = Nothing

    Dim oItem = lvBriefs.SelectedItem
    If CType(oItem, BriefInfo).Finalised Then
      Exit Sub
    End If

    If e.ChangedButton <> System.Windows.Input.MouseButton.Left Then
      Exit Sub
    End If

    ' The condition exits unless at least one Alt key is down; a plain click falls through to
    ' other behaviour.
    If (Not System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftAlt) And (Not System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightAlt))) Then
      Exit Sub
    End If

    oSection = sender.DataContext
    ' SectionID 0 marks the pseudo-section of case documents outside the brief, which has no
    ' stored name to update.
    If oSection.SectionID = 0 Then
      MsgBox("This is not actually a Section in this brief. It represents those Case documents that are not currently in the Brief. It cannot be renamed.", MsgBoxStyle.Information, "Cannot rename this")
      Exit Sub
    End If

    ' The search walks the label's sibling Grid children. A candidate of the wrong name is reset
    ' to Nothing so the next child can be tried. Once a TextBox named txtEditSectionName and a
    ' Label named lblSectionName are found, later children are no longer cast.
    For Each oUIElement In CType(CType(sender, Label).Parent, Grid).Children
      If ctTextboxClicked Is Nothing Then
        ctTextboxClicked = TryCast(oUIElement, TextBox)
      End If
      If lbLabelClicked Is Nothing Then
        lbLabelClicked = TryCast(oUIElement, Label)
      End If

      If ctTextboxClicked IsNot Nothing Then
        If ctTextboxClicked.Name <> "txtEditSectionName" Then
          ctTextboxClicked = Nothing

        End If
      End If

      If lbLabelClicked IsNot Nothing Then
        If lbLabelClicked.Name <> "lblSectionName" Then
          lbLabelClicked = Nothing
        End If
      End If
    Next

    If ctTextboxClicked Is Nothing Then Exit Sub
    If lbLabelClicked Is Nothing Then Exit Sub

    ' The label is hidden rather than collapsed, so the row keeps its size while the box is shown
    ' in its place.
    lbLabelClicked.Visibility = Visibility.Hidden
    ctTextboxClicked.Visibility = Visibility.Visible

    ctTextboxClicked.SelectionStart = 0
    ctTextboxClicked.SelectionLength = ctTextboxClicked.Text.Length
    ctTextboxClicked.Focus()

  End Sub

  ''' <summary>
  ''' Ends a section rename by swapping the edit box back for the label and saving the name. It runs
  ''' with no Finalised or Alt check.
  ''' </summary>
  Private Sub ExitingSectionName(sender As Object, e As RoutedEventArgs)

    Dim oSection As BriefSectionItem
    Dim oUIElement As UIElement
    Dim ctTextboxClicked As System.Windows.Controls.TextBox = Nothing
    Dim lbLabelClicked As Label = Nothing

    ' Unlike the click handler, a non-section DataContext simply returns instead of failing.
    oSection = TryCast(sender.DataContext, BriefSectionItem)
    If oSection Is Nothing Then Exit Sub

    For Each oUIElement In CType(CType(sender, TextBox).Parent, Grid).Children
      If ctTextboxClicked Is Nothing Then
        ctTextboxClicked = TryCast(oUIElement, TextBox)
      End If
      If lbLabelClicked Is Nothing Then
        lbLabelClicked = TryCast(oUIElement, Label)
      End If

      If ctTextboxClicked IsNot Nothing Then
        If ctTextboxClicked.Name <> "txtEditSectionName" Then
          ctTextboxClicked = Nothing

        End If
      End If

      If lbLabelClicked IsNot Nothing Then
        If lbLabelClicked.Name <> "lblSectionName" Then
          lbLabelClicked = Nothing
        End If
      End If
    Next

    If ctTextboxClicked Is Nothing Then Exit Sub
    If lbLabelClicked Is Nothing Then Exit Sub

    ctTextboxClicked.Visibility = Visibility.Hidden
    lbLabelClicked.Visibility = Visibility.Visible

    ' The name saved is oSection.Section, not the edit box's text directly. A name that is
    ' Nothing, empty or only spaces is stored as "(no name)".
    Dim sText As String = oSection.Section
    Dim sSQL As String

    If String.IsNullOrEmpty(sText) Then sText = ""
    If sText.Trim = "" Then sText = "(no name)"

    sSQL = ResCode.GetSQLStatement("UpdateBriefSectionName", _
                                         oSection.SectionID.ToString, _
                                         sText)
    DBCode.ExecuteQuery(sSQL)

  End Sub

  ''' <summary>
  ''' Handles keys in the section-name box. Enter commits the typed name, Escape reloads the brief
  ''' through BriefOpen, and every other key is ignored.
  ''' </summary>
  Private Sub KeyupSectionName(sender As Object, e As System.Windows.Input.KeyEventArgs)

    Select Case e.Key
      Case Key.Enter
        'Return
      Case Key.Escape
        BriefOpen()
        Exit Sub
      Case Else
        Exit Sub
    End Select

    Dim oSection As BriefSectionItem
    Dim oUIElement As UIElement
    Dim ctTextboxClicked As System.Windows.Controls.TextBox = Nothing
    Dim lbLabelClicked As Label = Nothing

    oSection = sender.DataContext

    For Each oUIElement In CType(CType(sender, TextBox).Parent, Grid).Children
      If ctTextboxClicked Is Nothing Then
        ctTextboxClicked = TryCast(oUIElement, TextBox)
      End If
      If lbLabelClicked Is Nothing Then
        lbLabelClicked = TryCast(oUIElement, Label)
      End If

      If ctTextboxClicked IsNot Nothing Then
        If ctTextboxClicked.Name <> "txtEditSectionName" Then
          ctTextboxClicked = Nothing

        End If
      End If

      If lbLabelClicked IsNot Nothing Then
        If lbLabelClicked.Name <> "lblSectionName" Then
          lbLabelClicked = Nothing
        End If
      End If
    Next

    If ctTextboxClicked Is Nothing Then Exit Sub
    If lbLabelClicked Is Nothing Then Exit Sub

    ' Here the box's own text is used, normalised the same way as in ExitingSectionName. For
    ' example, "   " becomes "(no name)". The result is written to the section object and the
    ' label before the box is hidden.
    Dim sText As String = ctTextboxClicked.Text
    Dim sSQL As String

    If String.IsNullOrEmpty(sText) Then sText = ""
    If sText.Trim = "" Then sText = "(no name)"

    oSection.Section = sText
    lbLabelClicked.Content = sText

    ctTextboxClicked.Visibility = Visibility.Hidden
    lbLabelClicked.Visibility = Visibility.Visible

    sSQL = ResCode.GetSQLStatement("UpdateBriefSectionName", _
                                         oSection.SectionID.ToString, _
                                         sText)
    ' The database update comes after the screen change, so a failed statement still leaves the
    ' new name displayed.
    DBCode.ExecuteQuery(sSQL)

  End Sub

  ''' <summary>
  ''' Starts an in-place rename of a brief document's name. It needs a left click with Alt held and
  ''' neither Ctrl nor Shift, on a brief that is not finalised. It swaps the TextBlock
  ''' lblBriefDocumentName for the TextBox txtEditBriefDocumentName in the same Grid.
  ''' </summary>
  Private Sub ClickBriefDocumentName(sender As Object, e As MouseButtonEventArgs)

    Dim ctUIElement As UIElement
    Dim ctTextboxClicked As System.Windows.Controls.TextBox = Nothing
    Dim lbLabelClicked As System.Windows.Controls.TextBlock = Nothing

    If e.ChangedButton <> System.Windows.Input.MouseButton.Left Then
      Exit Sub
    End If

    Dim oItem = lvBriefs.SelectedItem
    If CType(oItem, BriefInfo).Finalised Then
      Exit Sub
    End If

    ' Any Ctrl or Shift key makes the click return early here, leaving it as an ordinary selection
    ' click.
    If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftCtrl) Then
      Exit Sub
    End If
    If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightCtrl) Then
      Exit Sub
    End If
    If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftShift) Then
      Exit Sub
    End If
    If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightShift) Then
      Exit Sub
    End If
    If (Not System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftAlt) And (Not System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightAlt))) Then
      Exit Sub
    End If


    ' The timers are stopped before the pseudo-section check, so they stay stopped even when the
    ' rename is refused.
    KillMyTimers(True)

    Dim oBriefDoc As BriefDocInfo

    oBriefDoc = sender.DataContext
    If oBriefDoc.SectionID = 0 Then
      MsgBox("This is not actually a Section in this brief. It represents those Case documents that are not currently in the Brief. Its documents cannot be renamed.", MsgBoxStyle.Information, "Cannot rename this")
      Exit Sub
    End If

    ' This is the same first-match-by-name search as for sections, here over a TextBlock and its
    ' sibling TextBox.
    For Each ctUIElement In CType(CType(sender, TextBlock).Parent, Grid).Children
      If ctTextboxClicked Is Nothing Then
        ctTextboxClicked = TryCast(ctUIElement, TextBox)
      End If
      If lbLabelClicked Is Nothing Then
        lbLabelClicked = TryCast(ctUIElement, TextBlock)
      End If

      If ctTextboxClicked IsNot Nothing Then
        If ctTextboxClicked.Name <> "txtEditBriefDocumentName" Then
          ctTextboxClicked = Nothing

        End If
      End If
      If lbLabelClicked IsNot Nothing Then
        If lbLabelClicked.Name <> "lblBriefDocumentName" Then
          lbLabelClicked = Nothing

        End If
      End If
    Next

    If ctTextboxClicked Is Nothing Then Exit Sub
    If lbLabelClicked Is Nothing Then Exit Sub

    lbLabelClicked.Visibility = Visibility.Hidden
    ctTextboxClicked.Visibility = Visibility.Visible

    ctTextboxClicked.SelectionStart = 0
    ctTextboxClicked.SelectionLength = ctTextboxClicked.Text.Length
    ctTextboxClicked.Focus()


  End Sub

  ''' <summary>
  ''' Starts an Alt-click date change for a brief document through a dispatcher timer instead of
  ''' acting at once. The clicked TextBlock is held in moBriefDocumentDate for whatever handles
  ''' mdtChangeBriefDocDate.
  ''' </summary>
  Private Sub ClickBriefDocumentDate(sender As Object, e As MouseButtonEventArgs)

    Dim ctTextblockClicked As TextBlock = Nothing
    Dim oBriefDoc As BriefDocInfo

    If e.ChangedButton <> System.Windows.Input.MouseButton.Left Then
      Exit Sub
    End If

    ' Here the timers are stopped before the Finalised check, so even a click on a finalised brief
    ' stops them.
    KillMyTimers(True)

    Dim oItem = lvBriefs.SelectedItem
    If CType(oItem, BriefInfo).Finalised Then
      Exit Sub
    End If

    ' The stored TextBlock is cleared before the modifier checks, so an early return leaves no
    ' date from an earlier click to act on.
    moBriefDocumentDate = Nothing

    If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftCtrl) Then
      Exit Sub
    End If
    If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightCtrl) Then
      Exit Sub
    End If
    If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftShift) Then
      Exit Sub
    End If
    If System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightShift) Then
      Exit Sub
    End If
    If (Not System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftAlt) And (Not System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightAlt))) Then
      Exit Sub
    End If

    oBriefDoc = sender.DataContext
    If oBriefDoc.SectionID = 0 Then
      MsgBox("This is not actually a Section in this brief. It represents those Case documents that are not currently in the Brief. You can't change its document dates.", MsgBoxStyle.Information, "Cannot rename this")
      Exit Sub
    End If

    ctTextblockClicked = TryCast(sender, TextBlock)
    If ctTextblockClicked IsNot Nothing Then

      moBriefDocumentDate = ctTextblockClicked

      Try
        ' The timer is created at ApplicationIdle priority with a 1 ms interval. Its tick is
        ' therefore held until the dispatcher has no higher-priority work, which lets this mouse
        ' event finish first.
        mdtChangeBriefDocDate = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
        mdtChangeBriefDocDate.Interval = TimeSpan.FromMilliseconds(1)
        mdtChangeBriefDocDate.Start()

      Catch ex As Exception
        ' If creating or starting the timer throws, the cursor is reset to the arrow.
        Mouse.SetCursor(Input.Cursors.Arrow)

      End Try

    End If

  End Sub

End Class
