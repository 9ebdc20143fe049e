' Lets the user pick a JPG, preview it in black and white, convert it to a CCITT Group 4 TIFF
' beside the source, and attach that TIFF to the active AutoCAD drawing. Moving the pointer off
' either slider rebuilds a thresholded preview in the temp folder and shows it in the viewer. The
' convert button derives the output name and runs GDPicBinarize, which stores the path and a
' success flag in form fields and then closes the form. The close handler reads those fields to
' queue the attach commands, so it relies on GDPicBinarize having run first.
Imports GdPicture
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput


Public Class frmBinarize
    ''' <summary>
    ''' Set by GDPicBinarize and read by the close handler as the file to attach.
    ''' </summary>
    Dim TIFOutFile As String
    ''' <summary>
    ''' Becomes True only when SaveAsTIFF reports OK, so closing the form any other way attaches
    ''' nothing.
    ''' </summary>
    Dim blnTIFSaved As Boolean = False
    ''' <summary>
    ''' Holds the preview file temp.tif, which is overwritten on every slider change.
    ''' </summary>
    Dim aPath As String = System.IO.Path.GetTempPath()

    ''' <summary>
    ''' Runs only after GDPicBinarize sets blnTIFSaved and closes the form. The file attached is the
    ''' TIFF written next to the source JPG.
    ''' </summary>
    Private Sub frmBinarize_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If blnTIFSaved = True Then
            Try ' Insert image into AutoCAD
                ' The quotes keep a path with spaces as one answer at the command line.
                Dim myfileName As String = """" & TIFOutFile & """"
                Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
                ' With file dialogs off, gattach reads its file name from the command line; the
                ' trailing space acts as Enter.
                doc.SendStringToExecute("filedia ", True, False, True)
                doc.SendStringToExecute("0 ", True, False, True)

                doc.SendStringToExecute("gattach ", True, False, True)
                doc.SendStringToExecute(myfileName, True, False, True)
                ' Ends the file-name prompt, since a space inside the quotes would not.
                doc.SendStringToExecute(vbCr, True, False, True)

                ' Restores file dialogs once the queued attach has run, because the strings
                ' execute in the order they were sent.
                doc.SendStringToExecute("filedia ", True, False, True)
                doc.SendStringToExecute("1 ", True, False, True)
            Catch ex As Exception
            End Try
        End If

    End Sub

    Private Sub ButtonX3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX3.Click
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "jpg Document (*.jpg)|*.jpg"
        OpenFileDialog1.Multiselect = False
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtBoxPDFFile.Text = OpenFileDialog1.FileName
            GdViewer1.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
            ' Shows the chosen JPG unchanged, before any conversion.
            GdViewer1.DisplayFromFile(txtBoxPDFFile.Text)  ' display the TIFF image
            GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
        End If
    End Sub

    Private Sub GDPicBinarize(ByVal Infile As String, ByVal outfile As String, iscolor As Boolean)
        Dim TiffPagecount As Integer
        Dim DPI As Integer
        Dim theStatus As GdPictureStatus
        Dim Viewer As New GdPicture.GdViewer
        Dim tempname As String

        ' With no file chosen the form stays open and nothing is attached.
        If Infile = "" Then
            MsgBox("Can't open file: " & Infile)
            Exit Sub
        End If
        Dim imaging As New GdPicture.GdPictureImaging
        tempname = Mid(Infile, 1, Math.Max(Len(Infile) - 3, 0)) & "tif"
        DPI = CInt(Val(cmbResolution.Text))
        theStatus = GdPictureStatus.OK
        Viewer.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
        imaging.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
        TIFOutFile = outfile
        Dim GDImaging As New GdPicture.GdPictureImaging
        Dim retVal As Boolean = imaging.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
        Dim newpage As Integer = imaging.CreateGdPictureImageFromFile(Infile)
        imaging.TiffSelectPage(newpage, 1)
        ' Reduces the page to one bit per pixel, spreading the rounding error to neighbouring
        ' pixels so grey areas become dot patterns.
        imaging.FxBlackNWhite(newpage, BitonalReduction.FloydSteinbergDithering)
        imaging.FxBitonalRemoveIsolatedDots4(newpage)
        Dim newimageid As Integer = imaging.TiffCreateMultiPageFromGdPictureImage(newpage)
        ' CCITT Group 4 compression only applies to bilevel images, which the preceding reduction
        ' produces.
        theStatus = imaging.SaveAsTIFF(newimageid, outfile, TiffCompression.TiffCompressionCCITT4)
        imaging.ClearGdPicture()

        ' A TIFF that could not be written (an unreadable image fails every step before it) is
        ' reported, and nothing is attached.
        If theStatus = GdPictureStatus.OK Then
            blnTIFSaved = True
        Else
            MsgBox("Error: " & theStatus.ToString)
        End If
        Viewer.CloseDocument()
        Viewer.Dispose()
        ' Closing raises FormClosed whether or not the save succeeded.
        Me.Close()

    End Sub

    Private Sub ButtonX2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX2.Click
        Dim myfile As String
        Dim myoutfile As String
        myfile = txtBoxPDFFile.Text
        If Len(myfile) > 3 Then
            ' For example, C:\scans\plan.jpg keeps C:\scans\plan. and gains tif, giving
            ' C:\scans\plan.tif.
            myoutfile = Mid(myfile, 1, Len(myfile) - 3) & "tif"
        End If

        GDPicBinarize(myfile, myoutfile, True)

    End Sub

    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        System.Diagnostics.Process.Start("http://www.vendor.example/")
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        System.Diagnostics.Process.Start("http://www.gtx.com/")
    End Sub
    Public Sub ConvertToBitonal(ByVal inImage As String, ByVal inPage As Integer, ByVal inThreshold As Integer, ByVal inSensitivity As Integer)

        On Error GoTo L0
        Dim lstr As String
        Dim ldocument As New GdPicture.GdViewer
        Dim imaging As New GdPicture.GdPictureImaging
        ldocument.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
        imaging.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")


        Dim status As Boolean = imaging.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
        Dim newpage As Integer = imaging.CreateGdPictureImageFromFile(inImage)
        imaging.TiffSelectPage(newpage, 1)
        ' The preview uses plain thresholding driven by the two slider values, whereas
        ' GDPicBinarize uses dithering.
        imaging.FxBlackNWhite(newpage, BitonalReduction.Thresholding, inThreshold, 0, inSensitivity)
        Dim newimageid As Integer = imaging.TiffCreateMultiPageFromGdPictureImage(newpage)
        imaging.SaveAsTIFF(newimageid, aPath & "temp.tif", TiffCompression.TiffCompressionCCITT4)
        imaging.ClearGdPicture()
        ldocument.Dispose()

        Exit Sub
L0:

        ' Resume Next lets the cleanup continue even if releasing the images or the viewer raises
        ' another error.
        On Error Resume Next
        imaging.ClearGdPicture()
        ldocument.Dispose()
        If Err.Number <> 0 Then
            lstr = "Error # " & Str(Err.Number) & " was generated by " & _
                   Err.Source & vbCr + Err.Description
        Else
            MsgBox("Error Processing Image. Operation aborted." & Err.Description)
        End If

    End Sub


    ''' <summary>
    ''' Handles both sliders, so leaving either one regenerates the preview from the source file in
    ''' the text box.
    ''' </summary>
    Private Sub SLDtHRESHOLD_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles SLDtHRESHOLD.MouseLeave, sldSensitivity.MouseLeave
        ConvertToBitonal(txtBoxPDFFile.Text, 1, SLDtHRESHOLD.Value, sldSensitivity.Value)
        GdViewer1.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
        GdViewer1.DisplayFromFile(aPath & "temp.tif")  ' display the binarized image
        GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
    End Sub
End Class
