Imports System.Reflection
Imports PDFTrans64

''' <summary>PDFTrans64.dll (001) in the host: each command typed at its command line.</summary>
Public Class PDFTrans64Tests
    Private Const PlugIn As String = "PDFTrans64.dll"
    Private ReadOnly dir As String = TestFiles.NewFolder()

    ''' <summary>The size of the image the viewer shows (the viewer keeps it in a private field).</summary>
    Private Shared Function Shown(viewer As Control) As Size
        Dim img = CType(viewer.GetType().GetField("mImage", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(viewer), Image)
        Return If(img Is Nothing, Size.Empty, img.Size)
    End Function

    <Fact>
    Sub GpdfIn64BitProcessSaysPDFTransIsMissingAndCloses()
        AssertGpdfSaysPDFTransIsMissing(PlugIn)
    End Sub

    ''' <summary>GPDF of either plug-in in this 64-bit process: the message, then nothing sent to the host.</summary>
    Friend Shared Sub AssertGpdfSaysPDFTransIsMissing(plugIn As String)
        Dim message As String = Nothing
        UI.Expect(Sub(f)
                      message = UI.MessageText(f)
                      UI.Press("OK")(f)
                  End Sub)
        Dim transcript = Host.Type(plugIn, "GPDF")
        Assert.Equal("PDFTrans was not found in your common files installation folder", message)
        Assert.DoesNotContain("failed", transcript)
        Assert.DoesNotContain("FILEDIA", transcript)
    End Sub

    ''' <summary>
    ''' The JPG and the form's temp folder both lie in folders whose paths hold a space (a Windows
    ''' temp folder under "Documents and Settings"): the quoted path of the TIF reaches GATTACH whole.
    ''' </summary>
    <Fact>
    Sub GbinarizeWritesTheTifBesideTheJpgAndAttachesIt()
        Dim scans = Path.Combine(dir, "my scans"), temp = Path.Combine(dir, "my temp") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(scans)
        Directory.CreateDirectory(temp)
        Dim jpg = Path.Combine(scans, "plan.jpg")
        File.WriteAllBytes(jpg, TestFiles.Jpeg(400, 300))
        Dim form As frmBinarize = Nothing, browsed As Size, afterLeave As Size, blacksAt50 = -1
        UI.Expect(Sub(f)
                      form = CType(f, frmBinarize)
                      GetType(frmBinarize).GetField("aPath", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, temp)
                      f.BeginInvoke(Sub() form.ButtonX3.PerformClick())
                  End Sub,
                  UI.ChooseFile(jpg),
                  Sub(f)
                      browsed = Shown(form.GdViewer1)
                      form.sldSensitivity.Value = 0
                      form.SLDtHRESHOLD.Value = 50
                      UI.MouseLeave(form.sldSensitivity)
                      afterLeave = Shown(form.GdViewer1)
                      blacksAt50 = PDFTrans642013Tests.Blacks(temp & "temp.tif")
                      form.ButtonX2.PerformClick()
                  End Sub)
        Dim transcript = Host.Type(PlugIn, "GBINARIZE")

        Assert.Equal(New Size(400, 300), browsed)
        ' The preview is the JPG at the threshold: only the dark disc turns black.
        Assert.Equal(New Size(400, 300), afterLeave)
        Assert.InRange(blacksAt50, 1, 400 * 300 \ 5)
        Assert.Equal("1 bit, compression 4", PDFTransTests.TiffFormatOf(temp & "temp.tif"))
        Assert.Equal("1 bit, compression 4", PDFTransTests.TiffFormatOf(Path.Combine(scans, "plan.tif")))
        Assert.True(form.IsDisposed)
        Dim tif = Path.Combine(scans, "plan.tif")
        Host.AssertInOrder(transcript,
                           "Enter new value for FILEDIA <1>: 0",
                           "Enter image file name: """ & tif & """",
                           "Attached image " & tif & ": 400 x 300 pixels.",
                           "Enter new value for FILEDIA <0>: 1")
        Assert.Equal(1, CInt(Host.Variable("FILEDIA")))
    End Sub

    <Fact>
    Sub GbinarizeOfAFileThatIsNoImageSaysSoAndAttachesNothing()
        AssertGbinarizeOfNoImageAttachesNothing(PlugIn, dir)
    End Sub

    ''' <summary>Binarize of a JPG that cannot be read, in either plug-in: the error, then nothing sent to the host.</summary>
    Friend Shared Sub AssertGbinarizeOfNoImageAttachesNothing(plugIn As String, dir As String)
        Dim notes = Path.Combine(dir, "notes.jpg")
        File.WriteAllText(notes, "not an image")
        Dim message As String = Nothing
        UI.Expect(Sub(f)
                      f.Controls.Find("txtBoxPDFFile", True)(0).Text = notes
                      f.BeginInvoke(Sub() CType(f.Controls.Find("ButtonX2", True)(0), Button).PerformClick())
                  End Sub,
                  Sub(f)
                      message = UI.MessageText(f)
                      UI.Press("OK")(f)
                  End Sub)
        Dim transcript = Host.Type(plugIn, "GBINARIZE")
        Assert.Equal("Error: GenericError", message)
        Assert.DoesNotContain("FILEDIA", transcript)
        Assert.False(File.Exists(Path.Combine(dir, "notes.tif")))
    End Sub
End Class
