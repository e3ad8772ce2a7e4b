' Stand-in for Microsoft Excel as reached through Microsoft.Office.Interop.Excel. It opens workbooks by remembering
' their path and releases them on Close and Quit. It has no Excel inside: export and printing throw, so the caller
' takes its error path instead of polling for a PDF that never comes.

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlSaveAction
        xlDoNotSaveChanges = 2
    End Enum

    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum

    ''' <summary>
    ''' An Excel instance and its open workbooks.
    ''' </summary>
    Public Class Application
        Private ReadOnly moWorkbooks As New Workbooks()

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return moWorkbooks
            End Get
        End Property

        ''' <summary>
        ''' The workbook opened last and still open, or Nothing.
        ''' </summary>
        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return moWorkbooks.Active
            End Get
        End Property

        ''' <summary>
        ''' Closes every workbook still open, without saving.
        ''' </summary>
        Public Sub Quit()
            moWorkbooks.CloseAll()
        End Sub
    End Class

    ''' <summary>
    ''' The open workbooks of one Excel instance.
    ''' </summary>
    Public Class Workbooks
        Private ReadOnly mlOpen As New List(Of Workbook)

        ''' <summary>
        ''' Opens sFilename: the workbook remembers its path. A missing file throws, as in Excel.
        ''' </summary>
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Workbook
            If IO.File.Exists(Filename) = False Then
                Throw New IO.FileNotFoundException("Excel stand-in: the file does not exist.", Filename)
            End If
            Dim oBook As New Workbook(Me, Filename)
            mlOpen.Add(oBook)
            Return oBook
        End Function

        Friend ReadOnly Property Active As Workbook
            Get
                If mlOpen.Count = 0 Then Return Nothing
                Return mlOpen(mlOpen.Count - 1)
            End Get
        End Property

        Friend Sub Forget(ByVal oBook As Workbook)
            mlOpen.Remove(oBook)
        End Sub

        Friend Sub CloseAll()
            For Each oBook As Workbook In mlOpen.ToArray()
                oBook.Close()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' An open workbook: its path only. It holds no content.
    ''' </summary>
    Public Class Workbook
        Private ReadOnly moWorkbooks As Workbooks
        Private msPath As String

        Friend Sub New(ByVal oWorkbooks As Workbooks, ByVal sPath As String)
            moWorkbooks = oWorkbooks
            msPath = sPath
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in converts nothing, so no PDF is written.
        ''' </summary>
        Public Sub ExportAsFixedFormat(ByVal Type As XlFixedFormatType, Optional ByVal Filename As Object = Nothing)
            Throw New NotSupportedException("Excel stand-in: '" & msPath & "' is not converted to '" & CStr(Filename) & "'.")
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in has no printer, so no PDF is printed.
        ''' </summary>
        Public Sub PrintOutEx(Optional ByVal ActivePrinter As Object = Nothing)
            Throw New NotSupportedException("Excel stand-in: no printer, nothing printed to '" & CStr(ActivePrinter) & "'.")
        End Sub

        ''' <summary>
        ''' Releases the workbook without saving (the stand-in never saves): it forgets its path and leaves its Excel
        ''' instance.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            msPath = ""
            moWorkbooks.Forget(Me)
        End Sub
    End Class

End Namespace
