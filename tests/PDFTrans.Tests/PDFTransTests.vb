Imports System.Linq
Imports PDFTrans

''' <summary>PDFTrans.exe (004): each job through the forms as Module1 joins them.</summary>
Public Class PDFTransTests
    Private ReadOnly dir As String = TestFiles.NewFolder()

    ''' <summary>
    ''' Module1's fields are shared and outlive one test, so a PDF path or command-line flag set by
    ''' an earlier test is cleared here before the forms read it.
    ''' </summary>
    Public Sub New()
        Module1.blnCommandLine = False
        Module1.PDFInputFile = Nothing
    End Sub

    ''' <summary>
    ''' DoEvents lets the form's load and show handling run before the caller touches its controls.
    ''' </summary>
    Private Function ShowMain() As frmOpenPDF
        Dim f As New frmOpenPDF
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' The dialog step has to be queued before the click, because the click opens a modal file
    ''' dialog and returns only after the UI pump has answered it.
    ''' </summary>
    Private Function PickSource(pdf As String) As frmOpenPDF
        Dim f = ShowMain()
        UI.Expect(UI.ChooseFile(pdf))
        f.btnSource.PerformClick()
        Return f
    End Function

    ''' <summary>
    ''' The colour box is set before Convert is clicked: checked gives a JPG, unchecked a bilevel
    ''' TIF (see the tests at 101 and 114).
    ''' </summary>
    Private Function Convert(pdf As String, Optional color As Boolean = False) As frmOpenPDF
        Dim f = PickSource(pdf)
        f.chkIsColor.Checked = color
        f.btnConvert.PerformClick()
        Return f
    End Function

    ''' <summary>Bits per sample and compression of a TIFF's first page.</summary>
    Friend Shared Function TiffFormatOf(file As String) As String
        Using tif = BitMiracle.LibTiff.Classic.Tiff.Open(file, "r")
            ' Reads the first element of each tag's value, so a one-bit CCITT page compares as the
            ' string "1 bit, compression 4".
            Return tif.GetField(BitMiracle.LibTiff.Classic.TiffTag.BITSPERSAMPLE)(0).ToInt() & " bit, compression " &
                tif.GetField(BitMiracle.LibTiff.Classic.TiffTag.COMPRESSION)(0).ToInt()
        End Using
    End Function

    <Fact>
    Sub StartWithoutArgumentsOpensTheMainWindow()
        ' Console output is captured to check main's start-up message, and the Finally restores
        ' the real writer even when main throws.
        Dim out As New StringWriter, saved = Console.Out
        Dim menus As String = Nothing, resolution As String = Nothing
        Console.SetOut(out)
        Try
            ' main runs the form's message loop and returns only when the form closes, so this
            ' step reads the menu texts and the resolution and then closes the form to let main
            ' return.
            UI.Expect(Sub(f)
                          Dim main = CType(f, frmOpenPDF)
                          menus = String.Join(",", main.MenuStrip1.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
                          resolution = main.cmbResolution2.Text
                          f.Close()
                      End Sub)
            Module1.main(New String() {})
        Finally
            Console.SetOut(saved)
        End Try
        Assert.Contains("PDFTrans! <-no arguments passed->", out.ToString())
        Assert.Equal("Purge Images,Home,About,Exit", menus)
        Assert.Equal("200", resolution)
    End Sub

    <Fact>
    Sub StartWithAPdfKeepsTheWaitCursorUntilTheTimerTicks()
        Dim pdf = TestFiles.Pdf(Path.Combine(dir, "plan.pdf"), 1, True)
        Dim before As Cursor = Nothing, after As Cursor = Nothing
        ' The first look at the cursor comes as soon as the form is visible; the 1500 ms timer
        ' reads it again later, so it has to outlast the form's own timer.
        UI.Expect(Sub(f)
                      before = f.Cursor
                      Dim t As New Timer With {.Interval = 1500}
                      AddHandler t.Tick, Sub(s, e)
                                             ' Stopping at once makes the handler run a single
                                             ' time.
                                             t.Stop()
                                             after = f.Cursor
                                             f.Close()
                                         End Sub
                      t.Start()
                  End Sub)
        Module1.main(New String() {pdf})
        Assert.True(Module1.blnCommandLine)
        Assert.Equal(pdf, Module1.PDFInputFile)
        Assert.Same(Cursors.WaitCursor, before)
        Assert.Same(Cursors.Default, after)
    End Sub

    <Fact>
    Sub SourceFillsTheBoxesAndCancelChangesNothing()
        Dim pdf = TestFiles.Pdf(Path.Combine(dir, "plan.pdf"), 1, False)
        Dim f = PickSource(pdf)
        Assert.Equal(pdf, f.txtBoxPDFFile.Text)
        ' The destination is the source's folder and base name with a .tif extension: dir\plan.pdf
        ' gives dir\plan.tif.
        Assert.Equal(dir & "\plan.tif", f.txtDestFile.Text)
        Assert.True(f.btnConvert.Enabled)
        Assert.True(f.btnBrowseDest.Enabled)

        ' The second source click is cancelled, and both boxes must keep the values from the first
        ' pick.
        UI.Expect(UI.Press("Cancel"))
        f.btnSource.PerformClick()
        Assert.Equal(pdf, f.txtBoxPDFFile.Text)
        Assert.Equal(dir & "\plan.tif", f.txtDestFile.Text)
        f.Close()
    End Sub

    <Fact>
    Sub ConvertRendersEveryPageOfAVectorPdfToABlackAndWhiteTif()
        ' Two pages with no embedded image go to the render engine, so the TIF gets one directory
        ' per page.
        Dim f = Convert(TestFiles.Pdf(Path.Combine(dir, "plan.pdf"), 2, False))
        Dim tif = Path.Combine(dir, "plan.tif")
        Assert.Equal("1 bit, compression 4", TiffFormatOf(tif)) ' CCITT Group 4
        Using t = BitMiracle.LibTiff.Classic.Tiff.Open(tif, "r")
            Assert.Equal(2, t.NumberOfDirectories())
        End Using
        ' 612 by 792 points is 8.5 by 11 inches, and the label shows it as 8 by 11.
        Assert.Equal("Dimensions: 8 by 11 inches", f.lblType.Text)
        Assert.True(f.GdViewer1.Visible)
        f.Close()
    End Sub

    <Fact>
    Sub ConvertWithColourWritesAJpg()
        Dim f = Convert(TestFiles.Pdf(Path.Combine(dir, "plan.pdf"), 1, False), color:=True)
        Using img = Image.FromFile(Path.Combine(dir, "plan.jpg"))
            Assert.Equal(Imaging.ImageFormat.Jpeg, img.RawFormat)
        End Using
        Assert.False(File.Exists(Path.Combine(dir, "plan.tif")))
        f.Close()
    End Sub

    <Fact>
    Sub TheExtractorsComeFirstAndRenderingOnlyWhenTheyLeaveNoFile()
        ' An embedded image is taken by pdf2tif: the render engine, which alone fills the
        ' Dimensions label, does not run, and the destination shows the extracted file.
        Dim f = Convert(TestFiles.Pdf(Path.Combine(dir, "photo.pdf"), 1, True))
        ' photo.pdf embeds a JPEG on page 1, so an extractor produces the TIF.
        Assert.True(File.Exists(Path.Combine(dir, "photo.tif")))
        Assert.Equal("Dimensions:", f.lblType.Text)
        Assert.Equal(dir & "\photo.tif", f.txtDestFile.Text)
        f.Close()
    End Sub

    ''' <summary>A JPG left beside one PDF by an earlier export does not count for the next PDF.</summary>
    <Fact>
    Sub AnEarlierJpgResultDoesNotStandForTheNextConversion()
        Dim first = TestFiles.Pdf(Path.Combine(dir, "old.pdf"), 1, False)
        ' The JPG uses the name an export of old.pdf would give, and Convert then shows it as
        ' old.pdf's result.
        File.WriteAllBytes(Path.Combine(dir, "old_0001.jpg"), TestFiles.Jpeg(40, 30))
        Dim f = Convert(first)
        Assert.Equal(dir & "\old_0001.jpg", f.txtDestFile.Text)

        Dim warning As String = Nothing
        ' The first step answers the source dialog; the second takes any message box raised during
        ' conversion and records its text.
        UI.Expect(UI.ChooseFile(TestFiles.Pdf(Path.Combine(dir, "plan.pdf"), 1, False)),
                  Sub(m)
                      warning = UI.MessageText(m)
                      UI.Press("OK")(m)
                  End Sub)
        f.btnSource.PerformClick()
        f.btnConvert.PerformClick()
        ' The message-box step stays queued when no box appears, and without Reset it would press
        ' OK on a window in the next test.
        UI.Reset()
        Assert.Null(warning)
        Assert.Equal("1 bit, compression 4", TiffFormatOf(Path.Combine(dir, "plan.tif")))
        f.Close()
    End Sub

    <Fact>
    Sub ConvertOfAFileThatIsNoPdfWritesNothing()
        Dim notPdf = Path.Combine(dir, "notes.pdf")
        ' The file has a .pdf name but holds plain text.
        File.WriteAllText(notPdf, "not a PDF")
        Dim f = Convert(notPdf)
        ' Only the input may remain in the folder, and both buttons must be usable again after the
        ' failure.
        Assert.Empty(Directory.GetFiles(dir).Where(Function(p) p <> notPdf))
        Assert.True(f.btnConvert.Enabled)
        Assert.True(f.btnSource.Enabled)
        f.Close()
    End Sub

    <Fact>
    Sub DestinationFolderAndResolutionNameTheOutput()
        Dim f = PickSource(TestFiles.Pdf(Path.Combine(dir, "plan.pdf"), 1, False))
        Dim outDir = TestFiles.NewFolder()
        ' The path is set before the dialog opens, so the step only has to confirm it with OK.
        f.FolderBrowserDialog1.SelectedPath = outDir
        UI.Expect(UI.Press("OK"))
        f.btnBrowseDest.PerformClick()
        ' After the folder pick, the name keeps ".pdf" and gains "-200" from the current
        ' resolution.
        Assert.Equal(outDir & "\plan.pdf-200.tif", f.txtDestFile.Text)

        ' Selecting by item text does not depend on the list's order; the name is rebuilt from the
        ' base name as plan-300.tif.
        f.cmbResolution2.SelectedIndex = f.cmbResolution2.Items.IndexOf("300")
        Assert.Equal(outDir & "\plan-300.tif", f.txtDestFile.Text)

        f.btnConvert.PerformClick()
        Assert.Equal("1 bit, compression 4", TiffFormatOf(Path.Combine(outDir, "plan-300.tif")))
        Assert.False(File.Exists(Path.Combine(dir, "plan.tif")))
        f.Close()
    End Sub

    <Fact>
    Sub AResolutionChangeLeavesAnEmptyDestinationEmpty()
        Dim f = ShowMain()
        ' With no source chosen, changing the resolution must leave the destination empty.
        f.cmbResolution2.SelectedIndex = 0
        Assert.Equal("", f.txtDestFile.Text)
        f.Close()
    End Sub

    <Fact>
    Sub TheExtractOptionHidesTheResolution()
        Dim f = ShowMain()
        f.btnGDExtract.Checked = True
        Assert.False(f.cmbResolution2.Visible)
        f.btnGDRender.Checked = True
        Assert.True(f.cmbResolution2.Visible)
        f.Close()
    End Sub

    <Fact>
    Sub PurgeDeletesOnlyTheTopLevelImagesOfThePrefixAndOnlyOnYes()
        ' The GUID keeps these names apart from real files in the folder; one name carries the
        ' prefix at the start, one carries it after "keep-", and one sits in a subfolder.
        Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim id = Guid.NewGuid().ToString("N")
        Dim temp = Path.Combine(local, "BRIDAVIK-" & id & ".tif")
        Dim other = Path.Combine(local, "keep-bridavik-" & id & ".tif")
        Dim nested = Path.Combine(local, "sub-" & id, "bridavik-" & id & ".tif")
        Directory.CreateDirectory(Path.GetDirectoryName(nested))
        For Each p In {temp, other, nested}
            File.WriteAllText(p, "x")
        Next
        Dim f = ShowMain()
        ' No must leave the file in place; only the Yes that follows deletes it.
        UI.Expect(UI.Press("No"))
        f.PurgeImagesToolStripMenuItem.PerformClick()
        Assert.True(File.Exists(temp))

        UI.Expect(UI.Press("Yes"))
        f.PurgeImagesToolStripMenuItem.PerformClick()
        Assert.False(File.Exists(temp))
        Assert.True(File.Exists(other))
        Assert.True(File.Exists(nested))
        f.Close()
        ' The files that purge keeps are removed here by the test itself.
        File.Delete(other)
        Directory.Delete(Path.GetDirectoryName(nested), True)
    End Sub

    <Fact>
    Sub AboutOpensTheAboutBoxAndExitCloses()
        Dim f = ShowMain()
        Dim shown As String = Nothing
        ' The step records which form opened and closes it with OK.
        UI.Expect(Sub(about)
                      shown = about.GetType().Name
                      UI.Press("OK")(about)
                  End Sub)
        f.AboutToolStripMenuItem.PerformClick()
        Assert.Equal("frmAbout1", shown)

        f.ExitToolStripMenuItem.PerformClick()
        Assert.True(f.IsDisposed)
        ' The first form is already disposed, so a new one is needed to test ButtonX1.
        Dim g = ShowMain()
        g.ButtonX1.PerformClick()
        Assert.True(g.IsDisposed)
    End Sub

    <Fact>
    Sub SaveTifAsksForThePdfNameAndClosesItself()
        ' Showing frmSaveTIF opens its save dialog at once, so the step is queued first; Cancel
        ' must leave PDFOutFile unchanged.
        Module1.PDFOutFile = "unchanged.pdf"
        UI.Expect(UI.Press("Cancel"))
        Dim cancelled As New frmSaveTIF
        cancelled.Show()
        Assert.Equal("unchanged.pdf", Module1.PDFOutFile)

        ' A chosen name is stored in PDFOutFile and in the form's box, and the form then disposes
        ' itself.
        Dim target = Path.Combine(dir, "drawing.pdf")
        UI.Expect(UI.ChooseFile(target))
        Dim f As New frmSaveTIF
        f.Show()
        Assert.Equal(target, Module1.PDFOutFile)
        Assert.Equal(target, f.txtBoxPDFFile.Text)
        Assert.True(f.IsDisposed)
    End Sub
End Class
