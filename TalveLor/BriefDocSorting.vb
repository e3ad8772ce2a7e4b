''' <summary>
''' Sorting routines that reorder the shared colDocuments list of a brief section's documents,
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
        SortRange(nLoStart, nHiStart, Function(oA, oB) 0)
    End Sub

    ''' <summary>
    ''' Sorts the range ascending by DocumentDateTime, with ties ordered by SortOrder.
    ''' </summary>
    Public Shared Sub QuickSortDateUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        SortRange(nLoStart, nHiStart, Function(oA, oB) oA.DocumentDateTime.CompareTo(oB.DocumentDateTime))
    End Sub

    ''' <summary>
    ''' Sorts the range ascending by DocumentName ignoring case, with ties ordered by SortOrder.
    ''' </summary>
    Public Shared Sub QuickSortDocUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        SortRange(nLoStart, nHiStart, Function(oA, oB) String.CompareOrdinal(oA.DocumentName.ToUpper, oB.DocumentName.ToUpper))
    End Sub

    ''' <summary>
    ''' Sorts colDocuments(nLoStart..nHiStart) by oCompare, with ties ordered by SortOrder.
    ''' </summary>
    Private Shared Sub SortRange(ByVal nLoStart As Integer, ByVal nHiStart As Integer, ByVal oCompare As Comparison(Of BriefDocInfo))
        If nHiStart <= nLoStart Then Exit Sub
        colDocuments.Sort(nLoStart, nHiStart - nLoStart + 1, Comparer(Of BriefDocInfo).Create(
            Function(oA, oB) If(oCompare(oA, oB) <> 0, oCompare(oA, oB), oA.SortOrder.CompareTo(oB.SortOrder))))
    End Sub

End Class
