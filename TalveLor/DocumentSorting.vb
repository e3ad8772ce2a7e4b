' Sorts the shared colDocuments list in place, with one ascending (Up) and one descending (Down)
' method per column, plus QuickSortOriginal, which orders by OriginalOrder alone. Every method is
' the same recursive quicksort over an inclusive index range: it takes the middle item as pivot,
' scans inward from both ends, swaps misplaced pairs, then recurses on the two sub-ranges that
' remain. Outside QuickSortOriginal, ties on the column key fall back to OriginalOrder, so the
' result is fixed when no two items share both key and OriginalOrder. The From, To and Subject
' sorts compare a built string key that also folds in the document date and the EMAIL flag.
Imports System
Imports Microsoft.Office.Interop


Public Class DocumentSorting

    ''' <summary>
    ''' Shared list that every sort method reads and rearranges in place, so all callers see the
    ''' same instance. The bounds passed to a sort are fixed when it is called, so the list's count
    ''' must not change while a sort runs.
    ''' </summary>
    Public Shared colDocuments As New List(Of DocumentListItem)

    ''' <summary>
    ''' Sorts colDocuments(nLoStart) through colDocuments(nHiStart), both inclusive, into ascending
    ''' OriginalOrder. A whole-list sort spans 0 to Count - 1; an empty list gives -1 as the upper
    ''' bound and returns at once. Example: values 3, 1, 2 take the middle value 1 as pivot and swap
    ''' positions 0 and 1 to give 1, 3, 2. The call then recurses on positions 1..2, whose pivot 3
    ''' swaps with 2 to give 1, 2, 3.
    ''' </summary>
    Public Shared Sub QuickSortOriginal(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        ' A range of zero or one item is already sorted, and this test is also what ends the
        ' recursion.
        If nHi <= nLo Then Exit Sub

        Dim nMiddle As Integer
        ' Integer division picks the middle index, e.g. 3 for the range 2..5. An already sorted or
        ' reverse-sorted range still splits near its centre instead of losing one item per call.
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As Integer
        ' The pivot value is copied before any swaps, so moving the middle item during
        ' partitioning does not change what the scans compare against.
        xMid = colDocuments.Item(nMiddle).OriginalOrder


        ' Invariant after each pass: every item left of nLo is no greater than the pivot and every
        ' item right of nHi is no smaller. Each swap moves both indexes inward, so the loop ends
        ' once they cross.
        While nLo <= nHi
            ' There is no explicit bounds check. The scan halts at the pivot item itself or, after
            ' a swap, at an item already placed that is not below the pivot. Strict < lets items
            ' equal to the pivot stop the scan, so equal values are swapped and spread over both
            ' halves.
            While colDocuments.Item(nLo).OriginalOrder < xMid
                nLo = nLo + 1
            End While

            ' Mirror of the left scan from the top end. It stops at the pivot item or at an item
            ' already moved right that is not above the pivot.
            While colDocuments.Item(nHi).OriginalOrder > xMid
                nHi = nHi - 1
            End While

            ' The scans may already have crossed here; in that case no swap is made and the outer
            ' loop exits.
            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                ' Stepping both indexes past the swapped pair guarantees progress even when both
                ' items equal the pivot.
                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        ' When partitioning ends, nHi < nLo, and any item strictly between them equals the pivot
        ' and is already in its final place. The two sub-ranges are disjoint, so the order of
        ' these calls does not matter. Each If skips sides of one item, and recursion depth grows
        ' with how unevenly the pivots split.
        If nLo < nHiStart Then QuickSortOriginal(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortOriginal(nLoStart, nHi)
    End Sub


    ''' <summary>
    ''' Ascending sort by sType, compared after ToUpper so values differing only in letter case tie,
    ''' e.g. abc and ABC; such ties are then ordered by ascending OriginalOrder. Each item's sType
    ''' must be set, since ToUpper is called on it. The string &lt; and &gt; operators follow the
    ''' project's Option Compare setting.
    ''' </summary>
    Public Shared Sub QuickSortTypeUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).sType.ToUpper

        ' The pivot's OriginalOrder acts as a second key, so the comparison runs over the pair
        ' (key, OriginalOrder). With distinct OriginalOrder values, only the pivot item compares
        ' equal to the pivot, and that item is what halts an unbounded scan.
        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            ' Visual Basic Or and And do not short-circuit, so both sides, including every ToUpper
            ' call, run on each test. Example: type b against pivot type B, with OriginalOrder 4
            ' against 7, makes the bracketed clause true and moves nLo on.
            While colDocuments.Item(nLo).sType.ToUpper < xMid Or (colDocuments.Item(nLo).sType.ToUpper = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
            End While

            ' Right-hand counterpart: skips items whose pair is greater, such as the same type as
            ' the pivot with a larger OriginalOrder.
            While colDocuments.Item(nHi).sType.ToUpper > xMid Or (colDocuments.Item(nHi).sType.ToUpper = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        ' Same recursion split as QuickSortOriginal; each call picks its pivot afresh from its own
        ' range.
        If nLo < nHiStart Then QuickSortTypeUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortTypeUp(nLoStart, nHi)

    End Sub
    ''' <summary>
    ''' Descending counterpart of QuickSortTypeUp. Every comparison is flipped, including the
    ''' OriginalOrder tie-break, so equal types come out with the highest OriginalOrder first. With
    ''' unique OriginalOrder values the result is the exact reverse of QuickSortTypeUp over the same
    ''' range.
    ''' </summary>
    Public Shared Sub QuickSortTypeDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).sType.ToUpper

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            ' The left side now collects items that come before the pivot in descending order: a
            ' larger upper-cased type, or the same type with a larger OriginalOrder.
            While colDocuments.Item(nLo).sType.ToUpper > xMid Or (colDocuments.Item(nLo).sType.ToUpper = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
            End While

            ' The right scan skips items that belong after the pivot: a smaller type, or the same
            ' type with a smaller OriginalOrder.
            While colDocuments.Item(nHi).sType.ToUpper < xMid Or (colDocuments.Item(nHi).sType.ToUpper = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortTypeDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortTypeDown(nLoStart, nHi)
    End Sub

    ''' <summary>
    ''' Ascending sort by DocumentClassDescription, case-folded by ToUpper, with OriginalOrder
    ''' breaking ties. The partition steps match QuickSortTypeUp line for line, so a change to one
    ''' copy has to be repeated in each of the others.
    ''' </summary>
    Public Shared Sub QuickSortClassUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        ' Every item in the range needs a non-Nothing DocumentClassDescription, because each
        ' comparison calls ToUpper on it.
        xMid = colDocuments.Item(nMiddle).DocumentClassDescription.ToUpper

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).DocumentClassDescription.ToUpper < xMid Or (colDocuments.Item(nLo).DocumentClassDescription.ToUpper = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocumentClassDescription.ToUpper > xMid Or (colDocuments.Item(nHi).DocumentClassDescription.ToUpper = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortClassUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortClassUp(nLoStart, nHi)
    End Sub
    ''' <summary>
    ''' Descending by upper-cased DocumentClassDescription, with OriginalOrder also descending on
    ''' ties; the scans are those of QuickSortClassUp with each &lt; and &gt; swapped.
    ''' </summary>
    Public Shared Sub QuickSortClassDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).DocumentClassDescription.ToUpper

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            ' Skips items already on the correct side for descending order: a later class name, or
            ' the same name with a larger OriginalOrder.
            While colDocuments.Item(nLo).DocumentClassDescription.ToUpper > xMid Or (colDocuments.Item(nLo).DocumentClassDescription.ToUpper = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocumentClassDescription.ToUpper < xMid Or (colDocuments.Item(nHi).DocumentClassDescription.ToUpper = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortClassDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortClassDown(nLoStart, nHi)
    End Sub

    ''' <summary>
    ''' Ascending by a normalised DocumentDescription: upper-cased, with every double quote and
    ''' apostrophe removed, then trimmed. Example: a value of "Report" in double quotes becomes
    ''' REPORT, so it ties with 'report' in single quotes, and OriginalOrder decides between them.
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
        ' Trim runs after the quote removal, so spaces that sat just inside the quotes are trimmed
        ' too. Example: a space, the letter a and a space, wrapped in double quotes, yields A.
        xMid = colDocuments.Item(nMiddle).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            ' The normalised key is recomputed from scratch for every test, on both sides of the
            ' non-short-circuit Or. Any change to the normalisation must be made identically in
            ' the pivot line and in all four scan conditions; otherwise the pivot item may not
            ' compare equal to itself and would no longer halt the scan.
            While colDocuments.Item(nLo).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim < xMid Or (colDocuments.Item(nLo).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim > xMid Or (colDocuments.Item(nHi).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortDocUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortDocUp(nLoStart, nHi)

    End Sub
    ''' <summary>
    ''' Descending version of QuickSortDocUp with the same normalisation; equal normalised
    ''' descriptions come out in descending OriginalOrder.
    ''' </summary>
    Public Shared Sub QuickSortDocDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            ' Passes over descriptions that sort later than the pivot, or equal ones with a larger
            ' OriginalOrder, since these already belong on the left.
            While colDocuments.Item(nLo).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim > xMid Or (colDocuments.Item(nLo).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim < xMid Or (colDocuments.Item(nHi).DocumentDescription.ToUpper.Replace("""", "").Replace("'", "").Trim = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortDocDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortDocDown(nLoStart, nHi)
    End Sub


    ''' <summary>
    ''' Ascending by DocumentDate, compared as DateTime values, then by OriginalOrder. Two dates
    ''' with equal ticks tie and fall back to OriginalOrder.
    ''' </summary>
    Public Shared Sub QuickSortDateUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub

        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        ' DateTime is a value type, so xMid holds its own copy of the pivot date and stays fixed
        ' while items move.
        Dim xMid As DateTime
        xMid = colDocuments.Item(nMiddle).DocumentDate

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).DocumentDate < xMid Or (colDocuments.Item(nLo).DocumentDate = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocumentDate > xMid Or (colDocuments.Item(nHi).DocumentDate = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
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
    ''' Newest first; documents with tied dates come out in descending OriginalOrder.
    ''' </summary>
    Public Shared Sub QuickSortDateDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub

        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As DateTime
        xMid = colDocuments.Item(nMiddle).DocumentDate

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).DocumentDate > xMid Or (colDocuments.Item(nLo).DocumentDate = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocumentDate < xMid Or (colDocuments.Item(nHi).DocumentDate = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortDateDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortDateDown(nLoStart, nHi)
    End Sub

    ''' <summary>
    ''' Ascending by DocSource with the same normalisation as the description sorts: upper-case,
    ''' remove double quotes and apostrophes, then trim.
    ''' </summary>
    Public Shared Sub QuickSortSourceUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        ' DocSource must be non-Nothing for every item in the range, because ToUpper runs on it
        ' before the Replace calls.
        xMid = colDocuments.Item(nMiddle).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim < xMid Or (colDocuments.Item(nLo).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim > xMid Or (colDocuments.Item(nHi).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortSourceUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortSourceUp(nLoStart, nHi)


    End Sub
    ''' <summary>
    ''' Descending counterpart of QuickSortSourceUp; ties go to the higher OriginalOrder.
    ''' </summary>
    Public Shared Sub QuickSortSourceDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim > xMid Or (colDocuments.Item(nLo).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim < xMid Or (colDocuments.Item(nHi).DocSource.ToUpper.Replace("""", "").Replace("'", "").Trim = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortSourceDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortSourceDown(nLoStart, nHi)

    End Sub

    ''' <summary>
    ''' Ascending by a composite string key: the normalised EMAILFROM, then DocumentDate as 14
    ''' digits, then a one-character flag. For equal normalised addresses the date digits decide;
    ''' for equal address and date the flag decides, then OriginalOrder. Keys are rebuilt on demand
    ''' rather than stored, because items move during partitioning.
    ''' </summary>
    Public Shared Sub QuickSortFromUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        Dim xKey As String
        Dim docMid As DocumentListItem
        docMid = colDocuments.Item(nMiddle)
        xMid = docMid.EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
        ' yyyyMMddHHmmss gives a fixed 14-digit string, year first and in 24-hour time. Comparing
        ' two such strings character by character orders them the same way as the times, to the
        ' second; sub-second differences are dropped and become ties.
        xMid += Format(docMid.DocumentDate, "yyyyMMddHHmmss")
        ' Only an EMAIL value of exactly Y gets 0; any other value, including Nothing, gets 1. So
        ' when address and date tie, email items sort ahead.
        If docMid.EMAIL = "Y" Then
            xMid += "0"
        Else
            xMid += "1"
        End If

        Dim nMidSecondary As Integer
        nMidSecondary = docMid.OriginalOrder
        ' Clearing docMid only drops this local reference; the item stays in colDocuments, and all
        ' later comparisons use the copied xMid and nMidSecondary.
        docMid = Nothing
        While nLo <= nHi
            ' Built once before the inner While, so its first test compares item nLo itself.
            xKey = colDocuments.Item(nLo).EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
            xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nLo).EMAIL = "Y" Then
                xKey += "0"
            Else
                xKey += "1"
            End If

            While xKey < xMid Or (xKey = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
                ' The loop condition reads only xKey, so the key must be rebuilt every time nLo
                ' moves. Otherwise the next test would compare the previous item.
                xKey = colDocuments.Item(nLo).EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
                xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nLo).EMAIL = "Y" Then
                    xKey += "0"
                Else
                    xKey += "1"
                End If
            End While

            ' At this point xKey still holds the key of item nLo. It must be rebuilt for item
            ' nHi before the right-hand scan tests it.
            xKey = colDocuments.Item(nHi).EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
            xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nHi).EMAIL = "Y" Then
                xKey += "0"
            Else
                xKey += "1"
            End If

            ' Moves nHi down while its key is above the pivot, or equal with a larger
            ' OriginalOrder. The pivot item's own key equals xMid and stops the scan.
            While xKey > xMid Or (xKey = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
                xKey = colDocuments.Item(nHi).EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
                xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nHi).EMAIL = "Y" Then
                    xKey += "0"
                Else
                    xKey += "1"
                End If
            End While

            ' The swap moves whole items, so the xKey left over from the scans no longer matches
            ' either position. The next outer pass rebuilds both keys before testing.
            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortFromUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortFromUp(nLoStart, nHi)
    End Sub
    ''' <summary>
    ''' Descending by the same EMAILFROM, date and flag key, with the flag inverted so that email
    ''' items get 1 here. Because the order is reversed, the higher flag comes first, so for equal
    ''' address and date email items still precede the rest, as in QuickSortFromUp.
    ''' </summary>
    Public Shared Sub QuickSortFromDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        Dim xKey As String
        Dim docMid As DocumentListItem
        docMid = colDocuments.Item(nMiddle)
        xMid = docMid.EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
        xMid += Format(docMid.DocumentDate, "yyyyMMddHHmmss")
        If docMid.EMAIL = "Y" Then
            xMid += "1"
        Else
            xMid += "0"
        End If
        Dim nMidSecondary As Integer
        nMidSecondary = docMid.OriginalOrder
        docMid = Nothing
        While nLo <= nHi
            xKey = colDocuments.Item(nLo).EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
            xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nLo).EMAIL = "Y" Then
                xKey += "1"
            Else
                xKey += "0"
            End If
            ' Skips items whose key is above the pivot, or equal with a higher OriginalOrder; in
            ' descending order these already belong on the left.
            While xKey > xMid Or (xKey = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
                xKey = colDocuments.Item(nLo).EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
                xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nLo).EMAIL = "Y" Then
                    xKey += "1"
                Else
                    xKey += "0"
                End If
            End While
            xKey = colDocuments.Item(nHi).EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
            xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nHi).EMAIL = "Y" Then
                xKey += "1"
            Else
                xKey += "0"
            End If
            ' Skips items with a lower key, or an equal key and a lower OriginalOrder, which
            ' belong on the right in descending order.
            While xKey < xMid Or (xKey = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
                xKey = colDocuments.Item(nHi).EMAILFROM.ToUpper.Replace("""", "").Replace("'", "").Trim
                xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nHi).EMAIL = "Y" Then
                    xKey += "1"
                Else
                    xKey += "0"
                End If
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortFromDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortFromDown(nLoStart, nHi)
    End Sub

    ''' <summary>
    ''' Ascending by an EMAILTO key built the same way as the EMAILFROM key in QuickSortFromUp:
    ''' normalised address, 14-digit date, then 0 for email items and 1 for the rest, with
    ''' OriginalOrder last.
    ''' </summary>
    Public Shared Sub QuickSortToUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        Dim xKey As String
        Dim docMid As DocumentListItem
        docMid = colDocuments.Item(nMiddle)
        ' Example: an EMAILTO of abc in double quotes with spaces around them, and an EMAIL of Y,
        ' gives ABC followed by the 14 date digits and 0, 18 characters in all.
        xMid = docMid.EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
        xMid += Format(docMid.DocumentDate, "yyyyMMddHHmmss")
        If docMid.EMAIL = "Y" Then
            xMid += "0"
        Else
            xMid += "1"
        End If

        Dim nMidSecondary As Integer
        nMidSecondary = docMid.OriginalOrder
        docMid = Nothing
        While nLo <= nHi
            xKey = colDocuments.Item(nLo).EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
            xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nLo).EMAIL = "Y" Then
                xKey += "0"
            Else
                xKey += "1"
            End If

            ' Keys here must be built exactly like xMid. Otherwise the pivot item would not
            ' compare equal to itself and could not stop this unbounded scan.
            While xKey < xMid Or (xKey = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
                xKey = colDocuments.Item(nLo).EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
                xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nLo).EMAIL = "Y" Then
                    xKey += "0"
                Else
                    xKey += "1"
                End If
            End While

            xKey = colDocuments.Item(nHi).EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
            xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nHi).EMAIL = "Y" Then
                xKey += "0"
            Else
                xKey += "1"
            End If

            ' Mirror scan from the top end; stops at the first item whose key is not above the
            ' pivot pair.
            While xKey > xMid Or (xKey = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
                xKey = colDocuments.Item(nHi).EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
                xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nHi).EMAIL = "Y" Then
                    xKey += "0"
                Else
                    xKey += "1"
                End If

            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortToUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortToUp(nLoStart, nHi)
    End Sub
    ''' <summary>
    ''' Descending by the EMAILTO key with the flag inverted. For equal address and date, email
    ''' items still come first; remaining ties go to the higher OriginalOrder.
    ''' </summary>
    Public Shared Sub QuickSortToDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        Dim xKey As String
        Dim docMid As DocumentListItem
        docMid = colDocuments.Item(nMiddle)
        xMid = docMid.EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
        xMid += Format(docMid.DocumentDate, "yyyyMMddHHmmss")
        If docMid.EMAIL = "Y" Then
            xMid += "1"
        Else
            xMid += "0"
        End If

        Dim nMidSecondary As Integer
        nMidSecondary = docMid.OriginalOrder
        docMid = Nothing
        While nLo <= nHi
            xKey = colDocuments.Item(nLo).EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
            xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nLo).EMAIL = "Y" Then
                xKey += "1"
            Else
                xKey += "0"
            End If


            ' Left scan for descending order: passes over keys greater than the pivot, or equal
            ' keys with a greater OriginalOrder.
            While xKey > xMid Or (xKey = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
                xKey = colDocuments.Item(nLo).EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
                xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nLo).EMAIL = "Y" Then
                    xKey += "1"
                Else
                    xKey += "0"
                End If
            End While

            xKey = colDocuments.Item(nHi).EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
            xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nHi).EMAIL = "Y" Then
                xKey += "1"
            Else
                xKey += "0"
            End If
            While xKey < xMid Or (xKey = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
                xKey = colDocuments.Item(nHi).EMAILTO.ToUpper.Replace("""", "").Replace("'", "").Trim
                xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nHi).EMAIL = "Y" Then
                    xKey += "1"
                Else
                    xKey += "0"
                End If
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortToDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortToDown(nLoStart, nHi)
    End Sub

    ''' <summary>
    ''' Ascending by SortSubject followed by the 14-digit date and the email flag, then
    ''' OriginalOrder. Unlike the address sorts, SortSubject is used as stored, with no
    ''' upper-casing, quote removal or trim, so its letter case and spacing affect the order.
    ''' </summary>
    Public Shared Sub QuickSortSubjectUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        Dim xKey As String
        Dim docMid As DocumentListItem
        docMid = colDocuments.Item(nMiddle)
        ' A Nothing SortSubject concatenates as an empty string, so the key is then just the date
        ' digits and the flag.
        xMid = docMid.SortSubject
        xMid += Format(docMid.DocumentDate, "yyyyMMddHHmmss")
        If docMid.EMAIL = "Y" Then
            xMid += "0"
        Else
            xMid += "1"
        End If

        Dim nMidSecondary As Integer
        nMidSecondary = docMid.OriginalOrder
        docMid = Nothing
        While nLo <= nHi
            xKey = colDocuments.Item(nLo).SortSubject
            xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nLo).EMAIL = "Y" Then
                xKey += "0"
            Else
                xKey += "1"
            End If

            ' Same unbounded scan as the other keyed sorts. The pivot item stops it because its
            ' rebuilt key equals xMid and its OriginalOrder equals nMidSecondary.
            While xKey < xMid Or (xKey = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
                xKey = colDocuments.Item(nLo).SortSubject
                xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nLo).EMAIL = "Y" Then
                    xKey += "0"
                Else
                    xKey += "1"
                End If
            End While

            xKey = colDocuments.Item(nHi).SortSubject
            xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nHi).EMAIL = "Y" Then
                xKey += "0"
            Else
                xKey += "1"
            End If

            While xKey > xMid Or (xKey = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
                xKey = colDocuments.Item(nHi).SortSubject
                xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nHi).EMAIL = "Y" Then
                    xKey += "0"
                Else
                    xKey += "1"
                End If
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortSubjectUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortSubjectUp(nLoStart, nHi)
    End Sub
    ''' <summary>
    ''' Descending counterpart of QuickSortSubjectUp; the inverted flag keeps email items ahead for
    ''' equal subject and date.
    ''' </summary>
    Public Shared Sub QuickSortSubjectDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        Dim xKey As String
        Dim docMid As DocumentListItem
        docMid = colDocuments.Item(nMiddle)
        xMid = docMid.SortSubject
        xMid += Format(docMid.DocumentDate, "yyyyMMddHHmmss")
        If docMid.EMAIL = "Y" Then
            xMid += "1"
        Else
            xMid += "0"
        End If
        Dim nMidSecondary As Integer
        nMidSecondary = docMid.OriginalOrder
        docMid = Nothing
        While nLo <= nHi
            xKey = colDocuments.Item(nLo).SortSubject
            xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nLo).EMAIL = "Y" Then
                xKey += "1"
            Else
                xKey += "0"
            End If
            ' Skips items whose subject key sorts after the pivot key, or ties with a larger
            ' OriginalOrder.
            While xKey > xMid Or (xKey = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
                xKey = colDocuments.Item(nLo).SortSubject
                xKey += Format(colDocuments.Item(nLo).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nLo).EMAIL = "Y" Then
                    xKey += "1"
                Else
                    xKey += "0"
                End If
            End While
            xKey = colDocuments.Item(nHi).SortSubject
            xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
            If colDocuments.Item(nHi).EMAIL = "Y" Then
                xKey += "1"
            Else
                xKey += "0"
            End If
            While xKey < xMid Or (xKey = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
                xKey = colDocuments.Item(nHi).SortSubject
                xKey += Format(colDocuments.Item(nHi).DocumentDate, "yyyyMMddHHmmss")
                If colDocuments.Item(nHi).EMAIL = "Y" Then
                    xKey += "1"
                Else
                    xKey += "0"
                End If
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortSubjectDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortSubjectDown(nLoStart, nHi)
    End Sub

    ''' <summary>
    ''' Ascending by upper-cased ActionTypeDescription, then OriginalOrder. Nothing is stripped or
    ''' trimmed, so leading and trailing spaces take part in the order.
    ''' </summary>
    Public Shared Sub QuickSortActionTypeUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).ActionTypeDescription.ToUpper

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).ActionTypeDescription.ToUpper < xMid Or (colDocuments.Item(nLo).ActionTypeDescription.ToUpper = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).ActionTypeDescription.ToUpper > xMid Or (colDocuments.Item(nHi).ActionTypeDescription.ToUpper = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortActionTypeUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortActionTypeUp(nLoStart, nHi)
    End Sub
    ''' <summary>
    ''' Descending by upper-cased ActionTypeDescription; ties come out in descending OriginalOrder.
    ''' </summary>
    Public Shared Sub QuickSortActionTypeDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).ActionTypeDescription.ToUpper

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).ActionTypeDescription.ToUpper > xMid Or (colDocuments.Item(nLo).ActionTypeDescription.ToUpper = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).ActionTypeDescription.ToUpper < xMid Or (colDocuments.Item(nHi).ActionTypeDescription.ToUpper = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortActionTypeDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortActionTypeDown(nLoStart, nHi)
    End Sub

    ''' <summary>
    ''' Ascending by upper-cased ProcessType, with ties in ascending OriginalOrder; ProcessType must
    ''' be non-Nothing for every item in the range.
    ''' </summary>
    Public Shared Sub QuickSortProcessTypeUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).ProcessType.ToUpper

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).ProcessType.ToUpper < xMid Or (colDocuments.Item(nLo).ProcessType.ToUpper = xMid And colDocuments.Item(nLo).OriginalOrder < nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).ProcessType.ToUpper > xMid Or (colDocuments.Item(nHi).ProcessType.ToUpper = xMid And colDocuments.Item(nHi).OriginalOrder > nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        If nLo < nHiStart Then QuickSortProcessTypeUp(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortProcessTypeUp(nLoStart, nHi)

    End Sub
    ''' <summary>
    ''' Descending by upper-cased ProcessType, with ties in descending OriginalOrder. It matches
    ''' QuickSortProcessTypeUp apart from the direction of each comparison.
    ''' </summary>
    Public Shared Sub QuickSortProcessTypeDown(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        Dim nLo As Integer
        Dim nHi As Integer

        nLo = nLoStart
        nHi = nHiStart

        If nHi <= nLo Then Exit Sub


        Dim nMiddle As Integer
        nMiddle = (nLo + nHi) \ 2

        Dim xMid As String
        xMid = colDocuments.Item(nMiddle).ProcessType.ToUpper

        Dim nMidSecondary As Integer
        nMidSecondary = colDocuments.Item(nMiddle).OriginalOrder
        While nLo <= nHi
            While colDocuments.Item(nLo).ProcessType.ToUpper > xMid Or (colDocuments.Item(nLo).ProcessType.ToUpper = xMid And colDocuments.Item(nLo).OriginalOrder > nMidSecondary)
                nLo = nLo + 1
            End While

            While colDocuments.Item(nHi).ProcessType.ToUpper < xMid Or (colDocuments.Item(nHi).ProcessType.ToUpper = xMid And colDocuments.Item(nHi).OriginalOrder < nMidSecondary)
                nHi = nHi - 1
            End While

            If nLo <= nHi Then
                Dim holdC As DocumentListItem = colDocuments.Item(nLo)
                colDocuments.Item(nLo) = colDocuments.Item(nHi)
                colDocuments.Item(nHi) = holdC

                nLo = nLo + 1
                nHi = nHi - 1
            End If
        End While
        ' Recurses on both sides exactly as the other sorts do; the If tests mean only sides of at
        ' least two items are sorted again.
        If nLo < nHiStart Then QuickSortProcessTypeDown(nLo, nHiStart)
        If nHi > nLoStart Then QuickSortProcessTypeDown(nLoStart, nHi)
    End Sub

End Class
