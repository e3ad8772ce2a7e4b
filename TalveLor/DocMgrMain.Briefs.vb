' Opens the brief selected in lvBriefs in the brief maintenance view. BriefOpen swaps the visible
' panels and ribbons and enables or disables the editing controls according to the brief's
' Finalised flag. It then builds one BriefSectionItem per brief section, each filled with
' BriefDocInfo documents from a per-section query. A last section with ID 0 collects documents
' returned by the not-in-brief query for msCurrentHandler, msCaseCode and the brief ID. The list
' becomes lvBriefMaintenance's ItemsSource, optionally with one section selected and expanded.
' Most exit paths pump pending messages, call KillMyTimers(True) when ClosingDown is set, and
' otherwise size lvBriefMaintenance_col to the list width.
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class DocMgrMain
    Inherits Window

#Region "Briefs"


    ''' <summary>
    ''' nOpenSection is a section ID to show expanded and select, and nShowDocument is a document
    ''' recordid to locate within its section. Zero means none for both, because each is tested
    ''' directly in an If, where any nonzero Integer counts as True.
    ''' </summary>
    Private Sub BriefOpen(Optional ByVal nOpenSection As Integer = 0, Optional ByVal nShowDocument As Integer = 0)
        'Selected brief has been changed, display relevant items

        Dim sSQL As String

        If lvBriefs Is Nothing Then
            MsgBox("Can't open brief. List is not present")
            Exit Sub
        End If

        ' Returns without the column resize that the other early exits perform.
        If lvBriefs.SelectedItems Is Nothing Then Exit Sub    'Exit if brief has not been selected

        Try
            ' With no selection (index -1), the maintenance view is left as it is. Pending
            ' messages are pumped, timers are stopped if closing, and otherwise the column is set
            ' to the list width less 10, for example 390 for a list 400 wide.
            If lvBriefs.SelectedIndex < 0 Then
                System.Windows.Forms.Application.DoEvents()
                If ClosingDown Then
                    Try
                        Call KillMyTimers(True)
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If
                lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
                Exit Sub
            End If

            ' A multi-selection takes the same path as no selection, so a brief opens only when
            ' exactly one is selected.
            If lvBriefs.SelectedItems.Count <> 1 Then
                System.Windows.Forms.Application.DoEvents()
                If ClosingDown Then
                    Try
                        Call KillMyTimers(True)
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If
                lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Cannot open brief. An error occurred: " & vbNewLine & ex.ToString & vbNewLine & vbNewLine & ex.Message)
            Exit Sub


        End Try


        Dim nSortDocument As Integer
        Dim nSortSection As Integer

        Dim oBriefInfo As BriefInfo


        Try
            ' -1 means no matching section or document has been found yet.
            nSortDocument = -1
            nSortSection = -1

            ' SelectedItem is converted implicitly to BriefInfo. An item of any other type throws
            ' here, and the catch below reports it.
            oBriefInfo = lvBriefs.SelectedItem

            ' Section state from a previously opened brief is cleared before the new list is
            ' built.
            moCurrentSection = Nothing
            moCurrentSectionItem = Nothing
            moCurrentSectionSelection = Nothing

            lblBMBriefName.Content = oBriefInfo.TITLE
            gDocs.Visibility = Windows.Visibility.Hidden
            grdDocSearch.Visibility = Windows.Visibility.Hidden
            ribBrief.Visibility = Windows.Visibility.Collapsed
            gBriefs.Visibility = Windows.Visibility.Hidden
            ribBriefMaintenance.Visibility = Windows.Visibility.Collapsed
            gBriefWizard.Visibility = Windows.Visibility.Hidden
            gBriefMaintenance.Visibility = Windows.Visibility.Visible
            ' IsChecked is a nullable Boolean. In the indeterminate state the comparison yields
            ' Nothing, which If treats as False, so the preview column still gets star width.
            If chkShowPreview.IsChecked = False Then
                grdMainScreen.ColumnDefinitions(1).Width = New GridLength(0)
            Else
                grdMainScreen.ColumnDefinitions(1).Width = New GridLength(1, GridUnitType.Star)
            End If
            ribPreview.Visibility = Windows.Visibility.Visible
            ribBriefDragDrop.Visibility = Windows.Visibility.Visible
            ribBriefTemplates.Visibility = Windows.Visibility.Visible
            grdBriefSort.Visibility = Windows.Visibility.Visible
            gBriefGenerationWizard.Visibility = Windows.Visibility.Hidden

            ' A finalised brief can be unlocked but cannot be generated, sorted or extended. Its
            ' button images are dimmed to a third of full opacity, and the section and document
            ' move buttons below are hidden.
            If oBriefInfo.Finalised Then
                btnBriefUnlock.Visibility = Windows.Visibility.Visible
                btnBriefLock.Visibility = Windows.Visibility.Hidden
                imgBriefGenerate.Opacity = 0.33
                btnBriefGenerate.IsEnabled = False
                imgBriefSort.Opacity = 0.33
                btnBriefSort.IsEnabled = False
                imgBriefAddSection.Opacity = 0.33
                btnBriefAddSection.IsEnabled = False
            Else
                btnBriefLock.Visibility = Windows.Visibility.Visible
                btnBriefUnlock.Visibility = Windows.Visibility.Hidden
                btnBriefGenerate.IsEnabled = True
                imgBriefGenerate.Opacity = 1
                btnBriefSort.IsEnabled = True
                imgBriefSort.Opacity = 1
                btnBriefAddSection.IsEnabled = True
                imgBriefAddSection.Opacity = 1
            End If
            grdBriefActions.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception
            MsgBox("Cannot initialise the brief details screen. An error occurred: " & vbNewLine & ex.ToString & vbNewLine & vbNewLine & ex.Message)
            Exit Sub
        End Try

        '-------------------------------------------------------
        'Get Brief Sections Query

        Try
            sSQL = ResCode.GetSQLStatement("GetBriefSections", msCaseCode, oBriefInfo.ID.ToString)
        Catch ex As Exception
            MsgBox("Cannot get brief sections query. An error occurred: " & vbNewLine & ex.ToString & vbNewLine & vbNewLine & ex.Message)
            Exit Sub
        End Try

        Try
            ' Cleared before querying, so any exit below leaves an empty list rather than the
            ' previous brief's sections.
            lvBriefMaintenance.ItemsSource = Nothing
        Catch ex As Exception
            MsgBox("Cannot reset list. An error occurred: " & vbNewLine & ex.ToString & vbNewLine & vbNewLine & ex.Message)
            Exit Sub
        End Try

        Dim oData As DataSet = Nothing
        Dim aBriefSections As New List(Of BriefSectionItem)

        Try
            oData = DBCode.GetDataSetStayConnected(sSQL)
        Catch ex As Exception
            MsgBox("Cannot read Brief Sections. An error occurred: " & vbNewLine & ex.ToString & vbNewLine & vbNewLine & ex.Message)
            Exit Sub
        End Try

        ' A missing dataset, a dataset with no table and a table with no rows all end the same
        ' way. The list stays empty, and the not-included section is not added either.
        If oData Is Nothing Then
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception

            End Try
            If ClosingDown Then
                Try
                    Call KillMyTimers(True)
                Catch ex As Exception

                End Try
                Exit Sub
            End If
            Try
                lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
            Catch ex As Exception

            End Try

            Exit Sub
        End If

        If oData.Tables.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception

            End Try
            If ClosingDown Then
                Try
                    Call KillMyTimers(True)
                Catch ex As Exception

                End Try
                Exit Sub
            End If
            Try
                lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
            Catch ex As Exception

            End Try

            Exit Sub
        End If

        If oData.Tables(0).Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception

            End Try
            If ClosingDown Then
                Try
                    Call KillMyTimers(True)
                Catch ex As Exception

                End Try
                Exit Sub
            End If
            Try
                lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
            Catch ex As Exception

            End Try
            Exit Sub
        End If

        Dim nLoop As Integer = 0

        Dim oBriefSectionItem As BriefSectionItem

        ' Each row is one section. Sections keep the query's row order in aBriefSections, and the
        ' not-included section is appended after all of them.
        For Each row In oData.Tables(0).Rows
            oBriefSectionItem = New BriefSectionItem

            Try

                ' Columns are converted implicitly. A DBNull or incompatible value throws, and the
                ' catch then abandons the whole list, which stays empty because ItemsSource was
                ' cleared.
                oBriefSectionItem.SectionID = row.item("SectionID")
                If row.item("CoverPage") Then
                    oBriefSectionItem.bTypeCover = Windows.Visibility.Visible
                    oBriefSectionItem.bTypeNormal = Windows.Visibility.Hidden
                Else
                    oBriefSectionItem.bTypeCover = Windows.Visibility.Hidden
                    oBriefSectionItem.bTypeNormal = Windows.Visibility.Visible


                End If
                oBriefSectionItem.Sequence = row.item("Sequence")
                oBriefSectionItem.Section = row.item("Section")
                oBriefSectionItem.BriefID = row.item("ID")
                oBriefSectionItem.BriefTitle = row.item("Title")

                oBriefSectionItem.SectionDocuments = New List(Of BriefDocInfo)

                ' Example: for section rows with IDs 5, 7 and 9 and nOpenSection = 7, section 7 is
                ' the second row, so nSortSection becomes 1 (the count already added). Only that
                ' section gets ShowDocuments Visible.
                If nOpenSection Then
                    If nOpenSection = oBriefSectionItem.SectionID Then
                        nSortSection = aBriefSections.Count
                        oBriefSectionItem.ShowDocuments = Visibility.Visible
                    Else
                        oBriefSectionItem.ShowDocuments = Visibility.Collapsed
                    End If
                Else
                    oBriefSectionItem.ShowDocuments = Visibility.Collapsed
                End If

                ' Both arrows start hidden and are shown only once the section turns out to have
                ' documents.
                oBriefSectionItem.CanExpand = Visibility.Hidden
                oBriefSectionItem.CanCollapse = Visibility.Hidden
                If oBriefInfo.Finalised Then
                    oBriefSectionItem.ShowSectionMoveButtons = Visibility.Hidden
                Else
                    oBriefSectionItem.ShowSectionMoveButtons = Visibility.Visible
                End If
            Catch ex As Exception
                MsgBox("Error Reading Brief Section Properties for Item Number: " & nLoop.ToString & ". An error occurred: " & vbNewLine & ex.ToString & vbNewLine & vbNewLine & ex.Message)
                Exit Sub
            End Try

            'Now populate with documents

            Try
                ' A failure reading one section's documents is shown. The section is still
                ' added, keeping whatever documents were read before the error.
                sSQL = ResCode.GetSQLStatement("SectionDocuments", row.item("SectionID").ToString)

                Dim oDocuments As DataSet
                oDocuments = DBCode.GetDataSetStayConnected(sSQL)
                ' Among sections with documents, the opened section offers collapse and every
                ' other offers expand. Sections without documents show neither arrow.
                If (oDocuments.Tables.Count > 0) AndAlso (oDocuments.Tables(0).Rows.Count > 0) Then
                    If nOpenSection Then
                        If nOpenSection = oBriefSectionItem.SectionID Then
                            nSortSection = aBriefSections.Count
                            oBriefSectionItem.CanCollapse = Visibility.Visible
                        Else
                            oBriefSectionItem.CanExpand = Visibility.Visible
                        End If
                    Else
                        oBriefSectionItem.CanExpand = Visibility.Visible
                    End If
                    For Each docrow In oDocuments.Tables(0).Rows
                        ' nSortDocument becomes the document's zero-based position in its section.
                        ' For example, a match on the third row gives 2, because the count is read
                        ' before the document is added.
                        If nShowDocument Then
                            If nShowDocument = docrow.item("recordid") Then
                                nSortDocument = oBriefSectionItem.SectionDocuments.Count
                            End If
                        End If
                        Dim oBriefDocInfo As New BriefDocInfo
                        oBriefDocInfo.SectionID = row.item("SectionID")
                        oBriefDocInfo.DocumentName = docrow.item("DocumentName")
                        oBriefDocInfo.recordid = docrow.item("recordid")
                        oBriefDocInfo.SortOrder = docrow.item("SortOrder")
                        oBriefDocInfo.IMDocID = docrow.item("IMDOCID")
                        oBriefDocInfo.TrackReference = docrow.item("TrackReference")
                        oBriefDocInfo.FileLocation = docrow.item("FileLocation")
                        ' Gives a two-digit day, an abbreviated month name and a four-digit year.
                        ' The unformatted value is kept separately in DocumentDateTime.
                        oBriefDocInfo.DocumentDate = Format(docrow.item("Filedate"), "dd MMM yyyy")
                        oBriefDocInfo.DocumentDateTime = docrow.item("Filedate")
                        oBriefDocInfo.DocumentType = docrow.item("DocumentType")
                        oBriefDocInfo.DocumentClass = docrow.item("DocumentClass")
                        If oBriefInfo.Finalised Then
                            oBriefDocInfo.ShowDocMoveButtons = Visibility.Hidden
                        Else
                            oBriefDocInfo.ShowDocMoveButtons = Visibility.Visible
                        End If
                        oBriefSectionItem.SectionDocuments.Add(oBriefDocInfo)
                    Next
                End If


                Try
                    oDocuments.Dispose()
                    oDocuments = Nothing
                Catch ex As Exception

                End Try
                ' An opened section with no documents is collapsed again. nSortSection still
                ' points at it, so it is selected even though it is empty.
                If oBriefSectionItem.SectionDocuments.Count = 0 Then
                    oBriefSectionItem.ShowDocuments = Visibility.Collapsed
                End If

            Catch ex As Exception
                MsgBox("Cannot read the documents of Brief Section: " & oBriefSectionItem.Section & vbNewLine & ex.Message)
            End Try

            ' Reached even after the document catch above, so each section row that passed the
            ' property step appears in the list.
            aBriefSections.Add(oBriefSectionItem)

            nLoop = nLoop + 1

        Next

        ' This synthetic section uses ID 0 and Sequence 0, has no cover or normal type icon, and
        ' never shows move buttons.
        oBriefSectionItem = New BriefSectionItem
        Try
            oBriefSectionItem.SectionID = 0
            oBriefSectionItem.bTypeCover = Windows.Visibility.Hidden
            oBriefSectionItem.bTypeNormal = Windows.Visibility.Hidden
            oBriefSectionItem.Sequence = 0
            oBriefSectionItem.Section = "(Documents Not Included in this Brief)"
            oBriefSectionItem.BriefID = oBriefInfo.ID
            oBriefSectionItem.BriefTitle = oBriefInfo.TITLE
            oBriefSectionItem.SectionDocuments = New List(Of BriefDocInfo)
            oBriefSectionItem.ShowDocuments = Visibility.Collapsed

            oBriefSectionItem.CanExpand = Visibility.Hidden
            oBriefSectionItem.CanCollapse = Visibility.Hidden
            oBriefSectionItem.ShowSectionMoveButtons = Visibility.Hidden
        Catch ex As Exception
            MsgBox("Error creating 'Not Included' Section: " & vbNewLine & ex.ToString & vbNewLine & vbNewLine & ex.Message)
            Exit Sub
        End Try

        Dim sStage As String = ""

        Try
            sStage = "Get SQL statement"
            ' Unlike the section queries, this one also takes msCurrentHandler.
            sSQL = ResCode.GetSQLStatement("DocumentsNotInBrief", msCurrentHandler, msCaseCode, oBriefInfo.ID.ToString)
            sStage = "Get Dataset"
            Dim oDocuments As DataSet
            oDocuments = DBCode.GetDataSetStayConnected(sSQL)
            sStage = "Check Tables Count"
            ' When no tables or rows come back, the section is still added, with an empty document
            ' list and no expand arrow.
            If oDocuments.Tables.Count > 0 Then
                sStage = "Check Rows Count"
                If oDocuments.Tables(0).Rows.Count > 0 Then
                    oBriefSectionItem.CanExpand = Visibility.Visible

                    sStage = "Process " & oDocuments.Tables(0).Rows.Count.ToString & " rows"
                    For Each rowDocs In oDocuments.Tables(0).Rows
                        Dim oBriefDocInfo As New BriefDocInfo
                        ' SectionID, recordid and SortOrder are 0, matching the synthetic
                        ' section's ID of 0. Move buttons are hidden whether or not the brief is
                        ' finalised.
                        oBriefDocInfo.SectionID = 0
                        oBriefDocInfo.DocumentName = rowDocs.item("DocumentName")
                        oBriefDocInfo.recordid = 0
                        oBriefDocInfo.SortOrder = 0
                        oBriefDocInfo.IMDocID = rowDocs.item("IMDOCID")
                        oBriefDocInfo.TrackReference = rowDocs.item("TrackReference")
                        oBriefDocInfo.FileLocation = rowDocs.item("FileLocation")
                        oBriefDocInfo.DocumentDate = Format(rowDocs.item("FileDate"), "dd MMM yyyy")
                        oBriefDocInfo.DocumentDateTime = rowDocs.item("FileDate")
                        oBriefDocInfo.DocumentType = rowDocs.item("DocumentType")
                        oBriefDocInfo.DocumentClass = rowDocs.item("DocumentClass")
                        oBriefDocInfo.ShowDocMoveButtons = Visibility.Hidden
                        oBriefSectionItem.SectionDocuments.Add(oBriefDocInfo)
                    Next
                End If
            End If
        Catch ex As Exception
            ' sStage names the step that failed. The section is still added below, with whatever
            ' rows were read before the error.
            MsgBox("error getting documents not in Brief: " & vbNewLine & sStage & vbNewLine & vbNewLine & ex.ToString & " - " & ex.Message)
        End Try
        aBriefSections.Add(oBriefSectionItem)

        Try
            ' Index 0 always exists here, because the not-included section has just been appended.
            If aBriefSections(0).SectionDocuments Is Nothing Then
                aBriefSections(0).SectionDocuments = New List(Of BriefDocInfo)
            End If
            lvBriefMaintenance.ItemsSource = aBriefSections
        Catch ex As Exception
            MsgBox(ex.ToString & ": " & ex.Message)
        End Try

        Try
            ' Only a section matched by nOpenSection is selected. With -1 the freshly bound list
            ' keeps its default selection.
            If nSortSection > -1 Then
                lvBriefMaintenance.SelectedIndex = nSortSection
            End If
        Catch ex As Exception
            MsgBox("error trying to set Selected Index to: " & nSortSection.ToString & vbNewLine & vbNewLine & ex.ToString & vbNewLine & ex.Message)
        End Try

        ' The sections dataset is disposed only now, after every row has been read.
        If Not oData Is Nothing Then
            oData.Dispose()
            oData = Nothing
        End If


        ' The normal end of the method repeats the early-exit ending. Pending messages are
        ' processed, then ClosingDown is checked, and errors from DoEvents, KillMyTimers and the
        ' resize are all ignored.
        Try
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception

        End Try
        If ClosingDown Then
            Try
                Call KillMyTimers(True)
            Catch ex As Exception

            End Try
            Exit Sub
        End If
        Try
            lvBriefMaintenance_col.Width = lvBriefMaintenance.ActualWidth - 10
        Catch ex As Exception

        End Try
    End Sub



#End Region

End Class
