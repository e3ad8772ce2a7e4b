' Turns a source document into page images placed in a mirror folder. For a presentation,
' CreateMirrorPowerpoint starts a COM automation instance, opens the file, and exports it to a PDF
' in a per-GUID temp folder. If that export throws, it prints through a PDF printer driver
' instead. It then shuts the instance down and hands the PDF to CreateMirrorPDF, which renders it
' to images at the selected resolution and copies every image into the mirror folder.
' CreateMirrorIMG copies one image file directly. Waits poll the file system, pump UI messages and
' give up when ClosingDown is set; Option Strict Off permits the late-bound calls on the printer
' settings object.
Option Strict Off
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Windows.Markup
Imports Microsoft.VisualBasic

Imports System.Windows.Media.Animation
Imports System.Transactions
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Microsoft.Office.Core

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True only if a PDF was produced and CreateMirrorPDF then mirrored its page images.
    ''' Every exit path releases the COM objects, quits the instance and calls WaitForEndOf, so no
    ''' automation instance is left running.
    ''' </summary>
    Private Function CreateMirrorPowerpoint(sOriginal As String, sMirror As String, sGuid As String) As Boolean
        Dim bSuccess As Boolean
        Dim iSleep As Integer = 50
        Dim pp_processes_before As List(Of System.Diagnostics.Process)

        ' Without a caller GUID, a fresh 32-character dashless GUID names the temp subfolder,
        ' keeping concurrent conversions apart. CreateMirrorPDF later reuses the same subfolder.
        If String.IsNullOrEmpty(sGuid) Then sGuid = System.Guid.NewGuid().ToString().Replace("-", "")

        Dim sTemp As String
        sTemp = IO.Path.GetTempPath

        Dim sFilename As String
        sFilename = ""
        Try
            ' Takes the text after the last backslash; with no backslash LastIndexOf gives -1, so
            ' the whole string is kept. A Nothing path is caught and leaves sFilename empty.
            sFilename = sOriginal.Substring(sOriginal.LastIndexOf("\") + 1)
        Catch ex As Exception
        End Try

        ' GetTempPath may or may not end in a backslash; normalising it makes e.g. "C:\Temp" and
        ' "C:\Temp\" both yield "C:\Temp\<guid>".
        If Not Strings.Right(sTemp, 1) = "\" Then sTemp += "\"
        sTemp += sGuid

        pp_processes_before = New List(Of System.Diagnostics.Process)
        Dim currprocess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()

        ' Snapshot of the powerpnt processes already running in this user's session, taken before
        ' an instance is created, so WaitForEndOf can tell them apart from the one started here.
        For Each aprocess In System.Diagnostics.Process.GetProcessesByName("powerpnt")
            If aprocess.SessionId = currprocess.SessionId Then pp_processes_before.Add(aprocess)
        Next

        'copy original
        Dim oPresApp As Microsoft.Office.Interop.PowerPoint.Application = Nothing
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Dim sPDF As String
        ' Swaps the extension for .PDF inside the GUID folder, e.g. "D:\Docs\Deck.pptx" becomes
        ' "<temp>\<guid>\Deck.PDF".
        sPDF = sTemp & "\" & sFilename.Substring(0, sFilename.LastIndexOf(".")) & ".PDF"

        If Not Directory.Exists(sTemp) Then Directory.CreateDirectory(sTemp)

        bSuccess = True
        Try
            ' Creates the automation server registered under this CLSID through COM, without
            ' needing a compile-time reference to its class.
            Dim oPptAppType As Type = Type.GetTypeFromCLSID( _
                New Guid("91493441-5A91-11CF-8700-00AA0060263B"))

            oPresApp = Activator.CreateInstance(oPptAppType)


            ' First open the file for fast in-memory reading
            oPres = oPresApp.Presentations.Open(sOriginal, _
                MsoTriState.msoTrue, _
                MsoTriState.msoFalse, _
                MsoTriState.msoTrue)
        Catch ex As Exception
            ' If creating the instance or opening the file failed, release whatever was created
            ' before waiting. Both variables end up Nothing, so the shared cleanup after the
            ' export block finds nothing left to release.
            If oPres IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(oPres)
                Catch ex2 As Exception
                End Try
                oPres = Nothing
            End If
            If Not oPresApp Is Nothing Then
                Try
                    oPresApp.Quit()
                Catch ex2 As Exception
                End Try

                Try
                    Marshal.ReleaseComObject(oPresApp)
                Catch ex2 As Exception
                End Try
                oPresApp = Nothing

            End If
            WaitForEndOf(pp_processes_before, currprocess, "powerpnt")
            bSuccess = False
        End Try

        If bSuccess Then
            'export to PDF
            Try
                ' Exports every slide as a print-intent PDF, with no slide frames and hidden
                ' slides left out. The trailing arguments keep IRM settings and structure tags,
                ' bitmap missing fonts and skip PDF/A.
                oPres.ExportAsFixedFormat( _
                    sPDF, _
                    Microsoft.Office.Interop.PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF, _
                    Microsoft.Office.Interop.PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint, _
                    MsoTriState.msoFalse, _
                    Microsoft.Office.Interop.PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst, _
                    Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputSlides, _
                    MsoTriState.msoFalse, Nothing, _
                    Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll, _
                    "", False, True, True, True, False, _
                    Missing.Value)

                ' The export may return before the file is visible on disk, so this polls for it.
                ' The first sleep is 50 ms and later ones 500 ms, and DoEvents keeps the window
                ' responsive between checks.
                While Not File.Exists(sPDF)
                    System.Threading.Thread.Sleep(iSleep)
                    iSleep = 500
                    System.Windows.Forms.Application.DoEvents()
                    'code to cause the thread to stop because the application is closing
                    If ClosingDown = True Then
                        Try
                            ' The application is closing: stop the timers and tear down the COM
                            ' objects in the same order as normal cleanup, then return False so no
                            ' mirror is built.
                            Call KillMyTimers(True)
                        Catch ex As Exception

                        End Try
                        If oPres IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oPres)
                            Catch ex2 As Exception
                            End Try
                            oPres = Nothing
                        End If
                        If Not oPresApp Is Nothing Then
                            Try
                                oPresApp.Quit()
                            Catch ex2 As Exception
                            End Try

                            Try
                                Marshal.ReleaseComObject(oPresApp)
                            Catch ex2 As Exception
                            End Try
                            oPresApp = Nothing

                        End If
                        WaitForEndOf(pp_processes_before, currprocess, "powerpnt")
                        Return False
                    End If
                    'end of new code

                End While

                'this code makes sure that the doc is completely created before moving on.
                iSleep = 50
                Dim i_length As Integer
                Dim pdf_info As New IO.FileInfo(sPDF)
                i_length = 0
                ' Waits until the PDF has a non-zero size that stays the same between two samples.
                ' A new FileInfo is made each pass because FileInfo caches Length once read.
                ' Example: sizes 0, 40000, 52000, 52000 produce three passes before exit.
                Do While i_length = 0 Or i_length <> pdf_info.Length
                    System.Threading.Thread.Sleep(iSleep)
                    iSleep = 500
                    System.Windows.Forms.Application.DoEvents()
                    'code to cause the thread to stop because the application is closing
                    If ClosingDown = True Then
                        Try
                            Call KillMyTimers(True)
                        Catch ex As Exception

                        End Try                        'close powerpoint session
                        If oPres IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oPres)
                            Catch ex2 As Exception
                            End Try
                            oPres = Nothing
                        End If
                        If Not oPresApp Is Nothing Then
                            Try
                                oPresApp.Quit()
                            Catch ex2 As Exception
                            End Try
                            Try
                                Marshal.ReleaseComObject(oPresApp)
                            Catch ex2 As Exception
                            End Try
                            oPresApp = Nothing
                        End If
                        WaitForEndOf(pp_processes_before, currprocess, "powerpnt")
                        Return False
                    End If
                    i_length = pdf_info.Length
                    pdf_info = New IO.FileInfo(sPDF)
                Loop


            Catch ex As Exception

                ' Fallback path when ExportAsFixedFormat throws: configure a PDF printer driver's
                ' settings object, trying two ProgIDs. bSuccess turns False only if the second
                ' ProgID also fails.
                Try
                    'try using the bullzip printer driver
                    Dim OPrinter As Object = Nothing
                    Try
                        OPrinter = CreateObject("Bullzip.PDFPrinterSettings")
                    Catch ex2 As Exception
                    End Try
                    If OPrinter Is Nothing Then
                        Try
                            OPrinter = CreateObject("bioPDF.PDFPrinterSettings")
                        Catch ex2 As Exception
                            bSuccess = False
                        End Try
                    End If

                    If bSuccess Then
                        Try
                            ' Sends the driver's output straight to sPDF at 150 dpi and suppresses
                            ' its dialogs, progress display and viewer. The settings are written
                            ' before PrintOut is called.
                            OPrinter.setValue("Device", "pdfwrite")
                            OPrinter.setValue("Output", sPDF)
                            OPrinter.setValue("ShowSettings", "never")
                            OPrinter.setValue("ShowPDF", "no")
                            OPrinter.setValue("ShowProgress", "no")
                            OPrinter.setValue("ShowProgressFinished", "no")
                            OPrinter.setValue("SuppressErrors", "yes")
                            OPrinter.setValue("Res", "150")
                            OPrinter.writeSettings(True)
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(OPrinter)
                            Catch ex2 As Exception
                            End Try
                            OPrinter = Nothing
                        Catch ex2 As Exception
                            bSuccess = False
                        End Try
                    End If
                    If bSuccess Then
                        Try
                            ' Prints all slides to the PDF printer with background printing off,
                            ' so the print call finishes spooling before the polling below starts.
                            oPres.PrintOptions.ActivePrinter = "BullZip PDF Printer"
                            oPres.PrintOptions.PrintInBackground = MsoTriState.msoFalse
                            oPres.PrintOut(-1, -1, "", 0, -99)

                            ' Same wait for the file to appear as on the export path, but with a
                            ' fixed 200 ms interval.
                            While Not File.Exists(sPDF)
                                System.Threading.Thread.Sleep(200)
                                System.Windows.Forms.Application.DoEvents()
                                'code to cause the thread to stop because the application is closing
                                If ClosingDown = True Then
                                    Try
                                        Call KillMyTimers(True)
                                    Catch ex2 As Exception
                                    End Try
                                    If oPres IsNot Nothing Then
                                        Try
                                            Marshal.ReleaseComObject(oPres)
                                        Catch ex2 As Exception
                                        End Try
                                        oPres = Nothing
                                    End If
                                    If Not oPresApp Is Nothing Then
                                        Try
                                            oPresApp.Quit()
                                        Catch ex2 As Exception
                                        End Try

                                        Try
                                            Marshal.ReleaseComObject(oPresApp)
                                        Catch ex2 As Exception
                                        End Try
                                        oPresApp = Nothing

                                    End If
                                    WaitForEndOf(pp_processes_before, currprocess, "powerpnt")
                                    Return False
                                End If
                                'end of new code

                            End While

                            'this code makes sure that the doc is completely created before moving on.
                            Dim i_length As Integer
                            Dim pdf_info As New IO.FileInfo(sPDF)
                            i_length = 0
                            ' Same size-stability wait as above, at a fixed 200 ms interval.
                            Do While i_length = 0 Or i_length <> pdf_info.Length
                                System.Threading.Thread.Sleep(200)
                                System.Windows.Forms.Application.DoEvents()
                                'code to cause the thread to stop because the application is closing
                                If ClosingDown = True Then
                                    Try
                                        Call KillMyTimers(True)
                                    Catch ex2 As Exception
                                    End Try
                                    If oPres IsNot Nothing Then
                                        Try
                                            Marshal.ReleaseComObject(oPres)
                                        Catch ex2 As Exception
                                        End Try
                                        oPres = Nothing
                                    End If
                                    If Not oPresApp Is Nothing Then
                                        Try
                                            oPresApp.Quit()
                                        Catch ex2 As Exception
                                        End Try

                                        Try
                                            Marshal.ReleaseComObject(oPresApp)
                                        Catch ex2 As Exception
                                        End Try
                                        oPresApp = Nothing

                                    End If
                                    WaitForEndOf(pp_processes_before, currprocess, "powerpnt")
                                    Return False
                                End If
                                i_length = pdf_info.Length
                                pdf_info = New IO.FileInfo(sPDF)
                            Loop
                        Catch ex2 As Exception
                            bSuccess = False
                        End Try

                    End If


                Catch
                End Try
            End Try

        End If
        ' Shared cleanup for the success and fallback paths. Each step sits in its own Try, so a
        ' failure closing the window or the presentation does not stop the release and quit that
        ' follow.
        If Not oPres Is Nothing Then
            Try
                oPresApp.Activate()
                oPresApp.ActiveWindow.Close()
            Catch ex As Exception
            End Try
            Try
                oPres.Close()
            Catch ex As Exception
            End Try
            Try
                Marshal.ReleaseComObject(oPres)
            Catch ex As Exception
            End Try
            oPres = Nothing
        End If


        If Not oPresApp Is Nothing Then
            Try
                oPresApp.Quit()
            Catch ex As Exception
            End Try

            Try
                Marshal.ReleaseComObject(oPresApp)
            Catch ex As Exception
            End Try
            oPresApp = Nothing

        End If
        ' Waits for the instance to end before rendering, so it no longer holds the presentation
        ' or the exported PDF.
        WaitForEndOf(pp_processes_before, currprocess, "powerpnt")

        ' end create PDF 

        If bSuccess Then
            ' Passes the PDF and the same GUID, so its page images are rendered into
            ' "<temp>\<guid>\PDFRendering" next to the PDF.
            Return CreateMirrorPDF(sPDF, sMirror, sGuid)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Renders a PDF into page image files in a temp folder, then copies them all into sMirror.
    ''' Returns False if rendering produced nothing or any copy failed, and deletes the temp render
    ''' folder in both cases.
    ''' </summary>
    Private Function CreateMirrorPDF(sOriginal As String, sMirror As String, sGuid As String) As Boolean
        If String.IsNullOrEmpty(sGuid) Then sGuid = System.Guid.NewGuid().ToString().Replace("-", "")
        Dim bSuccess As Boolean
        Dim pdfrend As PDFRendering
        Dim sImg, sFolder, sImages As String
        Dim imgfiles() As String

        ' create PDF Images 
        Dim sImgPath As String
        sImgPath = IO.Path.GetTempPath

        If Not Strings.Right(sImgPath, 1) = "\" Then sImgPath += "\"
        sImgPath += sGuid

        'create folder for images
        sFolder = sImgPath & "\PDFRendering"
        ' Image folder under the GUID temp folder. Because files are mirrored by listing this
        ' folder, a GUID shared between calls would mix their pages.
        If Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)

        pdfrend = Nothing
        ' A renderer that cannot be built is reported to the user, and pdfrend stays Nothing.
        Try
            pdfrend = New PDFRendering
        Catch ex As Exception
            MsgBox("Error Creating PDF Renderer: " & vbCrLf & vbCrLf & ex.ToString & vbCrLf & vbCrLf & ex.Message)
        End Try

        sImages = ""
        Try
            'please note that this is the opposite of the TIFF because PDFs start at 72dpi

            pdfrend.PDFFile = sOriginal
            ' Resolution comes from whichever print-quality radio button is checked (72, 150 or
            ' 300). If none is checked, this code leaves Resolution unset.
            If radPrintQuality72.IsChecked = True Then
                pdfrend.Resolution = 72
            ElseIf radPrintQuality150.IsChecked = True Then
                pdfrend.Resolution = 150
            ElseIf radPrintQuality300.IsChecked = True Then
                pdfrend.Resolution = 300
            End If
            pdfrend.RenderTo = sFolder
            ' The returned string is treated as a file path. If it is empty or names a missing
            ' file, the render counts as failed and the render folder is removed.
            sImages = pdfrend.RenderImages("")
            pdfrend = Nothing
        Catch ex As Exception
            MsgBox("Error rendering PDF: " & ex.ToString & vbCrLf & vbCrLf & ex.Message)
        End Try
        ' end create PDF 
        If String.IsNullOrEmpty(sImages) Then
            Try
                IO.Directory.Delete(sFolder, True)
            Catch ex As Exception
            End Try
            Return False
        End If
        If Not System.IO.File.Exists(sImages) Then
            Try
                IO.Directory.Delete(sFolder, True)
            Catch ex As Exception
            End Try
            Return False
        End If

        Try
            ' Every file in the render folder is mirrored, not just the path RenderImages
            ' returned.
            imgfiles = IO.Directory.GetFiles(sFolder)
        Catch ex As Exception
            MsgBox("Error retrieving rendered pages: " & vbCrLf & vbCrLf & ex.ToString & vbCrLf & vbCrLf & ex.Message)
            Try
                IO.Directory.Delete(sFolder, True)
            Catch ex2 As Exception
            End Try
            Return False
        End Try

        bSuccess = True

        ' Ensures a trailing separator so "D:\Mirror" and "D:\Mirror\" both produce
        ' "D:\Mirror\page.png".
        If Not Strings.Right(sMirror, 1) = "\" Then sMirror += "\"

        ' After the first failed copy the rest are skipped. File.Copy without overwrite throws
        ' when the target exists, so a file already in the mirror counts as a failure.
        For Each sImg In imgfiles
            If bSuccess Then
                Try
                    IO.File.Copy(sImg, sMirror & sImg.Substring(sImg.LastIndexOf("\") + 1))
                Catch ex As Exception
                    bSuccess = False
                End Try
            End If
        Next

        Try
            ' The temp render folder is deleted whether or not mirroring succeeded.
            IO.Directory.Delete(sFolder, True)
        Catch ex As Exception
        End Try

        If Not bSuccess Then
            Try
                ' Strips the trailing backslash and does a non-recursive delete. The mirror folder
                ' is removed only when empty; if some images were already copied, the delete
                ' throws and is ignored.
                IO.Directory.Delete(sMirror.Substring(0, sMirror.Length - 1))
            Catch ex As Exception
            End Try
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Mirrors an image source by copying the one file into sMirror under its own name, with the
    ''' same trailing-backslash and failure handling as CreateMirrorPDF. sGuid is not used.
    ''' </summary>
    Private Function CreateMirrorIMG(sOriginal As String, sMirror As String, sGuid As String) As Boolean
        Dim bSuccess As Boolean

        bSuccess = True

        If Not Strings.Right(sMirror, 1) = "\" Then sMirror += "\"

        Try
            ' File.Copy without overwrite fails if a file of that name is already in the mirror
            ' folder, so the result is False.
            IO.File.Copy(sOriginal, sMirror & sOriginal.Substring(sOriginal.LastIndexOf("\") + 1))
        Catch ex As Exception
            bSuccess = False
        End Try

        If Not bSuccess Then
            Try
                ' Non-recursive delete: it succeeds only if the mirror folder is empty, and any
                ' error is ignored.
                IO.Directory.Delete(sMirror.Substring(0, sMirror.Length - 1))
            Catch ex As Exception
            End Try
        End If

        Return bSuccess

    End Function

End Class
