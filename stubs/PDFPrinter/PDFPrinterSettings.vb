' Stand-in for the settings object of the Bullzip PDF printer driver (later sold as bioPDF), which TalveLor creates by
' ProgId with CreateObject and calls late-bound. On Mono, CreateObject finds these classes by their ProgId attribute.
' The values are kept, but there is no printer driver here to read them, so nothing is ever printed to PDF.

Imports System.Runtime.InteropServices

Namespace Bullzip

    ''' <summary>
    ''' The printer's settings for the next print job, as set by the caller.
    ''' </summary>
    <ProgId("Bullzip.PDFPrinterSettings")>
    Public Class PDFPrinterSettings
        Private ReadOnly mdValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Sets one setting, e.g. ("Output", "C:\Temp\x.PDF").
        ''' </summary>
        Public Sub setValue(ByVal sName As String, ByVal sValue As String)
            mdValues(sName) = sValue
        End Sub

        ''' <summary>
        ''' Does nothing: there is no driver to hand the settings to.
        ''' </summary>
        Public Sub writeSettings(ByVal bRunOnce As Boolean)
        End Sub
    End Class

End Namespace

Namespace bioPDF

    ''' <summary>
    ''' The same settings object under the bioPDF name.
    ''' </summary>
    <ProgId("bioPDF.PDFPrinterSettings")>
    Public Class PDFPrinterSettings
        Inherits Bullzip.PDFPrinterSettings
    End Class

End Namespace
