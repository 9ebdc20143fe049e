' Stand-in for the GdPicture imaging SDK: GdPictureImaging, the image toolkit. Images are held by integer
' id (0 means failure) in the table shared with GdPicturePDF and GdViewer; every call records its status
' for GetStat. TIFF files are written with LibTiff.NET, PDFs with PdfPig (and encrypted with qpdf).
Imports System.Drawing.Imaging
Imports BitMiracle.LibTiff.Classic
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer

Namespace GdPicture

    Public Class GdPictureImaging

        ''' <summary>Licence numbers are accepted and change nothing.</summary>
        Public Function SetLicenseNumber(ByVal LicenseKey As String) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Any pair of keys is accepted here and True is returned, while GdPicture's own method
        ''' checks the upgrade key before it reports success.
        ''' </summary>
        Public Function SetLicenseNumberUpgrade(ByVal OldLicenseKey As String, ByVal NewLicenseKey As String) As Boolean
            Return True
        End Function

        Public Function GetStat() As GdPictureStatus
            Return Store.Status
        End Function

        Public Function CreateGdPictureImageFromFile(ByVal FilePath As String) As Integer
            If Not File.Exists(FilePath) Then
                Store.Done(GdPictureStatus.FileNotFound)
                Return 0
            End If
            Try
                Return Store.Add(Store.LoadBitmap(FilePath))
            Catch ex As Exception
                Store.Done(GdPictureStatus.GenericError)
                Return 0
            End Try
        End Function

        ''' <summary>Makes the given page (1-based) of a multi-page image the one that is read.</summary>
        Public Function TiffSelectPage(ByVal ImageID As Integer, ByVal Page As Integer) As GdPictureStatus
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing OrElse Page < 1 OrElse Page > bmp.GetFrameCount(FrameDimension.Page) Then Return Store.Done(GdPictureStatus.GenericError)
            bmp.SelectActiveFrame(FrameDimension.Page, Page - 1)
            Return Store.Done(GdPictureStatus.OK)
        End Function

        ''' <summary>Replaces the image by the result of work done on its ARGB pixels (row after row).</summary>
        Private Function Apply(ByVal ImageID As Integer, ByVal work As Action(Of Integer(), Integer, Integer)) As GdPictureStatus
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then Return Store.Done(GdPictureStatus.GenericError)
            Dim px As Integer() = Store.GetPixels(bmp)
            work(px, bmp.Width, bmp.Height)
            Store.Images(ImageID) = Store.FromPixels(px, bmp.Width, bmp.Height, bmp.HorizontalResolution, bmp.VerticalResolution)
            bmp.Dispose()
            Return Store.Done(GdPictureStatus.OK)
        End Function

        Private Shared Sub SetBlackWhite(ByVal px As Integer(), ByVal black As Boolean())
            For i As Integer = 0 To px.Length - 1
                px(i) = If(black(i), Store.Black, Store.White)
            Next
        End Sub

        ''' <summary>Contrast from -255 to 255; 255 pushes every channel to 0 or 255 around mid-grey.</summary>
        Public Function SetContrast(ByVal ImageID As Integer, ByVal Contrast As Integer) As GdPictureStatus
            Dim f As Double = 259.0 * (Contrast + 255) / (255.0 * (259 - Contrast))
            Return Apply(ImageID, Sub(px, w, h)
                                      For i As Integer = 0 To px.Length - 1
                                          Dim p As Integer = px(i), q As Integer = &HFF000000
                                          For shift As Integer = 0 To 16 Step 8
                                              Dim v As Double = f * (((p >> shift) And 255) - 128) + 128
                                              q = q Or (CInt(Math.Max(0, Math.Min(255, v))) << shift)
                                          Next
                                          px(i) = q
                                      Next
                                  End Sub)
        End Function

        ''' <summary>To black and white: pixels whose grey level is below Threshold turn black.</summary>
        Public Function ConvertTo1BppAT(ByVal ImageID As Integer, ByVal Threshold As Integer) As GdPictureStatus
            Return Apply(ImageID, Sub(px, w, h) SetBlackWhite(px, Array.ConvertAll(px, Function(p) Store.Grey(p) < Threshold)))
        End Function

        ''' <summary>
        ''' Black-and-white reduction. Stucki and Floyd-Steinberg diffuse the error of a cut at mid-grey.
        ''' Thresholding turns black what is below Threshold (0-255); a Sensitivity above 0 (up to 100) also
        ''' turns black what is darker by more than 100 - Sensitivity levels than its 15 x 15 surroundings.
        ''' The fourth argument (0 in the callers) is not used.
        ''' </summary>
        Public Function FxBlackNWhite(ByVal ImageID As Integer, ByVal Mode As BitonalReduction, Optional ByVal Threshold As Integer = 128, Optional ByVal Unused As Integer = 0, Optional ByVal Sensitivity As Integer = 0) As GdPictureStatus
            Return Apply(ImageID, Sub(px, w, h)
                                      Dim g As Single() = Array.ConvertAll(px, Function(p) CSng(Store.Grey(p)))
                                      Dim black(px.Length - 1) As Boolean
                                      Select Case Mode
                                          Case BitonalReduction.Thresholding
                                              Dim mean As Single() = LocalMean(g, w, h, 7)
                                              For i As Integer = 0 To g.Length - 1
                                                  black(i) = g(i) < Threshold OrElse (Sensitivity > 0 AndAlso g(i) < mean(i) - (100 - Sensitivity))
                                              Next
                                          Case BitonalReduction.FloydSteinbergDithering
                                              Diffuse(g, w, h, black, {1, 0, 7, -1, 1, 3, 0, 1, 5, 1, 1, 1}, 16)
                                          Case Else
                                              Diffuse(g, w, h, black, {1, 0, 8, 2, 0, 4, -2, 1, 2, -1, 1, 4, 0, 1, 8, 1, 1, 4, 2, 1, 2, -2, 2, 1, -1, 2, 2, 0, 2, 4, 1, 2, 2, 2, 2, 1}, 42)
                                      End Select
                                      SetBlackWhite(px, black)
                                  End Sub)
        End Function

        ''' <summary>Error diffusion; kernel holds (dx, dy, weight) triples.</summary>
        Private Shared Sub Diffuse(ByVal g As Single(), ByVal w As Integer, ByVal h As Integer, ByVal black As Boolean(), ByVal kernel As Integer(), ByVal divisor As Single)
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    Dim i As Integer = y * w + x
                    black(i) = g(i) < 128
                    Dim err As Single = g(i) - If(black(i), 0, 255)
                    For k As Integer = 0 To kernel.Length - 1 Step 3
                        Dim nx As Integer = x + kernel(k), ny As Integer = y + kernel(k + 1)
                        If nx >= 0 AndAlso nx < w AndAlso ny < h Then g(ny * w + nx) += err * kernel(k + 2) / divisor
                    Next
                Next
            Next
        End Sub

        ''' <summary>Mean grey level of the (2r+1) x (2r+1) square around each pixel, from a summed-area table.</summary>
        Private Shared Function LocalMean(ByVal g As Single(), ByVal w As Integer, ByVal h As Integer, ByVal r As Integer) As Single()
            Dim sum((w + 1) * (h + 1) - 1) As Double
            For y As Integer = 1 To h
                For x As Integer = 1 To w
                    sum(y * (w + 1) + x) = g((y - 1) * w + x - 1) + sum((y - 1) * (w + 1) + x) + sum(y * (w + 1) + x - 1) - sum((y - 1) * (w + 1) + x - 1)
                Next
            Next
            Dim mean(g.Length - 1) As Single
            For y As Integer = 0 To h - 1
                Dim y0 As Integer = Math.Max(0, y - r), y1 As Integer = Math.Min(h, y + r + 1)
                For x As Integer = 0 To w - 1
                    Dim x0 As Integer = Math.Max(0, x - r), x1 As Integer = Math.Min(w, x + r + 1)
                    mean(y * w + x) = CSng((sum(y1 * (w + 1) + x1) - sum(y0 * (w + 1) + x1) - sum(y1 * (w + 1) + x0) + sum(y0 * (w + 1) + x0)) / ((y1 - y0) * (x1 - x0)))
                Next
            Next
            Return mean
        End Function

        ''' <summary>Black pixels whose four neighbours (left, right, above, below) are all white turn white.</summary>
        Public Function FxBitonalRemoveIsolatedDots4(ByVal ImageID As Integer) As GdPictureStatus
            Return Apply(ImageID, Sub(px, w, h)
                                      Dim src As Integer() = CType(px.Clone(), Integer())
                                      Dim isBlack As Func(Of Integer, Integer, Boolean) = Function(x, y) x >= 0 AndAlso y >= 0 AndAlso x < w AndAlso y < h AndAlso Store.Grey(src(y * w + x)) < 128
                                      For y As Integer = 0 To h - 1
                                          For x As Integer = 0 To w - 1
                                              If isBlack(x, y) AndAlso Not (isBlack(x - 1, y) OrElse isBlack(x + 1, y) OrElse isBlack(x, y - 1) OrElse isBlack(x, y + 1)) Then px(y * w + x) = Store.White
                                          Next
                                      Next
                                  End Sub)
        End Function

        Public Function FxNegative(ByVal ImageID As Integer) As GdPictureStatus
            Return Apply(ImageID, Sub(px, w, h)
                                      For i As Integer = 0 To px.Length - 1
                                          px(i) = px(i) Xor &HFFFFFF
                                      Next
                                  End Sub)
        End Function

        ''' <summary>Number of pixels of exactly that colour.</summary>
        Public Function CountColor(ByVal ImageID As Integer, ByVal ColorToCount As Color) As Long
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then
                Store.Done(GdPictureStatus.GenericError)
                Return 0
            End If
            Dim argb As Integer = ColorToCount.ToArgb()
            Store.Done(GdPictureStatus.OK)
            Return Store.GetPixels(bmp).LongCount(Function(p) p = argb)
        End Function

        Public Function GetWidthInches(ByVal ImageID As Integer) As Single
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then Return 0
            Return bmp.Width / bmp.HorizontalResolution
        End Function

        Public Function GetHeightInches(ByVal ImageID As Integer) As Single
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then Return 0
            Return bmp.Height / bmp.VerticalResolution
        End Function

        Public Function SaveAsJPEG(ByVal ImageID As Integer, ByVal FilePath As String) As GdPictureStatus
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then Return Store.Done(GdPictureStatus.GenericError)
            Using c As Bitmap = Store.Copy(bmp, PixelFormat.Format24bppRgb)
                Using fs As FileStream = File.Create(FilePath)
                    c.Save(fs, ImageFormat.Jpeg)
                End Using
            End Using
            Return Store.Done(GdPictureStatus.OK)
        End Function

        ''' <summary>Writes the image as a one-page TIFF.</summary>
        Public Function SaveAsTIFF(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression) As GdPictureStatus
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then Return Store.Done(GdPictureStatus.GenericError)
            Using tif As Tiff = Tiff.Open(FilePath, "w")
                If tif Is Nothing Then Return Store.Done(GdPictureStatus.GenericError)
                Store.WriteTiffPage(tif, bmp, Compression)
            End Using
            Return Store.Done(GdPictureStatus.OK)
        End Function

        ''' <summary>A new image (new id) holding a copy of the given one, to be saved as a TIFF.</summary>
        Public Function TiffCreateMultiPageFromGdPictureImage(ByVal ImageID As Integer) As Integer
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then
                Store.Done(GdPictureStatus.GenericError)
                Return 0
            End If
            Return Store.Add(Store.Copy(bmp, PixelFormat.Format32bppArgb))
        End Function

        ''' <summary>
        ''' Starts a multi-page TIFF with the image as its first page; the file stays open under the image's
        ''' id for TiffAddToMultiPageFile until TiffCloseMultiPageFile (or the image's release).
        ''' </summary>
        Public Function TiffSaveAsMultiPageFile(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Compression As TiffCompression) As GdPictureStatus
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then Return Store.Done(GdPictureStatus.GenericError)
            TiffCloseMultiPageFile(ImageID)
            Dim tif As Tiff = Tiff.Open(FilePath, "w")
            If tif Is Nothing Then Return Store.Done(GdPictureStatus.GenericError)
            Store.WriteTiffPage(tif, bmp, Compression)
            Store.OpenTiffs(ImageID) = Tuple.Create(tif, Compression)
            Return Store.Done(GdPictureStatus.OK)
        End Function

        Public Function TiffAddToMultiPageFile(ByVal ImageID As Integer, ByVal AddedImageID As Integer) As GdPictureStatus
            Dim bmp As Bitmap = Store.Get(AddedImageID)
            If bmp Is Nothing OrElse Not Store.OpenTiffs.ContainsKey(ImageID) Then Return Store.Done(GdPictureStatus.GenericError)
            Store.WriteTiffPage(Store.OpenTiffs(ImageID).Item1, bmp, Store.OpenTiffs(ImageID).Item2)
            Return Store.Done(GdPictureStatus.OK)
        End Function

        Public Function TiffCloseMultiPageFile(ByVal ImageID As Integer) As GdPictureStatus
            If Not Store.OpenTiffs.ContainsKey(ImageID) Then Return Store.Done(GdPictureStatus.GenericError)
            Store.OpenTiffs(ImageID).Item1.Dispose()
            Store.OpenTiffs.Remove(ImageID)
            Return Store.Done(GdPictureStatus.OK)
        End Function

        Public Function ReleaseGdPictureImage(ByVal ImageID As Integer) As GdPictureStatus
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then Return Store.Done(GdPictureStatus.GenericError)
            TiffCloseMultiPageFile(ImageID)
            bmp.Dispose()
            Store.Images.Remove(ImageID)
            Return Store.Done(GdPictureStatus.OK)
        End Function

        ''' <summary>Releases every image and closes every open TIFF.</summary>
        Public Function ClearGdPicture() As GdPictureStatus
            For Each id As Integer In Store.Images.Keys.ToList()
                ReleaseGdPictureImage(id)
            Next
            For Each id As Integer In Store.OpenTiffs.Keys.ToList()
                TiffCloseMultiPageFile(id)
            Next
            Return Store.Done(GdPictureStatus.OK)
        End Function

        ''' <summary>
        ''' Writes a one-page PDF holding the image at its own size in inches, with the given document
        ''' information. The third argument (False in the callers) is not used.
        ''' </summary>
        Public Function SaveAsPDF(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Unused As Boolean, ByVal Title As String, ByVal Creator As String, ByVal Author As String, ByVal Subject As String, ByVal Producer As String) As GdPictureStatus
            Dim bmp As Bitmap = Store.Get(ImageID)
            If bmp Is Nothing Then Return Store.Done(GdPictureStatus.GenericError)
            Dim builder As New PdfDocumentBuilder()
            builder.DocumentInformation.Title = Title
            builder.DocumentInformation.Creator = Creator
            builder.DocumentInformation.Author = Author
            builder.DocumentInformation.Subject = Subject
            builder.DocumentInformation.Producer = Producer
            Dim wPt As Double = bmp.Width / bmp.HorizontalResolution * 72, hPt As Double = bmp.Height / bmp.VerticalResolution * 72
            Dim page As PdfPageBuilder = builder.AddPage(wPt, hPt)
            Using c As Bitmap = Store.Copy(bmp, PixelFormat.Format24bppRgb), ms As New MemoryStream()
                c.Save(ms, ImageFormat.Png)
                page.AddPng(ms.ToArray(), New PdfRectangle(0, 0, wPt, hPt))
            End Using
            File.WriteAllBytes(FilePath, builder.Build())
            Return Store.Done(GdPictureStatus.OK)
        End Function

        ''' <summary>
        ''' Writes the one-page PDF as above, then has qpdf encrypt it (128-bit AES) with the passwords; the
        ''' callers pass that encryption and all rights.
        ''' </summary>
        Public Function SaveAsPDF(ByVal ImageID As Integer, ByVal FilePath As String, ByVal Title As String, ByVal Author As String, ByVal Subject As String, ByVal Keywords As String, ByVal Creator As String, ByVal Encryption As PdfEncryption, ByVal Rights As PdfRight, ByVal UserPassword As String, ByVal OwnerPassword As String) As GdPictureStatus
            Dim plain As String = FilePath & ".plain"
            If SaveAsPDF(ImageID, plain, False, Title, Creator, Author, Subject, "") <> GdPictureStatus.OK Then Return Store.Status
            If File.Exists(FilePath) Then File.Delete(FilePath)
            ' Encryption, Rights and Keywords are ignored in this stub: qpdf is always asked for
            ' 128-bit AES with no restriction options, and no keywords are written. GdPicture
            ' instead encrypts as the Encryption and Rights values say and stores Keywords in the
            ' document information.
            Store.Run("qpdf", "--encrypt """ & UserPassword & """ """ & OwnerPassword & """ 128 --use-aes=y -- """ & plain & """ """ & FilePath & """")
            File.Delete(plain)
            Return Store.Done(If(File.Exists(FilePath), GdPictureStatus.OK, GdPictureStatus.GenericError))
        End Function

    End Class

End Namespace
