Imports System.Drawing
Imports System.IO
Imports BitMiracle.LibTiff.Classic
Imports Xunit

''' <summary>
''' The maker's libraries under libs/: TiffReader (TIFF pages to PNG) and KHDTSearch (documents to HTML).
''' </summary>
Public Class LibsTests
    Implements IDisposable

    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "LibsTests" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msFolder, True)
    End Sub

    ''' <summary>
    ''' Writes an RGB TIFF with one page per colour: page n is 10*n pixels wide, its top half in that colour and
    ''' its bottom half white.
    ''' </summary>
    Private Function WriteTiff(aoColours As Color()) As String
        Dim sFile As String = Path.Combine(msFolder, "scan.tif")
        Using oTiff As Tiff = Tiff.Open(sFile, "w")
            For nPage As Integer = 0 To aoColours.Length - 1
                Dim nWidth As Integer = 10 * (nPage + 1)
                oTiff.SetField(TiffTag.IMAGEWIDTH, nWidth)
                oTiff.SetField(TiffTag.IMAGELENGTH, 8)
                oTiff.SetField(TiffTag.SAMPLESPERPIXEL, 3)
                oTiff.SetField(TiffTag.BITSPERSAMPLE, 8)
                oTiff.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
                oTiff.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
                oTiff.SetField(TiffTag.COMPRESSION, Compression.LZW)
                oTiff.SetField(TiffTag.ROWSPERSTRIP, 8)
                oTiff.SetField(TiffTag.SUBFILETYPE, FileType.PAGE)
                oTiff.SetField(TiffTag.PAGENUMBER, nPage, aoColours.Length)
                For nRow As Integer = 0 To 7
                    Dim oColour As Color = If(nRow < 4, aoColours(nPage), Color.White)
                    Dim abRow(nWidth * 3 - 1) As Byte
                    For nX As Integer = 0 To nWidth - 1
                        abRow(nX * 3) = oColour.R
                        abRow(nX * 3 + 1) = oColour.G
                        abRow(nX * 3 + 2) = oColour.B
                    Next
                    oTiff.WriteScanline(abRow, nRow)
                Next
                oTiff.WriteDirectory()
            Next
        End Using
        Return sFile
    End Function

    <Fact>
    Public Sub TiffReader_RendersEveryPageToNumberedPng()
        Dim aoColours As Color() = {Color.FromArgb(255, 0, 0), Color.FromArgb(0, 160, 0), Color.FromArgb(0, 0, 255)}
        Dim sRenderTo As String = Directory.CreateDirectory(Path.Combine(msFolder, "pages")).FullName
        Dim oReader As New TiffReader.TiffReader With {.FileName = WriteTiff(aoColours), .RenderTo = sRenderTo}

        Assert.True(oReader.Render())

        Assert.Equal(3, oReader.NumberOfPages)
        Assert.Equal({"Page001.png", "Page002.png", "Page003.png"},
                     Directory.GetFiles(sRenderTo).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s).ToArray())
        For nPage As Integer = 0 To 2
            Using oPng As New Bitmap(Path.Combine(sRenderTo, "Page" & (nPage + 1).ToString("000") & ".png"))
                Assert.Equal(10 * (nPage + 1), oPng.Width)
                ' Colour channels in order and the page the right way up.
                Assert.Equal(aoColours(nPage).ToArgb(), oPng.GetPixel(0, 0).ToArgb())
                Assert.Equal(Color.White.ToArgb(), oPng.GetPixel(0, 7).ToArgb())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub TiffReader_NotATiff_ReturnsFalseWithoutPages()
        Dim sFile As String = Path.Combine(msFolder, "scan.tif")
        File.WriteAllText(sFile, "not a tiff")
        Dim oReader As New TiffReader.TiffReader With {.FileName = sFile, .RenderTo = msFolder}

        Assert.False(oReader.Render())

        Assert.Equal(0, oReader.NumberOfPages)
        Assert.Empty(Directory.GetFiles(msFolder, "*.png"))
    End Sub

    <Fact>
    Public Sub Converter_RtfToString_TextToOutputFile()
        Dim sRtf As String = Path.Combine(msFolder, "letter.doc")
        File.WriteAllText(sRtf, "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 Dear {\b Sir} \par}")
        Dim oRtf As New KHDTSearch.Converter With {.InputFile = sRtf, .OutputFormat = KHDTSearch.Converter.OutputFormats.Html, .OutputToString = True}
        oRtf.Execute()

        Assert.Equal(0, oRtf.ErrorCount)
        Assert.Contains("Dear", oRtf.OutputString)
        Assert.Matches("<(b|strong)[^>]*>Sir</(b|strong)>", oRtf.OutputString)

        Dim sText As String = Path.Combine(msFolder, "notes.txt")
        File.WriteAllText(sText, "a < b" & vbCrLf & "second line")
        Dim oText As New KHDTSearch.Converter With {.InputFile = sText, .OutputFormat = 226, .OutputToString = False,
                                                    .OutputFile = sText & ".html", .MaxSize = 500000, .TimeoutSeconds = 30}
        oText.Execute()

        Assert.Equal(0, oText.ErrorCount)
        Assert.Equal("", oText.OutputString)
        Dim sHtml As String = File.ReadAllText(sText & ".html")
        Assert.Contains("a &lt; b<br>", sHtml)
        Assert.Contains("second line", sHtml)
    End Sub

    <Fact>
    Public Sub Converter_WordAndExcelAsPreviewCallsIt_WritesTheirTextAsHtml()
        Dim sWord As String = Path.Combine(msFolder, "advice.docx")
        Dim oWord As New NPOI.XWPF.UserModel.XWPFDocument()
        oWord.CreateParagraph().CreateRun().SetText("Counsel's advice on quantum")
        Using oFile As New FileStream(sWord, FileMode.Create)
            oWord.Write(oFile)
        End Using
        Dim sExcel As String = Path.Combine(msFolder, "costs.xlsx")
        Dim oExcel As New NPOI.XSSF.UserModel.XSSFWorkbook()
        oExcel.CreateSheet("Costs").CreateRow(0).CreateCell(0).SetCellValue("Disbursements")
        Using oFile As New FileStream(sExcel, FileMode.Create)
            oExcel.Write(oFile)
        End Using

        For Each sDoc As String In {sWord, sExcel}
            Dim oConverter As New KHDTSearch.Converter With {.InputFile = sDoc, .OutputToString = False, .OutputFile = sDoc & ".html",
                                                             .OutputFormat = 226, .TimeoutSeconds = 1, .MaxSize = 500000}
            oConverter.Execute()
            Assert.Equal("", oConverter.Errors)
        Next
        Assert.Contains("Counsel&#39;s advice on quantum", File.ReadAllText(sWord & ".html"))
        Assert.Contains("Disbursements", File.ReadAllText(sExcel & ".html"))
    End Sub

    <Fact>
    Public Sub Converter_UnreadableOrTooLarge_ReportsErrorAndWritesNothing()
        ' A binary Word .doc cannot be read: error 13, which Preview shows as a blank page.
        Dim sBinary As String = Path.Combine(msFolder, "letter.doc")
        File.WriteAllBytes(sBinary, {&HD0, &HCF, &H11, &HE0, 0, 0, &H41, &H42})
        Dim oBinary As New KHDTSearch.Converter With {.InputFile = sBinary, .OutputFile = sBinary & ".html"}
        oBinary.Execute()

        Assert.Equal(1, oBinary.ErrorCount)
        Assert.StartsWith("13 ", oBinary.Errors)
        Assert.False(File.Exists(sBinary & ".html"))

        ' A file over MaxSize gives another error, which Preview shows as "too large".
        Dim sText As String = Path.Combine(msFolder, "long.txt")
        File.WriteAllText(sText, New String("x"c, 100))
        Dim oLarge As New KHDTSearch.Converter With {.InputFile = sText, .OutputToString = True, .MaxSize = 99}
        oLarge.Execute()

        Assert.Equal(1, oLarge.ErrorCount)
        Assert.True(oLarge.Errors.IndexOf("13 ") < 0)
        Assert.Equal("", oLarge.OutputString)
    End Sub

End Class
