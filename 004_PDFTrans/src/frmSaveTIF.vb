' When loaded, it asks the user for a PDF save path, puts the choice in the text box and in
' PDFOutFile (declared outside this class), then closes, so the form serves only as a file prompt.
Imports DevComponents.DotNetBar
Imports System.Windows.Forms
Public Class frmSaveTIF

    Private Sub frmSaveTIF_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Try
        Catch ex As Exception
        End Try

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SaveFileDialog1.FileName = ""
        SaveFileDialog1.Filter = "PDF Document (*.pdf)|*.pdf"

        If (SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            txtBoxPDFFile.Text = SaveFileDialog1.FileName
            ' If the dialog is cancelled, PDFOutFile keeps its earlier value.
            PDFOutFile = txtBoxPDFFile.Text
        End If
        ' Closes whether or not a file was chosen.
        Me.Close()

    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        Process.Start("http://www.vendor.example/")
    End Sub
End Class
