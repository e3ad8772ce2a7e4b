' Stand-in for Microsoft Word as reached through Microsoft.Office.Interop.Word. It opens documents by remembering
' their path and releases them on Close and Quit. It has no Word inside: it converts, exports, saves as and prints
' nothing, and those calls throw, so the callers take their error paths instead of polling for a PDF that never comes.

Namespace Microsoft.Office.Interop.Word

    Public Enum WdSaveOptions
        wdDoNotSaveChanges = 0
    End Enum

    Public Enum WdSaveFormat
        wdFormatDocument = 0
    End Enum

    Public Enum WdPaperSize
        wdPaperA4 = 7
    End Enum

    Public Enum WdOrientation
        wdOrientPortrait = 0
    End Enum

    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum

    Public Enum WdUnits
        wdStory = 6
    End Enum

    Public Enum WdBreakType
        wdSectionBreakNextPage = 2
        wdPageBreak = 7
    End Enum

    Public Enum WdParagraphAlignment
        wdAlignParagraphLeft = 0
        wdAlignParagraphCenter = 1
    End Enum

    Public Enum WdLineSpacing
        wdLineSpaceSingle = 0
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
    End Enum

    Public Enum WdFieldType
        wdFieldPage = 33
    End Enum

    Public Enum WdCollapseDirection
        wdCollapseStart = 1
    End Enum

    ''' <summary>
    ''' A Word instance: its open documents and the printer it would print to.
    ''' </summary>
    Public Class Application
        Private ReadOnly moDocuments As New Documents()
        Private ReadOnly moSelection As New Selection()

        Public ReadOnly Property Documents As Documents
            Get
                Return moDocuments
            End Get
        End Property

        ''' <summary>
        ''' The insertion point. It is the same one whichever document is open.
        ''' </summary>
        Public ReadOnly Property Selection As Selection
            Get
                Return moSelection
            End Get
        End Property

        ''' <summary>
        ''' The printer name is kept; there is no printer behind it.
        ''' </summary>
        Public Property ActivePrinter As String = ""

        ''' <summary>
        ''' Always throws: the stand-in has no printer, so no PDF is printed.
        ''' </summary>
        Public Sub PrintOut(Optional ByVal Background As Object = Nothing)
            Throw New NotSupportedException("Word stand-in: no printer, nothing printed to '" & ActivePrinter & "'.")
        End Sub

        ''' <summary>
        ''' Closes every document still open, without saving.
        ''' </summary>
        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            moDocuments.CloseAll()
        End Sub
    End Class

    ''' <summary>
    ''' The open documents of one Word instance.
    ''' </summary>
    Public Class Documents
        Private ReadOnly mlOpen As New List(Of Document)

        ''' <summary>
        ''' Opens sFileName: the document remembers its path. A missing file throws, as in Word.
        ''' </summary>
        Public Function Open(ByVal FileName As String, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Document
            If IO.File.Exists(FileName) = False Then
                Throw New IO.FileNotFoundException("Word stand-in: the file does not exist.", FileName)
            End If
            Dim oDoc As New Document(Me, FileName)
            mlOpen.Add(oDoc)
            Return oDoc
        End Function

        ''' <summary>
        ''' A new empty document, with no path yet.
        ''' </summary>
        Public Function Add() As Document
            Dim oDoc As New Document(Me, "")
            mlOpen.Add(oDoc)
            Return oDoc
        End Function

        Friend Sub Forget(ByVal oDoc As Document)
            mlOpen.Remove(oDoc)
        End Sub

        Friend Sub CloseAll()
            For Each oDoc As Document In mlOpen.ToArray()
                oDoc.Close()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' An open document: its path and page setup. It holds no content.
    ''' </summary>
    Public Class Document
        Private ReadOnly moDocuments As Documents
        Private msPath As String
        Private ReadOnly moPageSetup As New PageSetup()
        Private ReadOnly moBookmarks As New Bookmarks()
        Private ReadOnly moSections As New Sections()

        Friend Sub New(ByVal oDocuments As Documents, ByVal sPath As String)
            moDocuments = oDocuments
            msPath = sPath
        End Sub

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return moPageSetup
            End Get
        End Property

        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                Return moBookmarks
            End Get
        End Property

        Public ReadOnly Property Sections As Sections
            Get
                Return moSections
            End Get
        End Property

        ''' <summary>
        ''' Writes nothing: the stand-in holds no content, so the file on disk stays as it was.
        ''' </summary>
        Public Sub Save()
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in cannot write a Word file.
        ''' </summary>
        Public Sub SaveAs(ByVal FileName As String, ByVal FileFormat As WdSaveFormat)
            Throw New NotSupportedException("Word stand-in: cannot write '" & FileName & "'.")
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in converts nothing, so no PDF is written.
        ''' </summary>
        Public Sub ExportAsFixedFormat(ByVal OutputFileName As String, ByVal ExportFormat As WdExportFormat)
            Throw New NotSupportedException("Word stand-in: '" & msPath & "' is not converted to '" & OutputFileName & "'.")
        End Sub

        ''' <summary>
        ''' Releases the document: it forgets its path and leaves its Word instance.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            msPath = ""
            moDocuments.Forget(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Paper size, orientation and margins (in points), kept as set.
    ''' </summary>
    Public Class PageSetup
        Public Property PaperSize As WdPaperSize
        Public Property Orientation As WdOrientation
        Public Property TopMargin As Single
        Public Property BottomMargin As Single
        Public Property LeftMargin As Single
        Public Property RightMargin As Single
        Public Property FooterDistance As Single
    End Class

    ''' <summary>
    ''' The insertion point. It moves over no content; typing, breaks and pictures throw, because
    ''' the stand-in lays out no document.
    ''' </summary>
    Public Class Selection
        Private ReadOnly moFont As New Font()
        Private ReadOnly moParagraphFormat As New ParagraphFormat()
        Private ReadOnly moInlineShapes As New InlineShapes()

        Public ReadOnly Property Font As Font
            Get
                Return moFont
            End Get
        End Property

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return moParagraphFormat
            End Get
        End Property

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return moInlineShapes
            End Get
        End Property

        ''' <summary>
        ''' An empty range at the insertion point.
        ''' </summary>
        Public ReadOnly Property Range As Range
            Get
                Return New Range()
            End Get
        End Property

        ''' <summary>
        ''' Does nothing: there is no content to move over.
        ''' </summary>
        Public Sub EndKey(ByVal Unit As WdUnits)
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in holds no content.
        ''' </summary>
        Public Sub TypeText(ByVal Text As String)
            Throw New NotSupportedException("Word stand-in: no text is typed.")
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in holds no content.
        ''' </summary>
        Public Sub TypeParagraph()
            Throw New NotSupportedException("Word stand-in: no paragraph is typed.")
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in lays out no pages.
        ''' </summary>
        Public Sub InsertBreak(ByVal Type As WdBreakType)
            Throw New NotSupportedException("Word stand-in: no break is inserted.")
        End Sub
    End Class

    ''' <summary>
    ''' A stretch of a document. It holds no content, so writing to it throws.
    ''' </summary>
    Public Class Range
        Private ReadOnly moFont As New Font()
        Private ReadOnly moParagraphFormat As New ParagraphFormat()
        Private ReadOnly moFields As New Fields()

        Public ReadOnly Property Font As Font
            Get
                Return moFont
            End Get
        End Property

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return moParagraphFormat
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return moFields
            End Get
        End Property

        ''' <summary>
        ''' Always empty; setting it throws, as the stand-in holds no content.
        ''' </summary>
        Public Property Text As String
            Get
                Return ""
            End Get
            Set(value As String)
                Throw New NotSupportedException("Word stand-in: no text is written.")
            End Set
        End Property

        ''' <summary>
        ''' Does nothing: the range is empty already.
        ''' </summary>
        Public Sub Collapse(ByVal Direction As WdCollapseDirection)
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in holds no content.
        ''' </summary>
        Public Sub InsertBefore(ByVal Text As String)
            Throw New NotSupportedException("Word stand-in: no text is written.")
        End Sub
    End Class

    ''' <summary>
    ''' Character formatting, kept as set. Bold is an integer, as in Word (True is -1).
    ''' </summary>
    Public Class Font
        Public Property Size As Single
        Public Property Bold As Integer
    End Class

    ''' <summary>
    ''' Paragraph formatting, kept as set.
    ''' </summary>
    Public Class ParagraphFormat
        Public Property Alignment As WdParagraphAlignment
        Public Property SpaceBefore As Single
        Public Property SpaceAfter As Single
        Public Property LineSpacingRule As WdLineSpacing
    End Class

    ''' <summary>
    ''' The fields of a range.
    ''' </summary>
    Public Class Fields
        ''' <summary>
        ''' Always throws: the stand-in holds no content.
        ''' </summary>
        Public Sub Add(ByVal Range As Range, ByVal Type As WdFieldType)
            Throw New NotSupportedException("Word stand-in: no field is added.")
        End Sub
    End Class

    ''' <summary>
    ''' The pictures in line with the text.
    ''' </summary>
    Public Class InlineShapes
        ''' <summary>
        ''' Always throws: the stand-in lays out no pictures.
        ''' </summary>
        Public Function AddPicture(ByVal FileName As String) As InlineShape
            Throw New NotSupportedException("Word stand-in: picture '" & FileName & "' is not added.")
        End Function
    End Class

    ''' <summary>
    ''' A picture in line with the text: its size in points and its place.
    ''' </summary>
    Public Class InlineShape
        Public Property Width As Single
        Public Property Height As Single

        Public ReadOnly Property Range As Range
            Get
                Return New Range()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The bookmarks of a document: their names are kept.
    ''' </summary>
    Public Class Bookmarks
        Private ReadOnly mlNames As New List(Of String)

        Public ReadOnly Property Count As Integer
            Get
                Return mlNames.Count
            End Get
        End Property

        Public Sub Add(ByVal Name As String, ByVal Range As Range)
            mlNames.Add(Name)
        End Sub
    End Class

    ''' <summary>
    ''' The sections of a document. With no content there is only ever one.
    ''' </summary>
    Public Class Sections
        Private ReadOnly moLast As New Section()

        Public ReadOnly Property Last As Section
            Get
                Return moLast
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A section of a document and its footers.
    ''' </summary>
    Public Class Section
        Private ReadOnly moFooters As New HeadersFooters()

        Public ReadOnly Property Footers As HeadersFooters
            Get
                Return moFooters
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The footers of a section. Only the primary footer is kept; every index gives it.
    ''' </summary>
    Public Class HeadersFooters
        Private ReadOnly moPrimary As New HeaderFooter()

        Default Public ReadOnly Property Item(ByVal Index As WdHeaderFooterIndex) As HeaderFooter
            Get
                Return moPrimary
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A footer: its link to the previous section and its page numbering are kept; its text is
    ''' an empty range.
    ''' </summary>
    Public Class HeaderFooter
        Private ReadOnly moPageNumbers As New PageNumbers()

        Public Property LinkToPrevious As Boolean = True

        Public ReadOnly Property PageNumbers As PageNumbers
            Get
                Return moPageNumbers
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return New Range()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Page numbering of a section, kept as set.
    ''' </summary>
    Public Class PageNumbers
        Public Property RestartNumberingAtSection As Boolean
        Public Property StartingNumber As Integer
    End Class

End Namespace
