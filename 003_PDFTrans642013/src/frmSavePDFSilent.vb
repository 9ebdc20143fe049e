' Converts an image file to a PDF with GdPicture, either silently when the form loads (from
' TIFOutFile to PDFOutFile) or from the button (using the text-box path with its extension swapped
' to "pdf"). Both paths go through tifToPDF. It loads the image and saves it either as a 128-bit
' AES encrypted PDF or as a plain one. It then releases the image and shows any failure in a
' message box. The form closes after each conversion.
Imports GdPicture

Public Class frmSavePDFSilent

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' TIFOutFile and PDFOutFile are read here, so they must hold the paths before the form
        ' loads.
        tifToPDF(TIFOutFile, PDFOutFile)
        Me.Close()
    End Sub

    Private Sub tifToPDF(ByVal inFile As String, ByVal outFile As String)
        Try
            Dim gdPictureObject As New GdPictureImaging

            gdPictureObject.SetLicenseNumberUpgrade("YOUR-LICENSE-KEY", "YOUR-UPGRADE-KEY")

            ' The PDF title is the output name without folder or extension, e.g. "plan" for
            ' "C:\dwg\plan.pdf".
            Dim title As String = System.IO.Path.GetFileNameWithoutExtension(outFile)
            Dim res As Integer
            Dim imageId As String

            imageId = gdPictureObject.CreateGdPictureImageFromFile(inFile)
            ' The typed password becomes both the open and the owner password, with all rights
            ' granted.
            If chkApplyPassword.Checked Then
                res = gdPictureObject.SaveAsPDF(imageId, outFile, title, "Contoso Ltd.", "", "", "Contoso Imaging Tool",
                                                PdfEncryption.PdfEncryption128BitAES, PdfRight.PdfRightAll, txtPassword.Text, txtPassword.Text)
            Else
                res = gdPictureObject.SaveAsPDF(imageId, outFile, False,
                                                title,
                                                "Contoso Imaging Tool",
                                                "Contoso Ltd.",
                                                "",
                                                "Contoso Ltd.")
            End If

            ' Runs before the status check, so the image is released on a failing status too.
            gdPictureObject.ClearGdPicture()
            ' An image that cannot be read or a PDF that cannot be written gives a status, not an
            ' exception.
            If res <> GdPictureStatus.OK Then MsgBox("Error converting to PDF " & CType(res, GdPictureStatus).ToString)

        Catch exception As Exception
            ' Err.Description carries the caught exception's message.
            MsgBox("Error converting to PDF " & Err.Description)
        End Try
    End Sub

    Private Sub ButtonX1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX1.Click
        Dim fn As String
        Dim outFile As String

        fn = IO.Path.GetFileNameWithoutExtension(txtBoxPDFFile.Text)

        ' Replaces the last three characters with "pdf", so a three-letter extension is assumed,
        ' e.g. "C:\dwg\plan.tif" becomes "C:\dwg\plan.pdf". Shorter text is replaced whole.
        outFile = Microsoft.VisualBasic.Left(txtBoxPDFFile.Text, Math.Max(txtBoxPDFFile.Text.Length - 3, 0)) & "pdf"

        tifToPDF(txtBoxPDFFile.Text, outFile)

        Me.Close()

    End Sub

    Private Sub chkApplyPassword_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkApplyPassword.CheckedChanged
        ' The password boxes are editable only while encryption is chosen.
        txtPassword.Enabled = chkApplyPassword.Checked
        txtConfirm.Enabled = txtPassword.Enabled
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        System.Diagnostics.Process.Start("http://www.vendor.example/")
    End Sub

End Class
