' Lets the user pick a JPEG, preview it, and turn it into a black-and-white TIFF that is then
' handed to the AutoCAD command line. Moving the threshold or sensitivity slider reprocesses page
' 1 into a temp TIFF and shows it as a preview. The convert button runs GDPicBinarize, which saves
' the result next to the source file and then closes the form. GDPicBinarize sets TIFOutFile and
' blnTIFSaved, and FormClosed reads them, so the attach commands are only sent after a successful
' save.
Imports GdPicture
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports System.IO
Imports System.Runtime.InteropServices

Public Class frmBinarize

    ''' <summary>
    ''' Path of the TIFF written by GDPicBinarize, which FormClosed passes to the command line.
    ''' </summary>
    Dim TIFOutFile As String
    ''' <summary>
    ''' Set only when SaveAsTIFF returns OK, so a failed or skipped conversion sends no commands on
    ''' close.
    ''' </summary>
    Dim blnTIFSaved As Boolean = False
    ''' <summary>
    ''' Folder holding the preview file temp.tif; each preview overwrites the same file.
    ''' </summary>
    Dim aPath As String = System.IO.Path.GetTempPath

    Sub New()
        ' This call is required by the Windows Form Designer
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call. 
    End Sub
    Private Sub frmBinarize_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        If blnTIFSaved Then
            Try
                Dim adoc As Document
                Dim sourcefilepath As String

                ' The quotes keep a path that contains spaces as one command-line answer.
                sourcefilepath = Chr(34) & TIFOutFile & Chr(34)
                adoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument

                ' The queued strings run in order. Trailing spaces act as Enter. filedia 0 makes
                ' gattach take the typed path instead of opening a dialog, and the last two
                ' strings restore filedia 1.
                adoc.SendStringToExecute("filedia ", True, False, True)
                adoc.SendStringToExecute("0 ", True, False, True)
                adoc.SendStringToExecute("gattach ", True, False, True)
                adoc.SendStringToExecute(sourcefilepath, True, False, True)
                ' The quoted path has no trailing space, so this carriage return ends that answer.
                adoc.SendStringToExecute(Chr(13), True, False, True)
                adoc.SendStringToExecute("filedia ", True, False, True)
                adoc.SendStringToExecute("1 ", True, False, True)
            Catch ex As System.Exception

            End Try

        End If


    End Sub

    Private Sub ButtonX3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX3.Click
        ' Resets the dialog to a single .jpg file so an earlier choice does not carry over.
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "jpg Document (*.jpg)|*.jpg"
        OpenFileDialog1.Multiselect = False
        If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Me.txtBoxPDFFile.Text = OpenFileDialog1.FileName
            GdViewer1.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
            ' Shows the chosen file scaled to the viewer width.
            GdViewer1.DisplayFromFile(txtBoxPDFFile.Text)
            GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
        End If
    End Sub

    Private Sub GDPicBinarize(ByVal Infile As String, ByVal outfile As String, ByVal iscolor As Boolean)
        If Infile <> "" Then
            Dim tempViewer As New GdPicture.GdViewer
            Dim gdImage1 As New GdPicture.GdPictureImaging
            Dim noPage As Integer

            Dim filePath As String = Mid$(Infile, 1, Math.Max(Len(Infile) - 3, 0)) & "tif"
            ' Val reads only the leading number, so "300 dpi" gives 300 and non-numeric text gives
            ' 0.
            Dim threshold As Integer = CInt(Val(cmbResolution.Text))
            Dim status As GdPictureStatus = GdPictureStatus.OK
            Dim result As Boolean
            ' Initialize license numbers 
            tempViewer.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
            gdImage1.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
            ' Stored before processing so FormClosed knows the path; blnTIFSaved decides whether
            ' it is used.
            TIFOutFile = outfile
            Dim gdImage2 As New GdPicture.GdPictureImaging

            ' Load the first page of the specified file
            result = gdImage1.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")

            ' The returned image ID identifies this image in every later call.
            noPage = gdImage1.CreateGdPictureImageFromFile(Infile)

            ' Page 1 is selected so that only the first page is processed.
            gdImage1.TiffSelectPage(noPage, 1)

            ' Convert image to bitonal black and white
            gdImage1.FxBlackNWhite(noPage, BitonalReduction.Stucki)

            'Remove any hanging specs or noise
            gdImage1.FxBitonalRemoveIsolatedDots4(noPage)

            ' Create a Multipage TIFF file from the 1st page of the source document
            Dim pageList As Integer = gdImage1.TiffCreateMultiPageFromGdPictureImage(noPage)
            ' CCITT Group 4 compression handles only bilevel images, which is why the
            ' black-and-white steps must come first.
            status = gdImage1.SaveAsTIFF(pageList, outfile, TiffCompression.TiffCompressionCCITT4)
            ' Releases the image whether or not the save succeeded.
            gdImage1.ClearGdPicture()

            If status = GdPictureStatus.OK Then
                blnTIFSaved = True
            Else
                MsgBox("Error: " & status.ToString, vbOKOnly)
            End If
            tempViewer.CloseDocument()
            tempViewer.Dispose()

            ' Closing raises FormClosed, and this happens even after an error message.
            Me.Close()
        Else
            ' Reached when the input path is empty.
            MsgBox("Can't open file: " & Infile)
        End If

    End Sub

    Private Sub ButtonX2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX2.Click
        Dim i As Integer
        Dim s As Short
        Dim pdffilename As String

        Dim sPDFInput As String = txtBoxPDFFile.Text

        Dim sTIFOutput As String = ""
        If Len(sPDFInput) >= 3 Then
            ' Replaces the last three characters with "tif": "C:\a\b.jpg" (10 characters) keeps
            ' its first 7, "C:\a\b.", giving "C:\a\b.tif". Input shorter than 3 characters leaves
            ' the output empty.
            sTIFOutput = Mid$(sPDFInput, 1, Len(sPDFInput) - 3) & "tif"
        End If

        GDPicBinarize(sPDFInput, sTIFOutput, True)
    End Sub

    ''' <summary>
    ''' Opens a web page in the default browser through the shell.
    ''' </summary>
    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        System.Diagnostics.Process.Start("http://www.pdfimporter.example/")

    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        System.Diagnostics.Process.Start("http://www.gtx.com/")

    End Sub
    ''' <summary>
    ''' Thresholds page inPage of inImage using the slider values and writes the result to temp.tif
    ''' in aPath for the preview. Any runtime error jumps to L0.
    ''' </summary>
    Public Sub ConvertToBitonal(ByVal inImage As String, ByVal inPage As Integer, ByVal inThreshold As Integer, ByVal inSensitivity As Integer)
        On Error GoTo L0

        Dim ErrStr As String
        Dim gdImage1 As New GdPicture.GdPictureImaging
        gdImage1.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
        Dim noPage As Integer = gdImage1.CreateGdPictureImageFromFile(inImage)
        gdImage1.TiffSelectPage(noPage, inPage)
        ' The threshold and sensitivity come straight from the sliders, with 0 passed between
        ' them.
        gdImage1.FxBlackNWhite(noPage, BitonalReduction.Thresholding, inThreshold, 0, inSensitivity)
        Dim pageList As Integer = gdImage1.TiffCreateMultiPageFromGdPictureImage(noPage)
        gdImage1.SaveAsTIFF(pageList, aPath & "temp.tif", TiffCompression.TiffCompressionCCITT4)
        gdImage1.ClearGdPicture()
        Exit Sub
' Cleanup path: frees the image and ignores further errors while doing so.
L0:
        On Error Resume Next
        gdImage1.ClearGdPicture()
        If Err.Number Then
            ' An error occured
            ErrStr = "Error # " + Str(Err.Number) + " was generated by " + Err.Source + vbCr + Err.Description
        Else
            ' An error occured (crashed in GDPicture)
            MsgBox("Error Processing Image. Operation aborted." + Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Both sliders share this handler. When the pointer leaves either one, page 1 is reprocessed
    ''' with both current values and the fresh temp.tif is reloaded.
    ''' </summary>
    Private Sub SLDtHRESHOLD_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SLDtHRESHOLD.MouseLeave, sldSensitivity.MouseLeave
        ConvertToBitonal(txtBoxPDFFile.Text, 1, SLDtHRESHOLD.Value, sldSensitivity.Value)
        GdViewer1.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
        GdViewer1.DisplayFromFile(aPath & "temp.tif")
        GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
    End Sub
End Class
