' Converts a TIF drawing into a PDF with the GdPicture imaging library. On load, the form asks for
' a source TIF and a destination PDF, converts straight away, and closes. Cancelling either dialog
' stops the conversion. tifToPDF does all conversions and can add a password. Two buttons offer a
' second path: pick a TIF into the text box, then convert it to a PDF beside it with the same
' name.
Imports GdPicture
Public Class frmSavePDF

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '  Source TIF File to convert to PDF
        Me.OpenFileDialog1.Filter = "1) Select a Source TIF Drawing (*.tif)|*.tif"
        If Me.OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            TIFOutFile = Me.OpenFileDialog1.FileName
        Else
            ' Exit Sub stops Load from going on to the save dialog after Close has been requested.
            Me.Close()
            Exit Sub
        End If

        Me.SaveFileDialog1.FileName = ""
        Me.SaveFileDialog1.Filter = "2) Select the Destination PDF (*.pdf)|*.pdf"
        If Me.SaveFileDialog1.ShowDialog = DialogResult.OK Then
            Me.txtBoxPDFFile.Text = Me.SaveFileDialog1.FileName
            PDFOutFile = Me.txtBoxPDFFile.Text
            ' The button is enabled before converting, but Close on success ends the form anyway.
            Me.ButtonX1.Enabled = True

            Try
                ' This blocks the UI thread for two seconds before the conversion starts.
                System.Threading.Thread.Sleep(2000)
                tifToPDF(TIFOutFile, PDFOutFile)
                Me.Close()

            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub tifToPDF(ByVal inFile As String, ByVal outFile As String)
        Try
            Dim title As String
            Dim GdImaging As New GdPicture.GdPictureImaging
            GdImaging.SetLicenseNumber("YOUR_GDPICTURE_LICENSE_KEY")
            title = System.IO.Path.GetFileNameWithoutExtension(outFile)

            ' An existing output file is deleted first; if the delete throws, for example because
            ' the file is locked, the outer Catch reports the error and nothing is saved.
            If System.IO.File.Exists(outFile) Then
                System.IO.File.Delete(outFile)
            End If

            Dim i As Integer
            '  Load the GdPicture Image
            Dim ImgId As String = GdImaging.CreateGdPictureImageFromFile(inFile)
            If Me.chkApplyPassword.Checked Then
                ' With a password, the PDF is encrypted with 128-bit AES and all rights are
                ' granted. The txtPassword text is passed as both of the last two password
                ' arguments.
                i = GdImaging.SaveAsPDF(CInt(ImgId), outFile, title, "Example Software Ltd.", "", "", "Raster PDF Importer",
                                        PdfEncryption.PdfEncryption128BitAES, PdfRight.PdfRightAll, Me.txtPassword.Text, Me.txtPassword.Text)
            Else
                i = GdImaging.SaveAsPDF(CInt(ImgId), outFile, False, title, "Raster PDF Importer", "Example Software Ltd.", "", "Example Software Ltd.")
            End If


            ' The loaded image is released before the status check, so this runs whether or not
            ' the save succeeded, as long as nothing threw.
            GdImaging.ClearGdPicture()
            ' A non-OK status is shown by its enum name.
            If i <> GdPictureStatus.OK Then
                MsgBox("Error converting to PDF " & CType(i, GdPictureStatus).ToString)
            Else
                ' Maximum is 5, so this fills the bar, and only after SaveAsPDF succeeds.
                Me.ProgressBarX1.Value = 5
            End If


        Catch ex As Exception
            MsgBox("Error converting to PDF " & Err.Description)
        End Try
    End Sub

    Private Sub ButtonX1_Click(sender As System.Object, e As System.EventArgs) Handles ButtonX1.Click
        Dim pdfFileName As String
        Dim nameLive As String = IO.Path.GetFileNameWithoutExtension(Me.txtBoxPDFFile.Text)
        ' Replaces the last three characters with "pdf", so "plan.tif" gives "plan.pdf". Text
        ' shorter than three characters is replaced whole.
        pdfFileName = Microsoft.VisualBasic.Left(Me.txtBoxPDFFile.Text, Math.Max(Me.txtBoxPDFFile.Text.Length - 3, 0)) & "pdf"

        ' The text box path is the input, and the derived name is the output.
        tifToPDF(Me.txtBoxPDFFile.Text, pdfFileName)
        Me.Close()

    End Sub

    Private Sub chkApplyPassword_CheckedChanged(sender As Object, e As EventArgs) Handles chkApplyPassword.CheckedChanged
        ' Both password boxes follow the checkbox, so they can only be edited while encryption is
        ' chosen.
        Me.txtPassword.Enabled = Me.chkApplyPassword.Checked
        Me.txtConfirm.Enabled = Me.txtPassword.Enabled
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        System.Diagnostics.Process.Start("http://www.vendor.example/")
    End Sub

    Private Sub ButtonX3_Click(sender As Object, e As EventArgs) Handles ButtonX3.Click
        OpenFileDialog1.Filter = "1) Select a Source TIF Drawing (*.tif)|*.tif"
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            ' The chosen TIF path goes into txtBoxPDFFile, where ButtonX1 reads it as the source.
            txtBoxPDFFile.Text = OpenFileDialog1.FileName
        End If
    End Sub
End Class
