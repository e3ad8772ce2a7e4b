' Converts a Word document to PDF through Word automation and passes the PDF on to
' CreateMirrorPDF, returning that call's result or False. The PDF goes into a temp subfolder named
' by the GUID. Before Word is started, the Word processes already running in this session are
' recorded, and that snapshot is passed to WaitForEndOf after each shutdown. Word's own PDF export
' is tried first; if it throws, the document is printed to a PDF printer set up through its
' settings COM object. Both routes poll until the file exists and its size stops changing, and
' every wait returns False after releasing Word once Globals.ClosingDown is set.
Imports System
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Markup
Imports System.Threading
Imports GalvoNix
Imports Microsoft.VisualBasic
Imports KHWPFMatSearch
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Xml.Serialization
Imports System.Web
Imports System.Data.OleDb
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core

Partial Public Class DocMgrMain
    Inherits Window

    ''' <summary>
    ''' sOriginal is the Word file path; sMirror and sGuid are passed on to CreateMirrorPDF, and an
    ''' empty or Nothing sGuid is replaced by a new one. When bSetPaperA4 is True, the original file
    ''' itself is saved back as A4 portrait before conversion. Returns False if Word cannot open the
    ''' file, no PDF is produced, or shutdown starts during a wait.
    ''' </summary>
    Private Function CreateMirrorWord(ByVal sOriginal As String, ByVal sMirror As String, ByVal sGuid As String, ByVal bSetPaperA4 As Boolean) As Boolean

        Dim bSuccess As Boolean = True
        ' Poll interval in milliseconds: the first sleep of each wait loop is 50 ms, and every
        ' later one is 500 ms.
        Dim nTimer As Integer = 50
        Dim lProcesses As List(Of Process)
        Dim sName As String = ""
        Dim sDir As String = IO.Path.GetTempPath()

        If String.IsNullOrEmpty(sGuid) = True Then
            ' A GUID without dashes (32 hex characters), used as the name of the temp subfolder.
            sGuid = Guid.NewGuid.ToString().Replace("-", "")
        End If

        Try
            ' Takes the text after the last backslash, e.g. C:\Docs\report.docx gives report.docx.
            ' If sOriginal is Nothing the exception is swallowed and sName stays empty.
            sName = sOriginal.Substring(sOriginal.LastIndexOf("\") + 1)
        Catch ex As Exception

        End Try

        ' Makes sure exactly one separator comes between the temp path and the GUID folder name.
        If Right(sDir, 1) <> "\" Then sDir = sDir & "\"
        sDir = sDir & sGuid

        ' Each GUID gets its own folder, so calls with different GUIDs never write the same sDest;
        ' passing an existing GUID reuses that folder.
        If System.IO.Directory.Exists(sDir) = False Then
            System.IO.Directory.CreateDirectory(sDir)
        End If

        Dim cProc As Process
        ' Taken before this method starts its own Word instance, so the snapshot holds the Word
        ' processes that were already running.
        Dim otherProcesses = System.Diagnostics.Process.GetProcessesByName("winword")
        lProcesses = New System.Collections.Generic.List(Of System.Diagnostics.Process)

        Dim currentProcess As Process = Process.GetCurrentProcess

        ' Only processes in the same Windows session as this program are kept; this list and
        ' currentProcess are what every WaitForEndOf call receives.
        For Each cProc In otherProcesses
            If cProc.SessionId = currentProcess.SessionId Then
                lProcesses.Add(cProc)
            End If
        Next

        Dim oWord As Microsoft.Office.Interop.Word.Application = Nothing
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        ' sName must contain a dot: with none, LastIndexOf gives -1 and Substring throws outside
        ' any Try, so the exception reaches the caller. Example: report.docx with folder
        ' <temp>\<guid> gives <temp>\<guid>\report.PDF.
        Dim sDest As String = sDir & "\" & sName.Substring(0, sName.LastIndexOf(".")) & ".PDF"

        Try
            oWord = New Microsoft.Office.Interop.Word.Application
            If bSetPaperA4 = True Then
                ' Opened editable (ConfirmConversions False, ReadOnly False) so the page setup can
                ' be saved into the original file; the Close that follows passes
                ' wdDoNotSaveChanges only because Save has already written it.
                oDoc = oWord.Documents.Open(sOriginal, False, False)
                oDoc.PageSetup.PaperSize = Microsoft.Office.Interop.Word.WdPaperSize.wdPaperA4
                oDoc.PageSetup.Orientation = Microsoft.Office.Interop.Word.WdOrientation.wdOrientPortrait
                oDoc.Save()
                oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
            End If

            ' Reopened read-only for conversion; every later step works on this document.
            oDoc = oWord.Documents.Open(sOriginal, False, True)
        Catch ex As Exception
            ' Word failed to start or the file failed to open: whatever was created is closed,
            ' quit and released, each in its own Try so one failure does not stop the rest, and
            ' bSuccess False skips conversion.
            If Not oDoc Is Nothing Then
                Try
                    oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                Catch ex2 As Exception

                End Try
            End If
            If Not oDoc Is Nothing Then
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                Catch ex2 As Exception

                End Try
            End If
            oDoc = Nothing
            If Not oWord Is Nothing Then
                Try
                    oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                Catch ex2 As Exception

                End Try
            End If
            If Not oWord Is Nothing Then
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                Catch ex2 As Exception

                End Try
            End If
            oWord = Nothing
            ' Called with the snapshot from before Word was started, once Word has been quit.
            WaitForEndOf(lProcesses, currentProcess, "winword")
            bSuccess = False
        End Try

        If bSuccess = True Then
            Try
                ' Word's built-in PDF export; any exception from here to the end of the size loop
                ' falls into the printer route below.
                oDoc.ExportAsFixedFormat(sDest, Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)

                ' Waits for the PDF to appear. This loop has no time limit, so it ends only when
                ' the file exists or Globals.ClosingDown is set.
                While IO.File.Exists(sDest) = False
                    System.Threading.Thread.Sleep(nTimer)
                    nTimer = 500
                    System.Windows.Forms.Application.DoEvents()

                    ' On shutdown, timers are stopped, Word is closed without saving and released,
                    ' and False is returned without calling CreateMirrorPDF.
                    If Globals.ClosingDown = True Then
                        Try
                            KillMyTimers(True)
                        Catch ex As Exception

                        End Try
                        Try
                            oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        Catch ex As Exception

                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                        Catch ex As Exception

                        End Try
                        Try
                            oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        Catch ex As Exception

                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                        Catch ex As Exception

                        End Try
                        WaitForEndOf(lProcesses, currentProcess, "winword")
                        Return False
                    End If
                End While

                Dim fdest As New FileInfo(sDest)
                Dim nSize As Integer = 0

                nTimer = 50
                ' Stability check: nSize holds the length from the previous pass and fdest is a
                ' fresh FileInfo, so the loop ends when two reads in a row agree and are non-zero.
                ' Example: reads of 0, 12000, 30000, 30000 bytes stop after the fourth.
                While nSize = 0 Or (nSize <> fdest.Length)
                    System.Threading.Thread.Sleep(nTimer)
                    nTimer = 500
                    ' Pumps pending messages on this thread between polls.
                    System.Windows.Forms.Application.DoEvents()
                    If Globals.ClosingDown = True Then
                        Try
                            KillMyTimers(True)
                        Catch ex As Exception

                        End Try
                        Try
                            oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        Catch ex As Exception

                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                        Catch ex As Exception

                        End Try
                        Try
                            oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        Catch ex As Exception

                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                        Catch ex As Exception

                        End Try
                        WaitForEndOf(lProcesses, currentProcess, "winword")
                        Return False
                    End If
                    nSize = fdest.Length
                    ' A new FileInfo is needed because FileInfo caches Length after its first
                    ' read; reusing fdest would keep returning the old size.
                    fdest = New FileInfo(sDest)
                    ' Same shutdown exit, checked again after the size read.
                    If Globals.ClosingDown = True Then
                        Try
                            KillMyTimers(True)
                        Catch ex As Exception

                        End Try
                        Try
                            oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        Catch ex As Exception

                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                        Catch ex As Exception

                        End Try
                        Try
                            oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        Catch ex As Exception

                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                        Catch ex As Exception

                        End Try
                        WaitForEndOf(lProcesses, currentProcess, "winword")
                        Return False
                    End If
                End While

            Catch ex As Exception

                ' Fallback route: the open document is printed to a PDF printer whose settings
                ' object is created under one of two ProgIDs; if neither can be created, bSuccess
                ' becomes False.
                Try
                    Dim oBullzip As Object = Nothing
                    Try
                        oBullzip = CreateObject("Bullzip.PDFPrinterSettings")
                    Catch ex3 As Exception

                    End Try
                    If oBullzip Is Nothing Then
                        Try
                            oBullzip = CreateObject("bioPDF.PDFPrinterSettings")
                        Catch ex4 As Exception
                            bSuccess = False
                        End Try
                    End If
                    If bSuccess = True Then
                        Try
                            ' These settings send the printer's output to sDest, where the polling
                            ' below looks, and turn off its dialogs, viewer and progress windows
                            ' so printing needs no user input.
                            oBullzip.setValue("Device", "pdfwrite")
                            oBullzip.setValue("Output", sDest)
                            oBullzip.setValue("ShowSettings", "never")
                            oBullzip.setValue("ShowPDF", "no")
                            oBullzip.setValue("ShowProgress", "no")
                            oBullzip.setValue("ShowProgressFinished", "no")
                            oBullzip.setValue("SuppressErrors", "yes")
                            oBullzip.setValue("Res", "150")
                            ' writeSettings stores the values before printing starts, and the
                            ' settings object is released right after.
                            oBullzip.writeSettings(True)
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oBullzip)
                            Catch ex2 As Exception

                            End Try
                            oBullzip = Nothing
                        Catch exbl As Exception
                            bSuccess = False
                        End Try

                        If bSuccess = True Then
                            Try
                                ' Switches Word's active printer to the PDF printer by name; if no
                                ' printer has that name, the exception lands in exbl2.
                                oWord.ActivePrinter = "BullZip PDF Printer"
                                ' With Background:=False, PrintOut does not return while Word is
                                ' still printing in the background. The PDF file can still appear
                                ' later, so the same polling follows, for up to five minutes.
                                oWord.PrintOut(Background:=False)
                                ' One deadline covers both wait loops of this route, so together
                                ' they wait at most five minutes; the TimeoutException is caught
                                ' by exbl2.
                                Dim dtGiveUp As DateTime = DateTime.Now.AddMinutes(5)

                                While IO.File.Exists(sDest) = False
                                    System.Threading.Thread.Sleep(nTimer)
                                    nTimer = 500
                                    System.Windows.Forms.Application.DoEvents()
                                    If DateTime.Now > dtGiveUp Then Throw New TimeoutException("The PDF printer did not finish " & sDest)
                                    If Globals.ClosingDown = True Then
                                        Try
                                            KillMyTimers(True)
                                        Catch ex2 As Exception
                                        End Try
                                        Try
                                            oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                        Catch ex2 As Exception
                                        End Try
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                                        Catch ex2 As Exception
                                        End Try
                                        Try
                                            oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                        Catch ex2 As Exception

                                        End Try
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                                        Catch ex2 As Exception
                                        End Try
                                        WaitForEndOf(lProcesses, currentProcess, "winword")
                                        Return False
                                    End If
                                End While

                                Dim fdest2 As New FileInfo(sDest)
                                Dim nSize2 As Integer = 0

                                nTimer = 50
                                ' Same two-read stability check as the export route, but limited
                                ' by dtGiveUp.
                                While nSize2 = 0 Or (nSize2 <> fdest2.Length)
                                    System.Threading.Thread.Sleep(nTimer)
                                    nTimer = 500
                                    System.Windows.Forms.Application.DoEvents()
                                    If DateTime.Now > dtGiveUp Then Throw New TimeoutException("The PDF printer did not finish " & sDest)
                                    If Globals.ClosingDown = True Then
                                        Try
                                            KillMyTimers(True)
                                        Catch ex2 As Exception
                                        End Try
                                        Try
                                            oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                        Catch ex2 As Exception
                                        End Try
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                                        Catch ex2 As Exception
                                        End Try
                                        Try
                                            oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                        Catch ex2 As Exception

                                        End Try
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                                        Catch ex2 As Exception
                                        End Try
                                        WaitForEndOf(lProcesses, currentProcess, "winword")
                                        Return False
                                    End If
                                    nSize2 = fdest2.Length
                                    fdest2 = New FileInfo(sDest)
                                    If Globals.ClosingDown = True Then
                                        Try
                                            KillMyTimers(True)
                                        Catch ex2 As Exception
                                        End Try
                                        Try
                                            oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                        Catch ex2 As Exception
                                        End Try
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                                        Catch ex2 As Exception
                                        End Try
                                        Try
                                            oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                        Catch ex2 As Exception

                                        End Try
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                                        Catch ex2 As Exception
                                        End Try
                                        WaitForEndOf(lProcesses, currentProcess, "winword")
                                        Return False
                                    End If
                                End While
                            Catch exbl2 As Exception
                                ' A printer error leaves bSuccess False, so no mirror is made.
                                bSuccess = False
                            End Try
                        End If
                    End If
                Catch ex2 As Exception

                End Try
            End Try
        End If

        ' Success and handled failures both reach this point, and the read-only document is closed
        ' without saving. After an open failure, oDoc and oWord are already Nothing, so these
        ' blocks are skipped.
        If Not oDoc Is Nothing Then
            Try
                oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            Catch ex As Exception

            End Try
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
            Catch ex As Exception

            End Try
            oDoc = Nothing
        End If


        If Not oWord Is Nothing Then
            Try
                oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            Catch ex As Exception

            End Try
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
            Catch ex As Exception

            End Try
            oWord = Nothing
        End If

        ' Runs on every path that reaches here; after an open failure it follows the call already
        ' made in that Catch.
        WaitForEndOf(lProcesses, currentProcess, "winword")

        If bSuccess = True Then
            ' CreateMirrorPDF is called only when a PDF was produced, with sDest, sMirror and the
            ' GUID; its result becomes this method's result.
            Return CreateMirrorPDF(sDest, sMirror, sGuid)
        End If

        Return False
    End Function

End Class
