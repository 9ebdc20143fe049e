Imports System.Linq
Imports PDFTrans642013
Imports UglyToad.PdfPig

''' <summary>PDFTrans642013.dll (003) in the host: each command typed at its command line.</summary>
Public Class PDFTrans642013Tests
    Private Const PlugIn As String = "PDFTrans642013.dll"
    Private ReadOnly dir As String = TestFiles.NewFolder()

    Private Function Jpg(name As String) As String
        Dim file = Path.Combine(dir, name)
        IO.File.WriteAllBytes(file, TestFiles.Jpeg(400, 300))
        Return file
    End Function

    ''' <summary>Black pixels of an image file within the rectangle (all of it when empty).</summary>
    Friend Shared Function Blacks(file As String, Optional area As Rectangle = Nothing) As Integer
        Using bmp As New Bitmap(file)
            If area.IsEmpty Then area = New Rectangle(Point.Empty, bmp.Size)
            Dim n = 0
            For y = area.Top To area.Bottom - 1
                For x = area.Left To area.Right - 1
                    If bmp.GetPixel(x, y).GetBrightness() < 0.5 Then n += 1
                Next
            Next
            Return n
        End Using
    End Function

    ''' <summary>Pages, images on page 1 and title of a PDF (opened with the password, if any).</summary>
    Private Shared Function PdfOf(file As String, Optional password As String = Nothing) As String
        Using doc = PdfDocument.Open(file, New ParsingOptions With {.Password = password})
            Return doc.NumberOfPages & " page, " & doc.GetPage(1).GetImages().Count() & " image, title " & doc.Information.Title
        End Using
    End Function

    <Fact>
    Sub GpdfIn64BitProcessSaysPDFTransIsMissingAndCloses()
        PDFTrans64Tests.AssertGpdfSaysPDFTransIsMissing(PlugIn)
    End Sub

    ''' <summary>The form's temp folder is one of the test's own, so that no other run shares its temp.tif.</summary>
    <Fact>
    Sub GbinarizePreviewsTheThresholdAndAttachesTheDitheredTif()
        Dim photo = Jpg("photo.jpg"), temp = Path.Combine(dir, "temp") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(temp)
        Dim form As frmBinarize = Nothing, blacksAt0 = -1, blacksAt50 = -1, blacksSensitive = -1, previewFormat As String = Nothing
        UI.Expect(Sub(f)
                      form = CType(f, frmBinarize)
                      GetType(frmBinarize).GetField("aPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, temp)
                      f.BeginInvoke(Sub() form.ButtonX3.PerformClick())
                  End Sub,
                  UI.ChooseFile(photo),
                  Sub(f)
                      form.sldSensitivity.Value = 0
                      form.SLDtHRESHOLD.Value = 0
                      UI.MouseLeave(form.SLDtHRESHOLD)
                      blacksAt0 = Blacks(temp & "temp.tif")
                      form.SLDtHRESHOLD.Value = 50
                      UI.MouseLeave(form.SLDtHRESHOLD)
                      blacksAt50 = Blacks(temp & "temp.tif")
                      form.SLDtHRESHOLD.Value = 0
                      form.sldSensitivity.Value = 90
                      UI.MouseLeave(form.sldSensitivity)
                      blacksSensitive = Blacks(temp & "temp.tif")
                      previewFormat = PDFTransTests.TiffFormatOf(temp & "temp.tif")
                      form.ButtonX2.PerformClick()
                  End Sub)
        Dim transcript = Host.Type(PlugIn, "GBINARIZE")

        ' The preview follows the threshold (nothing is darker than 0, the dark disc is darker than 50)
        ' and the sensitivity (what is darker than its surroundings turns black at any threshold).
        Assert.Equal(0, blacksAt0)
        Assert.True(blacksAt50 > 0)
        Assert.True(blacksSensitive > 0)
        Assert.Equal("1 bit, compression 4", previewFormat)
        ' The TIF beside the JPG is dithered: the mid-grey band at the top is part black, part white.
        Dim tif = Path.Combine(dir, "photo.tif")
        Assert.Equal("1 bit, compression 4", PDFTransTests.TiffFormatOf(tif))
        Dim band = Blacks(tif, New Rectangle(0, 0, 400, 90))
        Assert.InRange(band, 400 * 90 \ 5, 400 * 90 * 4 \ 5)
        Assert.True(form.IsDisposed)
        Host.AssertInOrder(transcript,
                           "Enter new value for FILEDIA <1>: 0",
                           "Enter image file name: """ & tif & """",
                           "Attached image " & tif & ": 400 x 300 pixels.",
                           "Enter new value for FILEDIA <0>: 1")
        Assert.Equal(1, CInt(Host.Variable("FILEDIA")))
    End Sub

    <Fact>
    Sub GbinarizeOfAFileThatIsNoImageSaysSoAndAttachesNothing()
        PDFTrans64Tests.AssertGbinarizeOfNoImageAttachesNothing(PlugIn, dir)
    End Sub

    ''' <summary>The licence form only shows what is stored: "nonreg" by default, else the stored serial.</summary>
    <Fact>
    Sub GpdflicenseShowsTheStoredSerialOrNonregAndContinueTrialCloses()
        Dim shown As New List(Of String)
        Dim readAndContinue = Sub(f As Form)
                                  shown.Add(CType(f, frmLicenseManager).txtSiteID.Text)
                                  UI.Press("Continue Trial")(f)
                              End Sub
        UI.Expect(readAndContinue)
        Host.Type(PlugIn, "GPDFLICENSE")
        SaveSetting("PlantListPro", "1", "SerialNumber", "TEST-SERIAL")
        Try
            UI.Expect(readAndContinue)
            Host.Type(PlugIn, "GPDFLICENSE")
        Finally
            DeleteSetting("PlantListPro", "1", "SerialNumber")
        End Try
        Assert.Equal({"nonreg", "TEST-SERIAL"}, shown)
    End Sub

    <Fact>
    Sub Gtif2pdfWritesTheTifAsAOnePagePdfTitledWithItsName()
        Dim tif = Path.Combine(dir, "plan.tif")
        Using bmp As New Bitmap(New MemoryStream(TestFiles.Jpeg(400, 300)))
            bmp.Save(tif, Imaging.ImageFormat.Tiff)
        End Using
        Dim pdf = Path.Combine(dir, "plan sheet.pdf")
        UI.Expect(UI.ChooseFile(tif), UI.ChooseFile(pdf))
        Host.Type(PlugIn, "GTIF2PDF")
        Assert.Equal("1 page, 1 image, title plan sheet", PdfOf(pdf))
        Assert.Equal(pdf, PDFTrans642013.Module1.PDFOutFile)
    End Sub

    ''' <summary>
    ''' Cancelling the TIF closes the form; cancelling the PDF name leaves it open, with its password
    ''' boxes. There Browse fills the box (Cancel leaves it), and SavetoPDF writes the PDF beside the TIF,
    ''' with the password given.
    ''' </summary>
    <Fact>
    Sub Gtif2pdfCancelClosesAndTheOpenFormBrowsesAndSaves()
        Dim windows = 0
        UI.Expect(Sub(f)
                      windows += 1
                      UI.Press("Cancel")(f)
                  End Sub)
        Host.Type(PlugIn, "GTIF2PDF")
        Assert.Equal(1, windows)

        Dim tif = Path.Combine(dir, "plan.tif")
        Using bmp As New Bitmap(40, 30)
            bmp.Save(tif, Imaging.ImageFormat.Tiff)
        End Using
        Dim boxes As New List(Of String), form As frmSavePDF = Nothing
        UI.Expect(UI.ChooseFile(tif), UI.Press("Cancel"),
                  Sub(f)
                      form = CType(f, frmSavePDF)
                      For Each check In {True, False}
                          form.chkApplyPassword.Checked = check
                          boxes.Add(form.txtPassword.Enabled & "," & form.txtConfirm.Enabled)
                      Next
                      form.chkApplyPassword.Checked = True
                      form.txtPassword.Text = "secret"
                      f.BeginInvoke(Sub() form.ButtonX3.PerformClick())
                  End Sub, UI.Press("Cancel"),
                  Sub(f)
                      boxes.Add(form.txtBoxPDFFile.Text)
                      f.BeginInvoke(Sub() form.ButtonX3.PerformClick())
                  End Sub, UI.ChooseFile(tif),
                  Sub(f)
                      boxes.Add(form.txtBoxPDFFile.Text)
                      form.ButtonX1.PerformClick()
                      boxes.Add(form.Visible)
                  End Sub)
        Host.Type(PlugIn, "GTIF2PDF")
        Assert.Equal({"True,True", "False,False", "", tif, "False"}, boxes)
        Assert.ThrowsAny(Of Exception)(Function() PdfOf(Path.Combine(dir, "plan.pdf")))
        Assert.Equal("1 page, 1 image, title plan", PdfOf(Path.Combine(dir, "plan.pdf"), "secret"))
    End Sub

    ''' <summary>
    ''' A TIF that is no image, and SavetoPDF with an empty box: each says that it could not convert,
    ''' writes no PDF and closes.
    ''' </summary>
    <Fact>
    Sub Gtif2pdfThatCannotConvertSaysSoAndWritesNoPdf()
        Dim notImage = Path.Combine(dir, "notes.tif"), pdf = Path.Combine(dir, "notes.pdf")
        File.WriteAllText(notImage, "not an image")
        Dim messages As New List(Of String)
        Dim readMessage = Sub(f As Form)
                              messages.Add(UI.MessageText(f))
                              UI.Press("OK")(f)
                          End Sub
        UI.Expect(UI.ChooseFile(notImage), UI.ChooseFile(pdf), readMessage)
        Host.Type(PlugIn, "GTIF2PDF")
        Assert.False(File.Exists(pdf))

        UI.Expect(UI.ChooseFile(notImage), UI.Press("Cancel"),
                  Sub(f) f.BeginInvoke(Sub() CType(f, frmSavePDF).ButtonX1.PerformClick()),
                  readMessage)
        Host.Type(PlugIn, "GTIF2PDF")
        Assert.Equal({"Error converting to PDF GenericError", "Error converting to PDF GenericError"}, messages)
    End Sub

    ''' <summary>
    ''' The image attached at the host, here a greyscale one, is saved by GSAVE to the temp TIF, then
    ''' GPDFSILENT writes that TIF as the PDF; FILEDIA is 0 only around GSAVE.
    ''' </summary>
    <Fact>
    Sub GsavepdfSavesTheAttachedImageThenWritesThePdf()
        Dim photo = TestFiles.GreyPng(Path.Combine(dir, "grey.png"), 400, 300)
        Dim pdf = Path.Combine(dir, "drawing sheet.pdf")
        UI.Expect(UI.ChooseFile(pdf))
        Dim transcript = Host.Type(PlugIn, "GATTACH", photo, "GSAVEPDF")
        Dim tif = PDFTrans642013.Module1.TIFOutFile
        Host.AssertInOrder(transcript,
                           "Attached image " & photo & ": 400 x 300 pixels.",
                           "Enter new value for FILEDIA <1>: 0",
                           "Enter file name to save the image to: """ & tif & """",
                           "Saved image " & tif & ".",
                           "Enter new value for FILEDIA <0>: 1",
                           "Command: gpdfsilent")
        Assert.Equal("1 page, 1 image, title drawing sheet", PdfOf(pdf))
        Assert.Equal(1, CInt(Host.Variable("FILEDIA")))
    End Sub

    <Fact>
    Sub GsavepdfCancelSendsNothing()
        UI.Expect(UI.Press("Cancel"))
        Dim transcript = Host.Type(PlugIn, "GSAVEPDF")
        Assert.DoesNotContain("FILEDIA", transcript)
        Assert.DoesNotContain("gsave", transcript)
        Assert.DoesNotContain("gpdfsilent", transcript)
    End Sub

    ''' <summary>
    ''' GPDFSILENT typed alone, with no TIF to convert: it says so, nothing is written and the form closes.
    ''' </summary>
    <Fact>
    Sub GpdfsilentWithAMissingTifSaysSoWritesNothingAndCloses()
        PDFTrans642013.Module1.TIFOutFile = Path.Combine(dir, "missing.tif")
        PDFTrans642013.Module1.PDFOutFile = Path.Combine(dir, "missing.pdf")
        Dim message As String = Nothing
        UI.Expect(Sub(f)
                      message = UI.MessageText(f)
                      UI.Press("OK")(f)
                  End Sub)
        Dim transcript = Host.Type(PlugIn, "GPDFSILENT")
        Assert.Equal("Error converting to PDF GenericError", message)
        Assert.DoesNotContain("failed", transcript)
        Assert.False(File.Exists(PDFTrans642013.Module1.PDFOutFile))
    End Sub
End Class
