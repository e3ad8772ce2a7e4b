Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports BitMiracle.LibTiff.Classic

''' <summary>
''' Renders every page of a TIFF file to PNG images, so that the document manager can show and copy them.
''' The pages are written to RenderTo as Page001.png, Page002.png ... in page order.
''' </summary>
Public Class TiffReader

    ''' <summary>The TIFF file to render.</summary>
    Public Property FileName As String

    ''' <summary>The folder that receives the PNG pages. It must exist.</summary>
    Public Property RenderTo As String

    ''' <summary>The number of pages written by the last Render.</summary>
    Public ReadOnly Property NumberOfPages As Integer
        Get
            Return mnNumberOfPages
        End Get
    End Property

    Private mnNumberOfPages As Integer

    ''' <summary>
    ''' Writes each page of FileName to RenderTo as PageNNN.png. Returns False when the file cannot be
    ''' opened or a page cannot be rendered; NumberOfPages then counts the pages written before that.
    ''' </summary>
    Public Function Render() As Boolean
        Dim oTiff As Tiff = Nothing
        Dim nPage As Integer

        mnNumberOfPages = 0
        Try
            oTiff = Tiff.Open(FileName, "r")
            If oTiff Is Nothing Then Return False

            For nPage = 0 To oTiff.NumberOfDirectories() - 1
                If Not oTiff.SetDirectory(CShort(nPage)) Then Return False
                Using oPage As Bitmap = ReadPage(oTiff)
                    If oPage Is Nothing Then Return False
                    oPage.Save(Path.Combine(RenderTo, "Page" & (nPage + 1).ToString("000") & ".png"), ImageFormat.Png)
                End Using
                mnNumberOfPages = nPage + 1
            Next
            Return True
        Catch ex As Exception
            Return False
        Finally
            If oTiff IsNot Nothing Then oTiff.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the current page as 32-bit RGBA, whatever its own colour model and compression, into a
    ''' bitmap of the same size. Returns Nothing when LibTiff cannot decode the page.
    ''' </summary>
    Private Function ReadPage(oTiff As Tiff) As Bitmap
        Dim nWidth As Integer = oTiff.GetField(TiffTag.IMAGEWIDTH)(0).ToInt()
        Dim nHeight As Integer = oTiff.GetField(TiffTag.IMAGELENGTH)(0).ToInt()
        Dim anRaster(nWidth * nHeight - 1) As Integer
        Dim nPixel As Integer

        If Not oTiff.ReadRGBAImageOriented(nWidth, nHeight, anRaster, Orientation.TOPLEFT) Then Return Nothing

        ' LibTiff packs a pixel as A B G R from the high byte down; a 32bpp ARGB bitmap wants A R G B.
        For nPixel = 0 To anRaster.Length - 1
            anRaster(nPixel) = (Tiff.GetA(anRaster(nPixel)) << 24) Or (Tiff.GetR(anRaster(nPixel)) << 16) Or
                               (Tiff.GetG(anRaster(nPixel)) << 8) Or Tiff.GetB(anRaster(nPixel))
        Next

        Dim oBitmap As New Bitmap(nWidth, nHeight, PixelFormat.Format32bppArgb)
        Dim oData As BitmapData = oBitmap.LockBits(New Rectangle(0, 0, nWidth, nHeight), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Try
            ' A 32bpp row has no padding, so the whole raster goes in one copy.
            Marshal.Copy(anRaster, 0, oData.Scan0, anRaster.Length)
        Finally
            oBitmap.UnlockBits(oData)
        End Try
        Return oBitmap
    End Function

End Class
