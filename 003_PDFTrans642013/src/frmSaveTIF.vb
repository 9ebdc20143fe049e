' Asks for an output PDF path when the form loads, then closes at once. Load stores the chosen
' path in PDFOutFile and sets blnTIFSaved. The close handler reads that flag and queues command
' strings on the active AutoCAD document, which run in order after the form is gone.
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports System.IO.Path
Public Class frmSaveTIF

    Private Sub frmSaveTIF_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' The flag is true only after the dialog returned OK, so cancelling leaves AutoCAD
            ' untouched.
            If blnTIFSaved = True Then
                ' Quotes the path so any spaces do not split it into separate command-line tokens.
                Dim PathAndOutFile As String = ControlChars.Quote & TIFOutFile & ControlChars.Quote

                Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = _
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

                ' With filedia at 0, gsave asks for its file name on the command line, so the
                ' queued path answers it; the later filedia 1 restores dialogs.
                doc.SendStringToExecute("filedia ", True, False, True)
                doc.SendStringToExecute("0 ", True, False, True)
                doc.SendStringToExecute("gsave ", True, False, True)
                doc.SendStringToExecute(PathAndOutFile, True, False, True)
                ' The carriage return ends the file-name prompt.
                doc.SendStringToExecute(ControlChars.Cr, True, False, True)
                doc.SendStringToExecute("filedia ", True, False, True)
                doc.SendStringToExecute("1 ", True, False, True)
                doc.SendStringToExecute("gpdfsilent ", True, False, True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SaveFileDialog1.FileName = ""
        SaveFileDialog1.Filter = "PDF Document (*.pdf)|*.pdf"

        If SaveFileDialog1.ShowDialog = System.Windows.Forms.DialogResult.OK Then

            txtBoxPDFFile.Text = SaveFileDialog1.FileName

            PDFOutFile = txtBoxPDFFile.Text

            blnTIFSaved = True
        Else
            blnTIFSaved = False
        End If

        ' Closing from Load raises FormClosed straight away.
        Me.Close()

    End Sub


    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click


        ' Opens the address with the shell's default handler.
        System.Diagnostics.Process.Start("http://www.vendor.example/")
    End Sub
End Class
