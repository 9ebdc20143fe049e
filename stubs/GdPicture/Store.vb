' Stand-in for the GdPicture imaging SDK: the image table shared by GdPictureImaging, GdPicturePDF and
' GdViewer (images are System.Drawing bitmaps kept by integer id, 0 meaning failure), pixel access,
' TIFF writing with LibTiff.NET and PDF page rendering with poppler's pdftoppm.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports BitMiracle.LibTiff.Classic

Namespace GdPicture

    Friend NotInheritable Class Store
        Friend Const Black As Integer = &HFF000000
        Friend Const White As Integer = &HFFFFFFFF

        Friend Shared ReadOnly Images As New Dictionary(Of Integer, Bitmap)
        ''' <summary>Multi-page TIFF files still open, by the id of the image that started them.</summary>
        Friend Shared ReadOnly OpenTiffs As New Dictionary(Of Integer, Tuple(Of Tiff, TiffCompression))
        Private Shared LastId As Integer
        ''' <summary>Status of the last call, read back by GdPictureImaging.GetStat.</summary>
        Friend Shared Status As GdPictureStatus

        Friend Shared Function Done(ByVal s As GdPictureStatus) As GdPictureStatus
            Status = s
            Return s
        End Function

        Friend Shared Function Add(ByVal bmp As Bitmap) As Integer
            LastId += 1
            Images(LastId) = bmp
            Status = GdPictureStatus.OK
            Return LastId
        End Function

        Friend Shared Function [Get](ByVal id As Integer) As Bitmap
            Dim bmp As Bitmap = Nothing
            Images.TryGetValue(id, bmp)
            Return bmp
        End Function

        ''' <summary>Reads the whole file first so that the file is not held open.</summary>
        Friend Shared Function LoadBitmap(ByVal path As String) As Bitmap
            Return LoadBitmap(File.ReadAllBytes(path))
        End Function

        ''' <summary>An image that states no resolution is taken as 96 DPI.</summary>
        Friend Shared Function LoadBitmap(ByVal bytes As Byte()) As Bitmap
            Dim bmp As New Bitmap(New MemoryStream(bytes))
            If bmp.HorizontalResolution < 1 OrElse bmp.VerticalResolution < 1 Then bmp.SetResolution(96, 96)
            Return bmp
        End Function

        ''' <summary>A copy in the given pixel format, keeping the resolution (draws the active frame).</summary>
        Friend Shared Function Copy(ByVal bmp As Bitmap, ByVal format As PixelFormat) As Bitmap
            Dim result As New Bitmap(bmp.Width, bmp.Height, format)
            result.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
            Using g As Graphics = Graphics.FromImage(result)
                g.Clear(Color.White)
                g.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)
            End Using
            Return result
        End Function

        ''' <summary>The pixels as ARGB integers, row after row.</summary>
        Friend Shared Function GetPixels(ByVal bmp As Bitmap) As Integer()
            Using c As Bitmap = Copy(bmp, PixelFormat.Format32bppArgb)
                Dim data As BitmapData = c.LockBits(New Rectangle(0, 0, c.Width, c.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                Dim px(c.Width * c.Height - 1) As Integer
                Marshal.Copy(data.Scan0, px, 0, px.Length)
                c.UnlockBits(data)
                Return px
            End Using
        End Function

        Friend Shared Function FromPixels(ByVal px As Integer(), ByVal w As Integer, ByVal h As Integer, ByVal dpiX As Single, ByVal dpiY As Single) As Bitmap
            Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(px, 0, data.Scan0, px.Length)
            bmp.UnlockBits(data)
            bmp.SetResolution(dpiX, dpiY)
            Return bmp
        End Function

        Friend Shared Function Grey(ByVal p As Integer) As Integer
            Return (299 * ((p >> 16) And 255) + 587 * ((p >> 8) And 255) + 114 * (p And 255)) \ 1000
        End Function

        ''' <summary>
        ''' Writes one page (a TIFF directory). CCITT4 gives a 1-bit page, black where the grey level is
        ''' below 128; any other compression gives an uncompressed 24-bit RGB page.
        ''' </summary>
        Friend Shared Sub WriteTiffPage(ByVal tif As Tiff, ByVal bmp As Bitmap, ByVal kind As TiffCompression)
            Dim w As Integer = bmp.Width, h As Integer = bmp.Height
            Dim px As Integer() = GetPixels(bmp)
            Dim bilevel As Boolean = kind = TiffCompression.TiffCompressionCCITT4
            tif.SetField(TiffTag.IMAGEWIDTH, w)
            tif.SetField(TiffTag.IMAGELENGTH, h)
            tif.SetField(TiffTag.XRESOLUTION, bmp.HorizontalResolution)
            tif.SetField(TiffTag.YRESOLUTION, bmp.VerticalResolution)
            tif.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            tif.SetField(TiffTag.ROWSPERSTRIP, h)
            tif.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
            tif.SetField(TiffTag.SUBFILETYPE, FileType.PAGE)
            Dim row As Byte()
            If bilevel Then
                tif.SetField(TiffTag.BITSPERSAMPLE, 1)
                tif.SetField(TiffTag.SAMPLESPERPIXEL, 1)
                tif.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISWHITE)
                tif.SetField(TiffTag.COMPRESSION, Compression.CCITTFAX4)
                tif.SetField(TiffTag.FILLORDER, FillOrder.MSB2LSB)
                ReDim row((w + 7) \ 8 - 1)
            Else
                tif.SetField(TiffTag.BITSPERSAMPLE, 8)
                tif.SetField(TiffTag.SAMPLESPERPIXEL, 3)
                tif.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
                tif.SetField(TiffTag.COMPRESSION, Compression.NONE)
                ReDim row(w * 3 - 1)
            End If
            For y As Integer = 0 To h - 1
                Array.Clear(row, 0, row.Length)
                For x As Integer = 0 To w - 1
                    Dim p As Integer = px(y * w + x)
                    If bilevel Then
                        If Grey(p) < 128 Then row(x >> 3) = row(x >> 3) Or CByte(&H80 >> (x And 7))
                    Else
                        row(x * 3) = CByte((p >> 16) And 255)
                        row(x * 3 + 1) = CByte((p >> 8) And 255)
                        row(x * 3 + 2) = CByte(p And 255)
                    End If
                Next
                tif.WriteScanline(row, y)
            Next
            tif.WriteDirectory()
        End Sub

        ''' <summary>A path as the callers write it (a backslash separates folders) for a command-line tool.</summary>
        Private Shared Function ToolPath(ByVal callerPath As String) As String
            Return callerPath.Replace("\"c, "/"c)
        End Function

        ''' <summary>Runs a command-line tool and returns what it wrote to standard error.</summary>
        Friend Shared Function Run(ByVal exe As String, ByVal args As String) As String
            Dim psi As New ProcessStartInfo(exe, args)
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardError = True
            Using p As Process = Process.Start(psi)
                Dim err As String = p.StandardError.ReadToEnd()
                p.WaitForExit()
                Return err
            End Using
        End Function

        ''' <summary>
        ''' Renders one page (1-based) at the given DPI with pdftoppm into a temporary PNG and returns it as
        ''' a bitmap carrying that resolution; Nothing when pdftoppm wrote nothing (no PDF, wrong password).
        ''' </summary>
        Friend Shared Function RenderPdfPage(ByVal pdfPath As String, ByVal page As Integer, ByVal dpi As Integer, ByVal password As String) As Bitmap
            Dim prefix As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Dim args As String = "-r " & dpi & " -f " & page & " -l " & page & " -png -singlefile"
            If password <> "" Then args &= " -upw """ & password & """"
            Run("pdftoppm", args & " """ & ToolPath(pdfPath) & """ """ & prefix & """")
            Dim png As String = prefix & ".png"
            If Not File.Exists(png) Then Return Nothing
            Dim bmp As Bitmap = LoadBitmap(png)
            File.Delete(png)
            bmp.SetResolution(dpi, dpi)
            Return bmp
        End Function

        ''' <summary>True when poppler cannot open the PDF without a password.</summary>
        Friend Shared Function PdfNeedsPassword(ByVal pdfPath As String) As Boolean
            Return Run("pdfinfo", """" & ToolPath(pdfPath) & """").IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0
        End Function
    End Class

End Namespace
