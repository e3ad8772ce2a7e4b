''' <summary>
''' Quicksort routines that reorder the shared colDocuments list of a brief section's documents,
''' as DocumentSorting does for the document list. Each sorts only the inclusive index range it is
''' given.
''' </summary>
Public Class BriefDocSorting

    ''' <summary>
    ''' All routines reorder this one list in place; callers point it at a section's documents
    ''' before each sort.
    ''' </summary>
    Public Shared colDocuments As New List(Of BriefDocInfo)

    ''' <summary>
    ''' Sorts colDocuments(nLoStart..nHiStart) into ascending SortOrder, the order of the brief.
    ''' </summary>
    Public Shared Sub QuickSortOriginal(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub

        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As Integer
        xMid = colDocuments.Item(nMiddle).SortOrder

        While nLo <= nHi
            While colDocuments.Item(nLo).SortOrder < xMid
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).SortOrder > xMid
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As BriefDocInfo = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortOriginal(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortOriginal(nLoStart, nHi)
    End Sub

    ''' <summary>
    ''' Sorts the range ascending by DocumentDateTime, with ties ordered by SortOrder.
    ''' </summary>
    Public Shared Sub QuickSortDateUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub

        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As DateTime
        xMid = colDocuments.Item(nMiddle).DocumentDateTime

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).SortOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).DocumentDateTime < xMid Or (colDocuments.Item(nLo).DocumentDateTime = xMid And colDocuments.Item(nLo).SortOrder < nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocumentDateTime > xMid Or (colDocuments.Item(nHi).DocumentDateTime = xMid And colDocuments.Item(nHi).SortOrder > nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As BriefDocInfo = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortDateUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortDateUp(nLoStart, nHi)
    End Sub

    ''' <summary>
    ''' Sorts the range ascending by DocumentName ignoring case, with ties ordered by SortOrder.
    ''' </summary>
    Public Shared Sub QuickSortDocUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub

        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).DocumentName.ToUpper

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).SortOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).DocumentName.ToUpper < xMid Or (colDocuments.Item(nLo).DocumentName.ToUpper = xMid And colDocuments.Item(nLo).SortOrder < nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocumentName.ToUpper > xMid Or (colDocuments.Item(nHi).DocumentName.ToUpper = xMid And colDocuments.Item(nHi).SortOrder > nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As BriefDocInfo = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortDocUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortDocUp(nLoStart, nHi)
    End Sub

End Class
