' Converts an Excel workbook to a PDF in a temporary folder, then passes that PDF to
' CreateMirrorPDF to build the mirrored file. It opens the workbook read-only through Excel
' interop and first tries Excel's own PDF export. If that export throws, it falls back to printing
' through a Bullzip or bioPDF printer whose settings are written by COM first. Each wait loop
' polls the disk until the PDF exists and its size stops changing, pumping messages and bailing
' out when ClosingDown is set. Excel processes in this session are recorded before launch so that
' WaitForEndOf can be given that list after the workbook is closed.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Windows.Threading
Imports Microsoft.Office.Interop
Imports System.Windows.Media.Animation
Imports GalvoNix

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

#Region "Functions"

    ''' <summary>
    ''' Returns the result of CreateMirrorPDF when a PDF was produced. Returns False if Excel could
    ''' not open the file, if no PDF route worked, or if ClosingDown was seen while waiting, in
    ''' which case the return comes straight from the wait loop after cleanup.
    ''' </summary>
    Private Function CreateMirrorExcel(ByVal sOriginal As String, _
                                    ByVal sMirror As String, _
                                    ByVal sGuid As String) As Boolean

        'takes an Excel file, creates a PDF file, then creates the Mirrored Excel
        'that includes the PDF
        Dim iSleep As Integer = 50

        ' An empty guid gets a fresh one with the hyphens stripped, leaving 32 hex characters. The
        ' same value names the temp folder and is passed on to CreateMirrorPDF.
        If String.IsNullOrEmpty(sGuid) Then
            sGuid = Guid.NewGuid.ToString.Replace("-", "")
        End If

        Dim sTempPath As String = System.IO.Path.GetTempPath

        'build paths
        Dim sOriginalShort As String = ""
        ' Keeps the text after the last backslash. With no backslash, LastIndexOf gives -1, so the
        ' start index is 0 and the whole string is kept.
        Try
            sOriginalShort = sOriginal.Substring(sOriginal.LastIndexOf("\") + 1)
        Catch ex As Exception

        End Try

        ' Ensures a trailing separator before appending the guid, so "C:\Temp" and "C:\Temp\" both
        ' become "C:\Temp\<guid>".
        If Right(sTempPath, 1) <> "\" Then sTempPath &= "\"
        sTempPath &= sGuid

        'find all excel processes before we open this workbook
        Dim before As New List(Of System.Diagnostics.Process)
        Dim myProcesses() As System.Diagnostics.Process
        Dim oProc As System.Diagnostics.Process
        Dim thisProcess As System.Diagnostics.Process = _
              System.Diagnostics.Process.GetCurrentProcess
        ' Only Excel processes in the caller's session are recorded, as the baseline that existed
        ' before this call starts its own instance.
        myProcesses = System.Diagnostics.Process.GetProcessesByName("excel")
        For Each oProc In myProcesses
            If oProc.SessionId = thisProcess.SessionId Then
                before.Add(oProc)
            End If
        Next
        Dim app As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' For "Sales.v2.xlsx" the PDF becomes "<temp>\<guid>\Sales.v2.PDF", since only the last
        ' extension is cut. The short name must contain a dot, or Substring gets a length of -1
        ' and throws.
        Dim sPDFFile As String = sTempPath & "\" & sOriginalShort.Substring(0, sOriginalShort.LastIndexOf(".")) & ".PDF"
        If Not System.IO.Directory.Exists(sTempPath) Then
            System.IO.Directory.CreateDirectory(sTempPath)
        End If
        Dim bContinue As Boolean = True
        Try
            app = New Microsoft.Office.Interop.Excel.Application
            ' The third argument opens the workbook read-only, so the original is never locked for
            ' writing or altered.
            book = app.Workbooks.Open(sOriginal, Type.Missing, True)


        Catch ex As Exception

            ' If opening failed, whatever COM objects were created are closed and released here,
            ' and bContinue stops the conversion. The cleanup block further down still runs, and
            ' its calls are each wrapped in Try.
            If book IsNot Nothing Then
                Try
                    book.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)
                Catch
                End Try
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(book)

                Catch
                End Try
            End If
            If app IsNot Nothing Then
                Try
                    app.Quit()
                Catch
                End Try

                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(app)
                Catch ex2 As Exception

                End Try
            End If

            WaitForEndOf(before, thisProcess, "excel")

            bContinue = False
        End Try

        If bContinue Then

            Try
                ' The export writes the file to sPDFFile, and the loops below wait until the file
                ' is present and finished on disk.
                book.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, sPDFFile)

                ' The first sleep is 50 ms and every later one is 500 ms, so a fast export is
                ' noticed quickly without busy polling afterwards.
                While Not System.IO.File.Exists(sPDFFile)
                    Thread.Sleep(iSleep)
                    iSleep = 500
                    System.Windows.Forms.Application.DoEvents()
                    ' On shutdown, timers are stopped, Excel is closed without saving and
                    ' released, the new Excel process is waited on, and False is returned at once.
                    If ClosingDown Then
                        Try
                            KillMyTimers(True)

                        Catch ex As Exception

                        End Try
                        '***********************************
                        'close off all the excel stuff
                        Try
                            book.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(book)
                        Catch
                        End Try
                        Try
                            app.Quit()
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(app)
                        Catch
                        End Try
                        WaitForEndOf(before, thisProcess, "excel")
                        '***********************************
                        Return False
                    End If
                End While
                ' Resets the first delay to 50 ms for the size-stability loop.
                iSleep = 50

                Dim fInfo As New System.IO.FileInfo(sPDFFile)
                Dim iSize As Integer = 0

                ' Ends only when a non-zero size matches the previous reading. Example: 0 → read
                ' 4096; 4096 vs 8192 → loop; 8192 vs 8192 → exit. A file that stays at 0 bytes
                ' keeps the loop going until ClosingDown is set.
                While iSize = 0 Or iSize <> fInfo.Length
                    Thread.Sleep(iSleep)
                    iSleep = 500
                    System.Windows.Forms.Application.DoEvents()
                    If ClosingDown Then
                        Try
                            KillMyTimers(True)

                        Catch ex As Exception

                        End Try
                        '***********************************
                        'close off all the excel stuff
                        Try
                            book.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(book)
                        Catch
                        End Try
                        Try
                            app.Quit()
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(app)
                        Catch

                        End Try
                        WaitForEndOf(before, thisProcess, "excel")
                        '***********************************
                        Return False
                    End If
                    ' The old size is taken before a new FileInfo is made, because FileInfo caches
                    ' Length. The next check therefore compares two separate snapshots.
                    iSize = fInfo.Length
                    fInfo = New System.IO.FileInfo(sPDFFile)
                End While

            Catch ex As Exception
                ' Fallback path, used when Excel's export throws. The Bullzip settings object is
                ' tried first, then bioPDF, and bContinue goes False only if neither can be
                ' created.
                Try

                    Dim oPrinterSettings = Nothing
                    Try
                        oPrinterSettings = CreateObject("Bullzip.PDFPrinterSettings")
                    Catch ex2 As Exception

                    End Try
                    If oPrinterSettings Is Nothing Then
                        Try
                            oPrinterSettings = CreateObject("bioPDF.PDFPrinterSettings")
                        Catch ex2 As Exception
                            bContinue = False
                        End Try
                    End If

                    If bContinue Then

                        Try

                            ' Sends output to sPDFFile at resolution 150, with the settings
                            ' dialog, progress and viewer turned off. writeSettings is called
                            ' before printing so the print job below picks these values up.
                            With oPrinterSettings
                                .setValue("Device", "pdfwrite")
                                .setValue("Output", sPDFFile)
                                .setValue("ShowSettings", "never")
                                .setValue("ShowPDF", "no")
                                .setValue("ShowProgress", "no")
                                .setValue("ShowProgressFinished", "no")
                                .setValue("SuppressErrors", "yes")
                                .setValue("Res", "150")

                                .writeSettings(True)

                            End With
                            Try

                                ' The settings object is released as soon as it is written, since
                                ' only the printer job needs it from here on.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPrinterSettings)

                            Catch ex2 As Exception

                            End Try
                            oPrinterSettings = Nothing

                        Catch ex2 As Exception
                            bContinue = False

                        End Try
                        ' Use PDF creator to create PDF

                        If bContinue Then
                            Try

                                ' Prints the active workbook to the printer named "BullZip PDF
                                ' Printer", whichever settings object was created. The waits that
                                ' follow use a fixed 200 ms instead of the 50/500 ms pattern.
                                app.ActiveWorkbook.PrintOutEx(ActivePrinter:="BullZip PDF Printer")
                                While Not System.IO.File.Exists(sPDFFile)
                                    Thread.Sleep(200)
                                    System.Windows.Forms.Application.DoEvents()
                                    If ClosingDown Then
                                        Try
                                            KillMyTimers(True)

                                        Catch ex3 As Exception

                                        End Try

                                        '***********************************
                                        'close off all the excel stuff
                                        Try
                                            book.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)
                                        Catch
                                        End Try
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(book)

                                        Catch
                                        End Try
                                        Try
                                            app.Quit()
                                        Catch
                                        End Try

                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(app)
                                        Catch

                                        End Try

                                        WaitForEndOf(before, thisProcess, "excel")
                                        '***********************************

                                        Return False
                                    End If
                                End While

                                Dim fInfo As New System.IO.FileInfo(sPDFFile)
                                Dim iSize As Integer = 0

                                ' Same stability rule as the export path: the loop ends once two
                                ' readings taken 200 ms apart are equal and non-zero.
                                While iSize = 0 Or iSize <> fInfo.Length
                                    Thread.Sleep(200)
                                    System.Windows.Forms.Application.DoEvents()
                                    If ClosingDown Then
                                        Try
                                            KillMyTimers(True)

                                        Catch ex3 As Exception

                                        End Try
                                        '***********************************
                                        'close off all the excel stuff
                                        Try
                                            book.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)
                                        Catch
                                        End Try
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(book)

                                        Catch
                                        End Try
                                        Try
                                            app.Quit()
                                        Catch
                                        End Try
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(app)
                                        Catch

                                        End Try
                                        WaitForEndOf(before, thisProcess, "excel")
                                        '***********************************
                                        Return False
                                    End If
                                    iSize = fInfo.Length
                                    fInfo = New System.IO.FileInfo(sPDFFile)
                                End While


                            Catch ex2 As Exception
                                ' A printing failure clears bContinue, so CreateMirrorPDF is
                                ' skipped and False is returned.
                                bContinue = False

                            End Try

                        End If
                    End If

                Catch ex2 As Exception

                End Try
            End Try

        End If

        ' Common cleanup for every path that reaches this point. The workbook is closed without
        ' saving, and both COM references are released and set to Nothing.
        If book IsNot Nothing Then
            Try
                book.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)
            Catch ex As Exception

            End Try
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(book)
            Catch ex As Exception

            End Try
            book = Nothing
        End If
        If app IsNot Nothing Then
            Try
                app.Quit()
            Catch ex As Exception

            End Try
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(app)
            Catch ex As Exception

            End Try
            app = Nothing
        End If
        ' The list recorded before launch is passed to WaitForEndOf so it can tell the Excel
        ' instance started here from ones that were already running.
        WaitForEndOf(before, thisProcess, "excel")
        If bContinue Then

            ' The mirror is built from the PDF with the same guid, so both steps use the same temp
            ' folder name.
            Return CreateMirrorPDF(sPDFFile, sMirror, sGuid)
        End If
        Return False

    End Function

#End Region

End Class
