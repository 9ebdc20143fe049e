' Converts a chosen PDF into a black-and-white CCITT Group 4 TIFF or, when the colour box is
' checked, a JPEG, and shows the result in a GdPicture viewer. The user picks the source with
' btnSource and can pick a folder with btnBrowseDest and a resolution. These handlers rewrite
' txtDestFile, which each of the three conversion methods called by btnConvert_Click reads to
' choose its output path. Those methods run in turn, share the blnTIFSaved flag, and judge success
' by whether their output file exists. On a command-line start, Load defers to a one-shot timer
' that restores the cursor and prepares the open dialog.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class frmOpenPDF
    Private TIFOutFile As String
    ''' <summary>
    ''' Shared by the conversion methods: each resets it to False at its start and sets it True only
    ''' when its output file is found on disk. FormClosed also reads it.
    ''' </summary>
    Private blnTIFSaved As Boolean = False
    ''' <summary>
    ''' Set only by VeryPDFExtractTif, when the extractor left a JPEG instead of the expected TIFF.
    ''' </summary>
    Private blnJPGSaved As Boolean = False
    ''' <summary>
    ''' Holds the last password typed in answer to the viewer's password request.
    ''' </summary>
    Private mvarPassword As String = ""
    ''' <summary>
    ''' Ansi marshals the .NET strings as single-byte ANSI text for the native library. The Integer
    ''' result is not read by the caller, which checks for the output file instead.
    ''' </summary>
    Private Declare Ansi Function PDFExtractToTIFF Lib "pdf2tif.dll" (ByVal Source As String, ByVal Dest As String, ByVal m_bIsSinglePage As Integer, ByVal ownerpassword As String, ByVal userpassword As String) As Integer
    ''' <summary>
    ''' Options are passed as key and value strings. Numeric flags are therefore sent as text, such
    ''' as "1" or "0".
    ''' </summary>
    Private Declare Ansi Sub PDFExtractToTIFF_SetOptions Lib "pdf2tif.dll" (ByVal ptrKey As String, ByVal ptrValue As String)
    Private Declare Ansi Sub PDFExtractToTIFF_SetLicenseKey Lib "pdf2tif.dll" (ByVal lpCode As String)
    Dim viewerID As Integer
    Dim OutputFilePath As String
    ''' <summary>
    ''' Fallback path that VeryPDFExtractTif checks when the extractor writes a numbered JPEG rather
    ''' than the requested file.
    ''' </summary>
    Dim OutputJPGPath As String

    '****************************************************************************

    Private Sub frmOpenPDF_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If blnTIFSaved = True Then
            Try
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' In command-line mode the wait cursor stays until Timer1_Tick resets it. The timer
            ' lets the form finish loading and painting before that work runs.
            If blnCommandLine = True Then
                Timer1.Enabled = True
                Timer1.Start()

                Me.Cursor = Cursors.WaitCursor


            Else
                OpenFileDialog1.FileName = ""
                OpenFileDialog1.Filter = "PDF Document (*.pdf)|*.pdf;*.tif"
                OpenFileDialog1.Multiselect = False

            End If

        Catch ex As Exception
            MsgBox(Err.Description)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Tries three engines in a fixed order and stops at the first that reports success: the native
    ''' extractor, then GdPicture extraction of page 1, then GdPicture rendering of every page. Each
    ''' engine writes to the destination's folder and name (beside the source PDF when it is empty)
    ''' and counts as successful only when its output file exists afterwards.
    ''' </summary>
    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click
        Try
            btnSource.Enabled = False
            ' Clearing the viewer first means a run in which every engine fails leaves the viewer
            ' empty rather than showing the previous result.
            GdViewer1.Clear()
            Me.Cursor = Cursors.WaitCursor

            GdViewer1.Clear()
            ' The engines are nested so that each later engine runs only when the one before it
            ' returned False. The result of the last engine is not used further.
            If VeryPDFExtractTif(txtBoxPDFFile.Text, Me.chkIsColor.Checked) = False Then ' VeryPDF extract

                If GDPicExtractTIF(txtBoxPDFFile.Text, Me.chkIsColor.Checked) = False Then ' GdPicture PDFExtract

                    If GDPicRenderTIF(txtBoxPDFFile.Text, Me.chkIsColor.Checked) = True Then ' GdPicture Render
                    End If

                End If
            End If

            Me.Cursor = Cursors.Default
            ' The input path is taken from the open dialog's last selection, not from the text box
            ' the engines read.
            PDFInputFile = OpenFileDialog1.FileName
            btnSource.Enabled = True
            btnConvert.Enabled = True
        Catch ex As Exception
            ' The suggestion to lower the resolution is shown for any exception that escapes the
            ' engines.
            MsgBox(Err.Description & " Please restart PDFTrans or reduce the resolution")
            btnConvert.Enabled = True
            btnSource.Enabled = True
        Finally
        End Try
    End Sub
    Private Function GDPicRenderTIF(ByVal inPDF As String, ByVal isColor As Boolean) As Boolean
        Dim PDFFile As String = Me.txtBoxPDFFile.Text
        Dim tempDir As String = System.IO.Path.GetTempPath
        Dim tempName As String = System.Guid.NewGuid.ToString()
        Dim tempFile As String
        Dim blnExists As Boolean = False
        Dim myPDF As GdPicture.GdPicturePDF = New GdPicture.GdPicturePDF
        Dim myGP As GdPicture.GdPictureImaging = New GdPicture.GdPictureImaging
        Dim myCount As Integer
        Dim MyStatus As GdPicture.GdPictureStatus
        Dim LastStatus As GdPicture.GdPictureStatus
        Dim MyID, SaveID, OldID As Integer
        Dim mCompression As GdPicture.TiffCompression
        Dim i As Integer
        Dim lngResolution As Integer
        Dim outFile As String
        Dim w, h As Integer

        Try
            If Me.chkIsColor.Checked = True Then 'color, so no convert
                ' Without a destination, output goes beside the source with the same base name:
                ' C:\Docs\report.pdf gives C:\Docs\report.jpg in colour mode or C:\Docs\report.tif
                ' otherwise. The path comes from txtBoxPDFFile rather than inPDF; callers pass that
                ' same text.
                outFile = IO.Path.GetDirectoryName(PDFFile) & "\" & Path.GetFileNameWithoutExtension(PDFFile) & ".jpg"
            Else
                outFile = IO.Path.GetDirectoryName(PDFFile) & "\" & Path.GetFileNameWithoutExtension(PDFFile) & ".tif"
            End If
            ' ChangeExtension keeps the destination's folder and name but forces the mode's
            ' extension. For example, a destination of D:\Out\scan.tif in colour mode becomes
            ' D:\Out\scan.jpg.
            If Me.txtDestFile.Text <> "" Then outFile = Path.ChangeExtension(Me.txtDestFile.Text, Path.GetExtension(outFile))
            myCount = 0 ' 0 based page index
            SaveID = 0

            blnTIFSaved = False
            ' Licences are set before LoadFromFile and before any imaging call on these instances.
            myGP.SetLicenseNumberUpgrade("GDPICTURE-IMAGING-LICENSE", "GDPICTURE-UPGRADE-LICENSE")
            myPDF.SetLicenseNumber("GDPICTURE-PDF-LICENSE")
            If myPDF.LoadFromFile(inPDF, False) = GdPicture.GdPictureStatus.OK Then
                For i = 1 To myPDF.GetPageCount
                    ' MyStatus starts at the enum's default. After each page it holds the result
                    ' of the last save or add, so once a save or add fails, the remaining pages
                    ' are skipped.
                    If MyStatus = GdPicture.GdPictureStatus.OK Then
                        myPDF.SelectPage(i)
                        ' A resolution that is not numeric makes Convert.ToInt32 throw. The catch
                        ' below then shows the message and the function returns False.
                        lngResolution = Convert.ToInt32(cmbResolution2.Text)
                        ' Pages are selected by 1-based number. Since i starts at 1, the second
                        ' argument is True for every page.
                        MyID = myPDF.RenderPageToGdPictureImage(lngResolution, i <> 0)
                        LastStatus = myGP.GetStat
                        ' A zero image ID means rendering failed. Exit Function then returns the
                        ' default False after the document and images are released.
                        If MyID = 0 Then
                            myPDF.CloseDocument()
                            myGP.ClearGdPicture()
                            Exit Function
                        Else
                            ' w and h are Integer, so the library's inch values are converted to
                            ' whole numbers before they are shown in lblType.
                            w = myGP.GetWidthInches(MyID)
                            h = myGP.GetHeightInches(MyID)

                            lblType.Text = "Dimensions: " & w.ToString & " by " & h.ToString & " inches"
                            If isColor = True Then 'color, so no convert
                                MyStatus = myGP.SaveAsJPEG(MyID, outFile)
                                myGP.TiffCloseMultiPageFile(MyID)
                                myGP.ReleaseGdPictureImage(MyID)
                            Else
                                myGP.SetContrast(MyID, 255)
                                ' CCITT Group 4 encodes only 1-bit images, so the page is pushed
                                ' to full contrast and thresholded to black and white before the
                                ' multi-page TIFF save below, which keeps the page until it is added.
                                myGP.ConvertTo1BppAT(MyID, 255)
                                mCompression = GdPicture.TiffCompression.TiffCompressionCCITT4
                            End If

                            ' The first page creates the multi-page file and its image ID becomes
                            ' the handle that later pages are appended to. Each later page is
                            ' released once added, and the handle is closed after the loop.
                            If i = 1 Then
                                SaveID = MyID
                                MyStatus = myGP.TiffSaveAsMultiPageFile(SaveID, outFile, mCompression)
                            Else

                                MyStatus = myGP.TiffAddToMultiPageFile(SaveID, MyID)
                                myGP.ReleaseGdPictureImage(MyID)
                            End If
                        End If
                    End If


                Next i
                myPDF.CloseDocument()
                myGP.TiffCloseMultiPageFile(SaveID)
                myGP.ClearGdPicture()
            Else
                myGP.ClearGdPicture()
                Return False
            End If

            ' Success is judged only by the output file's presence, not by the statuses gathered
            ' in the loop.
            If File.Exists(outFile) = True Then
                blnTIFSaved = True
            Else
                blnTIFSaved = False

            End If
            If blnTIFSaved = True Then
                Me.GdViewer1.DisplayFromFile(outFile)
            End If

            Return blnTIFSaved
        Catch ex As Exception
            ' After the message, the function ends without a Return, so the caller receives False.
            MsgBox(Err.Description)
        End Try

    End Function
    ''' <summary>
    ''' Any exception returns False, so btnConvert_Click moves on to the next engine. On success,
    ''' txtDestFile shows the file that was found and the viewer displays it.
    ''' </summary>
    Private Function VeryPDFExtractTif(ByVal inPDF As String, ByVal iscolor As Boolean) As Boolean
        Try
            Dim PDFFile As String = Me.txtBoxPDFFile.Text
            Dim tempDir As String = System.IO.Path.GetTempPath
            Dim tempName As String = System.Guid.NewGuid.ToString()
            Dim tempFile As String
            Dim dtTime As DateTime = Now
            Dim blnExists As Boolean = False
            Dim sMonth, sDay As String

            Dim myPDF As GdPicture.GdPicturePDF = New GdPicture.GdPicturePDF
            Dim myGP As GdPicture.GdPictureImaging = New GdPicture.GdPictureImaging
            Dim st, stTime As String
            Dim myCount As Integer
            Dim MyStatus As GdPicture.GdPictureStatus
            Dim MyID, SaveID, OldID As Integer
            Dim mCompression As GdPicture.TiffCompression
            Dim lngResolution As Integer
            Dim outFile As String
            Dim blackPixels As Double
            Dim sm As String
            Dim whitePixels As Double
            ' Month and day are padded to two digits, so 3 becomes "03" and st reads year-MM-DD.
            ' stTime is 24-hour time down to milliseconds.
            If Month(dtTime) < 10 Then
                sMonth = "0" & Month(dtTime)
            Else
                sMonth = Month(dtTime)
            End If
            If DateAndTime.Day(dtTime) < 10 Then
                sDay = "0" & DateAndTime.Day(dtTime)
            Else
                sDay = DateAndTime.Day(dtTime)
            End If
            st = Year(dtTime) & "-" & sMonth & "-" & sDay
            stTime = Format(Now, "HHmmssfff")
            If Me.chkIsColor.Checked = True Then 'color, so no convert
                outFile = IO.Path.GetDirectoryName(PDFFile) & "\" & Path.GetFileNameWithoutExtension(PDFFile) & ".jpg"
            Else
                outFile = IO.Path.GetDirectoryName(PDFFile) & "\" & Path.GetFileNameWithoutExtension(PDFFile) & ".tif"
            End If
            If Me.txtDestFile.Text <> "" Then outFile = Path.ChangeExtension(Me.txtDestFile.Text, Path.GetExtension(outFile))

            ' The JPEG fallback always sits beside the source, whatever txtDestFile holds. For
            ' example, C:\Docs\report.pdf gives C:\Docs\report_0001.jpg.
            OutputJPGPath = IO.Path.GetDirectoryName(PDFFile) & "\" & Path.GetFileNameWithoutExtension(PDFFile) & "_0001.jpg"
            myCount = 0 ' 0 based page index
            SaveID = 0

            blnTIFSaved = False
            blnJPGSaved = False

            ' The key and options are set before each extraction call on the native library.
            PDFExtractToTIFF_SetLicenseKey("VERYPDF-LICENSE-KEY")
            PDFExtractToTIFF_SetOptions("AutoInvertBWImage", "1")
            PDFExtractToTIFF_SetOptions("AutoMergeStrips", "1")
            PDFExtractToTIFF_SetOptions("RemoveThumbnail", "1")
            PDFExtractToTIFF_SetOptions("ExportJPG", "0")
            PDFExtractToTIFF_SetOptions("AutoMergeStrips", "1")
            PDFExtractToTIFF_SetOptions("AutoInvertBWImage", "1")
            ' The third argument 1 is passed as the single-page flag. The owner and user passwords
            ' are empty, and the return code is ignored in favour of the file check below.
            PDFExtractToTIFF(inPDF, outFile, 1, "", "")

            If File.Exists(outFile) = True Then
                blnTIFSaved = True
                ' Writing the found path back to txtDestFile makes it the base for the next
                ' conversion's output path.
                Me.txtDestFile.Text = outFile
            Else
                If File.Exists(OutputJPGPath) = True Then
                    blnJPGSaved = True
                    Me.txtDestFile.Text = OutputJPGPath
                Else
                    blnTIFSaved = False
                End If

            End If

            If blnTIFSaved = True Or blnJPGSaved = True Then

                GdViewer1.SetLicenseNumberUpgrade("GDPICTURE-IMAGING-LICENSE", "GDPICTURE-UPGRADE-LICENSE")
                myGP.SetLicenseNumberUpgrade("GDPICTURE-IMAGING-LICENSE", "GDPICTURE-UPGRADE-LICENSE")
                ' When both files exist, the TIFF is the one displayed.
                If blnTIFSaved = True Then
                    MyID = myGP.CreateGdPictureImageFromFile(outFile)

                ElseIf blnJPGSaved = True Then
                    MyID = myGP.CreateGdPictureImageFromFile(OutputJPGPath)

                End If

                ' When black pixels outnumber white, the in-memory image is inverted before
                ' display. Nothing is saved back, so the file on disk keeps its original colours.
                blackPixels = myGP.CountColor(MyID, Color.Black)
                whitePixels = myGP.CountColor(MyID, Color.White)

                If blackPixels > whitePixels Then
                    myGP.FxNegative(MyID)
                End If

                GdViewer1.SilentMode = True
                ' The display status is checked here so a display failure only warns; the
                ' conversion still counts as successful.
                MyStatus = GdViewer1.DisplayFromGdPictureImage(MyID)
                If MyStatus <> GdPicture.GdPictureStatus.OK Then
                    MsgBox("Warning, this file cannot be displayed, but may have converted" & vbCrLf & "Please try a lower resolution")
                End If

                GdViewer1.ZoomMode = GdPicture.ViewerZoomMode.ZoomModeWidthViewer
                Me.GdViewer1.Visible = True
            Else
                blnTIFSaved = False

            End If


            ' True when either the requested file or the numbered JPEG fallback was found.
            Return blnTIFSaved Or blnJPGSaved
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Converts only page 1 of the PDF, whatever the page count. An exception or a zero image ID
    ''' returns False, which lets btnConvert_Click fall through to rendering.
    ''' </summary>
    Private Function GDPicExtractTIF(ByVal inPDF As String, ByVal isColor As Boolean) As Boolean
        Try
            Dim PDFFile As String = Me.txtBoxPDFFile.Text
            Dim tempDir As String = System.IO.Path.GetTempPath
            Dim tempName As String = System.Guid.NewGuid.ToString()
            Dim tempFile As String
            Dim dtTime As DateTime = Now
            Dim blnExists As Boolean = False
            Dim sMonth, sDay As String

            Dim myPDF As GdPicture.GdPicturePDF = New GdPicture.GdPicturePDF
            Dim myGP As GdPicture.GdPictureImaging = New GdPicture.GdPictureImaging
            Dim st, stTime As String
            Dim myCount As Integer
            Dim MyStatus As GdPicture.GdPictureStatus
            Dim MyID, SaveID, OldID As Integer
            Dim mCompression As GdPicture.TiffCompression
            Dim lngResolution As Integer
            Dim outFile As String
            Dim w, h As Integer
            If Month(dtTime) < 10 Then
                sMonth = "0" & Month(dtTime)
            Else
                sMonth = Month(dtTime)
            End If
            If DateAndTime.Day(dtTime) < 10 Then
                sDay = "0" & DateAndTime.Day(dtTime)
            Else
                sDay = DateAndTime.Day(dtTime)
            End If
            st = Year(dtTime) & "-" & sMonth & "-" & sDay
            stTime = Format(Now, "HHmmssfff")
            If Me.chkIsColor.Checked = True Then 'color, so no convert
                outFile = IO.Path.GetDirectoryName(PDFFile) & "\" & Path.GetFileNameWithoutExtension(PDFFile) & ".jpg"
            Else
                outFile = IO.Path.GetDirectoryName(PDFFile) & "\" & Path.GetFileNameWithoutExtension(PDFFile) & ".tif"
            End If
            If Me.txtDestFile.Text <> "" Then outFile = Path.ChangeExtension(Me.txtDestFile.Text, Path.GetExtension(outFile))
            myCount = 0 ' 0 based page index
            SaveID = 0

            blnTIFSaved = False
            myGP.SetLicenseNumberUpgrade("GDPICTURE-IMAGING-LICENSE", "GDPICTURE-UPGRADE-LICENSE")
            myPDF.SetLicenseNumber("GDPICTURE-PDF-LICENSE")


            If myPDF.LoadFromFile(inPDF, False) = GdPicture.GdPictureStatus.OK Then
                ' Only page 1 is selected, and the image with index 1 is taken from it. The
                ' document is closed right after.
                myPDF.SelectPage(1)
                MyID = myPDF.ExtractPageImage(1)
                myPDF.CloseDocument()


                If MyID = 0 Then

                    myGP.ClearGdPicture()
                    ' Exit Function returns the default False, so btnConvert_Click moves on to
                    ' rendering.
                    Exit Function
                Else

                    ' The resolution is parsed even though extraction does not use it. Non-numeric
                    ' text throws, returns False, and the render step then throws on the same text
                    ' and shows its message.
                    lngResolution = Convert.ToInt32(cmbResolution2.Text)
                    w = myGP.GetWidthInches(MyID)
                    h = myGP.GetHeightInches(MyID)
                    lblType.Text = "Dimensions: " & w.ToString & " by " & h.ToString & " inches"


                    If isColor = True Then 'color, so no convert
                        MyStatus = myGP.SaveAsJPEG(MyID, outFile)
                        myGP.TiffCloseMultiPageFile(MyID)
                        myGP.ReleaseGdPictureImage(MyID)

                    Else
                        myGP.SetContrast(MyID, 255)
                        myGP.ConvertTo1BppAT(MyID, 255)
                        ' A single page is written through the multi-page TIFF calls and closed
                        ' right away, giving a one-page G4 file.
                        MyStatus = myGP.TiffSaveAsMultiPageFile(MyID, outFile, GdPicture.TiffCompression.TiffCompressionCCITT4)
                        myGP.TiffCloseMultiPageFile(MyID)
                        myGP.ReleaseGdPictureImage(MyID)


                    End If


                End If
            End If

            ' The viewer shows the saved file from disk rather than the in-memory image, which was
            ' already released.
            If File.Exists(outFile) = True Then
                blnTIFSaved = True
                GdViewer1.SetLicenseNumberUpgrade("GDPICTURE-IMAGING-LICENSE", "GDPICTURE-UPGRADE-LICENSE")
                GdViewer1.SilentMode = True
                MyStatus = GdViewer1.DisplayFromFile(outFile)
                If MyStatus <> GdPicture.GdPictureStatus.OK Then
                    MsgBox("Warning, this file cannot be displayed, but may have converted" & vbCrLf & "Please try a lower resolution")
                End If


                GdViewer1.ZoomMode = GdPicture.ViewerZoomMode.ZoomModeWidthViewer
                Me.GdViewer1.Visible = True
            Else
                blnTIFSaved = False

            End If
            myGP.TiffCloseMultiPageFile(SaveID)
            myGP.ReleaseGdPictureImage(SaveID)
            myGP.ClearGdPicture()
            Return blnTIFSaved
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Drives a late-bound COM converter created by ProgID. It writes a G4 TIFF into the PDF's
    ''' folder at the combo box's resolution, for both horizontal and vertical directions.
    ''' </summary>
    Private Function neeviaConvertPDFtoTIF(ByVal inPDF As String, ByVal iscolor As Boolean) As Boolean
        Dim n
        Dim outPath As String

        n = CreateObject("Neevia.docConverter")
        outPath = IO.Path.GetDirectoryName(inPDF)
        n.setParameter("DocumentOutputFormat", "TIFF")
        n.setParameter("DocumentOutputFolder", outPath)

        n.setParameter("TiffType", "tiffg4")
        n.setParameter("ImgResV", cmbResolution2.Text)
        n.setParameter("ImgResH", cmbResolution2.Text)
        Dim Result As Integer
        Result = n.submitFile(inPDF, "")
        ' A nonzero result from submitFile means the job was not queued, so no status polling
        ' happens.
        If Result <> 0 Then
            MsgBox(" *** SubmitFile error **** ")
        Else
            Result = 2
            ' Status 2 means the job is still running. Each poll pumps UI messages with DoEvents
            ' and then waits 1000 ms through the object's own sleep. A final status of 0 means
            ' success.
            While Result = 2
                Result = n.checkStatus(inPDF, "")
                System.Windows.Forms.Application.DoEvents()
                n.doSleep(1000)

            End While
            If Result = 0 Then
                MsgBox(" Converted successfully")
            Else
                MsgBox(" Error converting")
            End If
        End If
    End Function
    Private Function CetePicExtractTIF(ByVal inPDF As String, ByVal isColor As Boolean) As Boolean

    End Function
    ''' <summary>
    ''' Runs only the GdPicture page-image extraction, with a wait cursor that is restored on both
    ''' success and error.
    ''' </summary>
    Private Sub OpenFile()
        Try
            Dim originalFile As String = Me.txtBoxPDFFile.Text
            Me.Cursor = Cursors.WaitCursor

            If GDPicExtractTIF(originalFile, Me.chkIsColor.Checked) = True Then

            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            MsgBox(Err.Description)
            Me.Cursor = Cursors.Default
        Finally
        End Try
    End Sub

    Private Sub ButtonX2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        OpenFile()
    End Sub
    ''' <summary>
    ''' Same wrapper shape as OpenFile, around CetePicExtractTIF.
    ''' </summary>
    Private Sub OpenCeteFile()
        Try
            Dim originalFile As String = Me.txtBoxPDFFile.Text
            Me.Cursor = Cursors.WaitCursor

            If CetePicExtractTIF(originalFile, Me.chkIsColor.Checked) = True Then

            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            MsgBox(Err.Description)
            Me.Cursor = Cursors.Default
        Finally
        End Try
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Process.Start with a web address opens it in the default browser.
        Process.Start("http://www.zenrifensystems.com/")
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Process.Start("http://www.bridavik.com/")
    End Sub

    ''' <summary>
    ''' The answer is kept in mvarPassword and handed back through the ByRef argument. A cancelled
    ''' InputBox returns an empty string.
    ''' </summary>
    Private Sub GdViewer1_PdfPasswordRequest(ByRef PassWord As String)
        mvarPassword = InputBox("PDF Password: ", "PDF Password Request")
        PassWord = mvarPassword
    End Sub

    Private Sub ButtonX1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub chkIsColor_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIsColor.CheckedChanged

    End Sub

    Private Sub HomeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HomeToolStripMenuItem.Click
        Process.Start("http://www.bridavik.com/")
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim dlgAbout As New frmAbout1
        dlgAbout.ShowDialog()

    End Sub

    Private Sub PurgeImagesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PurgeImagesToolStripMenuItem.Click
        Dim folderpath As String
        Dim folderspec As String

        ' Only the top level of the local application data folder is searched, and nothing is
        ' deleted unless the user answers Yes.
        folderpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)


        ' set the folder and file specification.
        folderspec = folderpath
        ' look in the folder
        Dim MsgResult As MsgBoxResult
        MsgResult = MsgBox("OK to delete temporary TIF Images?", MsgBoxStyle.YesNo)
        If MsgResult = MsgBoxResult.Yes Then
            For Each foundfile As String In My.Computer.FileSystem.GetFiles(folderspec)
                Dim myString As String
                myString = LCase(foundfile)
                ' GetFiles searches only the top level of LocalApplicationData. The leading
                ' directory separator makes the fixed prefix match only at the start of a file name, and
                ' lowering the path makes the match case-insensitive.
                If InStr(myString, Path.DirectorySeparatorChar & "bridavik-") > 0 Then 'it's a temp file, so delete

                    ' A file that cannot be deleted, such as one still open, is left in place
                    ' and the purge goes on with the rest.
                    Try
                        System.IO.File.Delete(foundfile)
                    Catch ex As IOException
                    End Try

                End If
            Next

        End If

    End Sub

    Private Sub chkColor2BW_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub ButtonX1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' ButtonX1 closes the form, which raises FormClosed.
    ''' </summary>
    Private Sub ButtonX1_Click_2(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX1.Click
        Me.Close()

    End Sub

    Private Sub btnSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSource.Click
        Dim MsgResult As MsgBoxResult
        Try
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.Filter = "PDF Document (*.pdf)|*.pdf"
            OpenFileDialog1.Multiselect = False
            MsgResult = OpenFileDialog1.ShowDialog()
            ' ShowDialog returns a DialogResult. Its Cancel has the same numeric value as
            ' MsgBoxResult.Cancel, so this comparison detects a cancelled dialog.
            If MsgResult = MsgBoxResult.Cancel Then
                Exit Sub
            End If
            btnBrowseDest.Enabled = True
            ' Destination browsing and conversion stay disabled until a source has been chosen.
            btnConvert.Enabled = True
            Me.txtBoxPDFFile.Text = OpenFileDialog1.FileName
            ' The default destination always ends in .tif. For example, C:\Docs\report.pdf gives
            ' C:\Docs\report.tif. In colour mode the conversion methods change the extension to
            ' .jpg.
            Me.txtDestFile.Text = IO.Path.GetDirectoryName(Me.txtBoxPDFFile.Text) & "\" & Path.GetFileNameWithoutExtension(Me.txtBoxPDFFile.Text) & ".tif"

        Catch ex As Exception
            MsgBox("Warning, problem with opening this file")

        End Try
    End Sub

    Private Sub btnBrowseDest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseDest.Click
        Dim MsgResult As MsgBoxResult
        Dim sFolder As String

        MsgResult = FolderBrowserDialog1.ShowDialog()
        If MsgResult = MsgBoxResult.Cancel Then
            Exit Sub
        End If
        sFolder = FolderBrowserDialog1.SelectedPath
        If chkIsColor.Checked = True Then
            ' GetFileName keeps the .pdf extension, so D:\Out, report.pdf and resolution 300 give
            ' D:\Out\report.pdf-300.tif (or .jpg in colour mode). The conversion methods then keep
            ' that final extension.
            Me.txtDestFile.Text = sFolder & "\" & System.IO.Path.GetFileName(Me.txtBoxPDFFile.Text) & "-" & cmbResolution2.Text & ".jpg"

        Else
            Me.txtDestFile.Text = sFolder & "\" & System.IO.Path.GetFileName(Me.txtBoxPDFFile.Text) & "-" & cmbResolution2.Text & ".tif"
        End If
    End Sub

    Private Sub cmbResolution2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbResolution2.SelectedIndexChanged
        ' With no destination yet there is nothing to rename, so the resolution change is not
        ' reflected until one exists.
        If Me.txtDestFile.Text = "" Then
            Exit Sub
        End If
        If chkIsColor.Checked = True Then
            ' Unlike the folder browser, this drops the .pdf extension. For example, report.pdf at
            ' 600 in D:\Out gives D:\Out\report-600.jpg.
            Me.txtDestFile.Text = System.IO.Path.GetDirectoryName(Me.txtDestFile.Text) & "\" & System.IO.Path.GetFileNameWithoutExtension(Me.txtBoxPDFFile.Text) & "-" & cmbResolution2.Text & ".jpg"

        Else
            Me.txtDestFile.Text = System.IO.Path.GetDirectoryName(Me.txtDestFile.Text) & "\" & System.IO.Path.GetFileNameWithoutExtension(Me.txtBoxPDFFile.Text) & "-" & cmbResolution2.Text & ".tif"
        End If
    End Sub

    Private Sub btnCete_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCete.CheckedChanged

    End Sub

    Private Sub btnGDExtract_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGDExtract.CheckedChanged
        ' The resolution combo box is hidden while the GdPicture extraction option is checked.
        Me.cmbResolution2.Visible = Not Me.btnGDExtract.Checked

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping first makes the timer fire once. DoEvents then lets pending paint and input
        ' messages run before the dialog is prepared and the wait cursor set in Load is reset.
        Timer1.Stop()
        Timer1.Enabled = False
        System.Windows.Forms.Application.DoEvents()


        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "PDF Document (*.pdf)|*.pdf;*.tif"
        OpenFileDialog1.Multiselect = False
        Me.Cursor = Cursors.Default
    End Sub


End Class
