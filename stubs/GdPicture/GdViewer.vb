' Stand-in for the GdPicture imaging SDK: GdViewer, a WinForms control that shows an image file, an image
' of the shared table, or the first page of a PDF (rendered with pdftoppm). For a PDF that needs a password
' it raises PdfPasswordRequest and renders with the password it is given. The display settings the form
' designers set are kept; ZoomMode and SilentMode act. The control paints the image itself.
Imports System.Drawing.Imaging

Namespace GdPicture

    Public Class GdViewer
        Inherits UserControl

        ''' <summary>Resolution at which a PDF page is rendered for display.</summary>
        Private Const PdfDisplayDpi As Integer = 150

        Private mImage As Bitmap
        Private mZoomMode As ViewerZoomMode = ViewerZoomMode.ZoomMode100

        Public Event PdfPasswordRequest(ByRef PassWord As String)

        Public Sub New()
            DoubleBuffered = True
        End Sub

        Public Property AnimateGIF As Boolean
        Public Property ContinuousViewMode As Boolean
        Public Property DisplayQuality As DisplayQuality
        Public Property DisplayQualityAuto As Boolean
        Public Property DocumentAlignment As ViewerDocumentAlignment
        Public Property DocumentPosition As ViewerDocumentPosition
        Public Property EnableMenu As Boolean
        Public Property EnableMouseWheel As Boolean
        Public Property ForceScrollBars As Boolean
        Public Property ForceTemporaryModeForImage As Boolean
        Public Property ForceTemporaryModeForPDF As Boolean
        Public Property Gamma As Single
        Public Property HQAnnotationRendering As Boolean
        Public Property IgnoreDocumentResolution As Boolean
        Public Property KeepDocumentPosition As Boolean
        Public Property LockViewer As Boolean
        Public Property MagnifierHeight As Integer
        Public Property MagnifierWidth As Integer
        Public Property MagnifierZoomX As Single
        Public Property MagnifierZoomY As Single
        Public Property MouseButtonForMouseMode As MouseButton
        Public Property MouseMode As ViewerMouseMode
        Public Property MouseWheelMode As ViewerMouseWheelMode
        Public Property OptimizeDrawingSpeed As Boolean
        Public Property PdfDisplayFormField As Boolean
        Public Property PdfEnableLinks As Boolean
        Public Property PDFShowDialogForPassword As Boolean
        Public Property RectBorderColor As Color
        Public Property RectBorderSize As Integer
        Public Property RectIsEditable As Boolean
        Public Property RegionsAreEditable As Boolean
        Public Property ScrollBars As Boolean
        Public Property ScrollLargeChange As Short
        Public Property ScrollSmallChange As Short
        Public Property Zoom As Double
        Public Property ZoomCenterAtMousePosition As Boolean
        Public Property ZoomStep As Integer

        ''' <summary>When False, a document that cannot be displayed is reported in a message box.</summary>
        Public Property SilentMode As Boolean

        Public Property ZoomMode As ViewerZoomMode
            Get
                Return mZoomMode
            End Get
            Set(ByVal value As ViewerZoomMode)
                mZoomMode = value
                Arrange()
            End Set
        End Property

        ''' <summary>Licence numbers are accepted and change nothing.</summary>
        Public Function SetLicenseNumber(ByVal LicenseKey As String) As Boolean
            Return True
        End Function

        Public Function SetLicenseNumberUpgrade(ByVal OldLicenseKey As String, ByVal NewLicenseKey As String) As Boolean
            Return True
        End Function

        ''' <summary>Shows an image file (its first page) or the first page of a PDF.</summary>
        Public Function DisplayFromFile(ByVal FilePath As String) As GdPictureStatus
            If Not File.Exists(FilePath) Then Return ShowBitmap(Nothing)
            Dim bmp As Bitmap = Nothing
            If Path.GetExtension(FilePath).ToLowerInvariant() = ".pdf" Then
                bmp = Store.RenderPdfPage(FilePath, 1, PdfDisplayDpi, "")
                If bmp Is Nothing AndAlso Store.PdfNeedsPassword(FilePath) Then
                    Dim password As String = ""
                    RaiseEvent PdfPasswordRequest(password)
                    bmp = Store.RenderPdfPage(FilePath, 1, PdfDisplayDpi, password)
                End If
            Else
                Try
                    bmp = Store.LoadBitmap(FilePath)
                Catch ex As Exception
                End Try
            End If
            Return ShowBitmap(bmp)
        End Function

        ''' <summary>Shows a copy of an image of the shared table.</summary>
        Public Function DisplayFromGdPictureImage(ByVal ImageID As Integer) As GdPictureStatus
            Dim bmp As Bitmap = Store.Get(ImageID)
            Return ShowBitmap(If(bmp Is Nothing, Nothing, Store.Copy(bmp, PixelFormat.Format32bppArgb)))
        End Function

        Public Sub Clear()
            If mImage IsNot Nothing Then mImage.Dispose()
            mImage = Nothing
            Arrange()
        End Sub

        Public Sub CloseDocument()
            Clear()
        End Sub

        Private Function ShowBitmap(ByVal bmp As Bitmap) As GdPictureStatus
            If bmp Is Nothing Then
                If Not SilentMode Then MessageBox.Show("The document cannot be displayed.", "GdViewer")
                Return Store.Done(GdPictureStatus.GenericError)
            End If
            Clear()
            mImage = bmp
            Arrange()
            Return Store.Done(GdPictureStatus.OK)
        End Function

        ''' <summary>Where the image is drawn for the zoom mode: whole page, full width (scrolling down) or 100%; centred across.</summary>
        Private Function ImageBounds() As Rectangle
            Dim scale As Double = 1
            If mZoomMode = ViewerZoomMode.ZoomModeFitToViewer Then
                scale = Math.Min(ClientSize.Width / mImage.Width, ClientSize.Height / mImage.Height)
            ElseIf mZoomMode = ViewerZoomMode.ZoomModeWidthViewer Then
                scale = (Width - SystemInformation.VerticalScrollBarWidth - 4) / mImage.Width
            End If
            Dim w As Integer = Math.Max(1, CInt(mImage.Width * scale)), h As Integer = Math.Max(1, CInt(mImage.Height * scale))
            Return New Rectangle(Math.Max(0, (ClientSize.Width - w) \ 2), 0, w, h)
        End Function

        ''' <summary>Scrolling covers the image, except in the whole-page mode.</summary>
        Private Sub Arrange()
            AutoScroll = mImage IsNot Nothing AndAlso mZoomMode <> ViewerZoomMode.ZoomModeFitToViewer
            AutoScrollMinSize = If(AutoScroll, ImageBounds().Size, Size.Empty)
            Invalidate()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            Arrange()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If mImage Is Nothing Then Return
            Dim r As Rectangle = ImageBounds()
            r.Offset(AutoScrollPosition)
            e.Graphics.DrawImage(mImage, r)
        End Sub
    End Class

End Namespace
