' Stand-in for the GdPicture imaging SDK: GdPicturePDF, a PDF reader. PdfPig opens the file, counts the
' pages and extracts a page's embedded images; poppler's pdftoppm renders a page at a DPI. The images it
' makes go into the table shared with GdPictureImaging.
Imports UglyToad.PdfPig

Namespace GdPicture

    Public Class GdPicturePDF
        Private mPath As String
        Private mDoc As PdfDocument
        Private mPage As Integer = 1

        ''' <summary>Licence numbers are accepted and change nothing.</summary>
        Public Function SetLicenseNumber(ByVal LicenseKey As String) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Opens the PDF and selects page 1. A missing file, a file that is no PDF and a PDF that needs a
        ''' password to open give a failure status. The second argument (False in the callers) is not used.
        ''' </summary>
        Public Function LoadFromFile(ByVal FilePath As String, ByVal Unused As Boolean) As GdPictureStatus
            If Not File.Exists(FilePath) Then Return Store.Done(GdPictureStatus.FileNotFound)
            Try
                mDoc = PdfDocument.Open(FilePath)
            Catch ex As Exception
                mDoc = Nothing
                Return Store.Done(GdPictureStatus.GenericError)
            End Try
            mPath = FilePath
            mPage = 1
            Return Store.Done(GdPictureStatus.OK)
        End Function

        ''' <summary>Closes the PDF that LoadFromFile opened.</summary>
        Public Function CloseDocument() As GdPictureStatus
            If mDoc IsNot Nothing Then mDoc.Dispose()
            mDoc = Nothing
            Return Store.Done(GdPictureStatus.OK)
        End Function

        Public Function GetPageCount() As Integer
            If mDoc Is Nothing Then Return 0
            Return mDoc.NumberOfPages
        End Function

        Public Function SelectPage(ByVal Page As Integer) As GdPictureStatus
            If Page < 1 OrElse Page > GetPageCount() Then Return Store.Done(GdPictureStatus.GenericError)
            mPage = Page
            Return Store.Done(GdPictureStatus.OK)
        End Function

        ''' <summary>
        ''' The selected page's embedded image number ImageNo (1-based) as a new image whose resolution
        ''' follows the size it is drawn at on the page; 0 when there is no such image or it cannot be decoded.
        ''' </summary>
        Public Function ExtractPageImage(ByVal ImageNo As Integer) As Integer
            If mDoc Is Nothing Then Return 0
            Dim images = mDoc.GetPage(mPage).GetImages().ToList()
            If ImageNo < 1 OrElse ImageNo > images.Count Then
                Store.Done(GdPictureStatus.GenericError)
                Return 0
            End If
            Dim img = images(ImageNo - 1)
            Dim bytes As Byte() = img.RawMemory.ToArray()
            ' A JPEG (DCT) image is kept as it is stored; anything else is decoded by PdfPig to a PNG.
            If Not (bytes.Length > 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HD8) AndAlso Not img.TryGetPng(bytes) Then
                Store.Done(GdPictureStatus.GenericError)
                Return 0
            End If
            Dim bmp As Bitmap = Store.LoadBitmap(bytes)
            If img.Bounds.Width > 0 AndAlso img.Bounds.Height > 0 Then
                bmp.SetResolution(CSng(bmp.Width * 72 / img.Bounds.Width), CSng(bmp.Height * 72 / img.Bounds.Height))
            End If
            Return Store.Add(bmp)
        End Function

        ''' <summary>
        ''' Renders the selected page at Dpi with pdftoppm; 0 when nothing could be rendered. The second
        ''' argument (True in the callers) is not used.
        ''' </summary>
        Public Function RenderPageToGdPictureImage(ByVal Dpi As Integer, ByVal Unused As Boolean) As Integer
            If mDoc Is Nothing Then Return 0
            Dim bmp As Bitmap = Store.RenderPdfPage(mPath, mPage, Dpi, "")
            If bmp Is Nothing Then
                Store.Done(GdPictureStatus.GenericError)
                Return 0
            End If
            Return Store.Add(bmp)
        End Function
    End Class

End Namespace
