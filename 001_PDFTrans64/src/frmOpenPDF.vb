' Converts a chosen PDF into a TIFF in the temp folder and shows it in the viewer. When the form
' closes in a 32-bit AutoCAD process with an image saved, it queues commands that attach that TIFF
' to the drawing; a 64-bit process instead starts an external converter executable and closes. On
' load, three converters run in turn, each only if the one before returned False: the pdf2tif.dll
' extractor, GdPicture extraction of page 1's embedded image, then GdPicture page rendering. Each
' converter sets TIFOutFile and clears blnTIFSaved before working, and sets the flag only once its
' output file exists. The close handler reads both values, and each button keeps or clears them.
Imports System.Drawing.Color
Imports GdPicture
Imports System.Security.Principal
Imports System.IO
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports Microsoft.Win32
Imports Autodesk
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Geometry
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports System.Runtime.InteropServices

Public Class frmOpenPDF
    ''' <summary>
    ''' Path of the TIFF the latest conversion attempt named. Each converter sets it before it knows
    ''' whether it will succeed, so the close handler relies on blnTIFSaved, not on this path, to
    ''' decide whether to attach.
    ''' </summary>
    Private TIFOutFile As String
    Private mvarPassword As String = ""
    Private viewerID As Integer
    ''' <summary>
    ''' Set True only by btnPreview_Click, after it has displayed an existing output file.
    ''' btnOpen_Click then closes without reconverting, and Form1_Load skips conversion once and
    ''' resets it to False.
    ''' </summary>
    Private blnPreview As Boolean = False
    Private OutputFilePath As String

    ''' <summary>
    ''' A Declare without Ansi or Unicode marshals these strings as ANSI. VeryPDFExtractTif ignores
    ''' the integer result and judges success by whether the output file exists.
    ''' </summary>
    Private Declare Function PDFExtractToTIFF Lib "pdf2tif.dll" (ByVal Source As String, ByVal Dest As String, ByVal m_bIsSinglePage As Integer, ByVal ownerpassword As String, ByVal userpassword As String) As Integer
    ''' <summary>
    ''' Sets one named option as a name/value string pair. VeryPDFExtractTif sets its key and
    ''' options again before every extraction call.
    ''' </summary>
    Private Declare Sub PDFExtractToTIFF_SetOptions Lib "pdf2tif.dll" (ByVal ptrKey As String, ByVal ptrValue As String)
    Private Declare Sub PDFExtractToTIFF_SetLicenseKey Lib "pdf2tif.dll" (ByVal lpCode As String)

    Private Sub frmOpenPDF_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Attaches only in a 32-bit process, where this form did the conversion itself, and only
        ' when the last conversion saved a file.
        If IntPtr.Size <> 8 Then
            If blnTIFSaved Then
                Try
                    ' Quoting keeps a temp path that contains spaces together as a single
                    ' command-line argument.
                    Dim filein As String = Chr(34) & TIFOutFile & Chr(34)

                    ' The strings are queued and run in order after this handler returns. FILEDIA
                    ' 0 turns off file dialogs so gattach reads the quoted path from the command
                    ' line, the carriage return ends the input, and FILEDIA 1 turns dialogs back
                    ' on. Dropping the last pair would leave dialogs off.
                    Dim objDoc As Document = Application.DocumentManager.MdiActiveDocument
                    objDoc.SendStringToExecute("filedia ", True, False, True)
                    objDoc.SendStringToExecute("0 ", True, False, True)
                    objDoc.SendStringToExecute("gattach ", True, False, True)
                    objDoc.SendStringToExecute(filein, True, False, True)
                    objDoc.SendStringToExecute(vbCr, True, False, True)
                    objDoc.SendStringToExecute("filedia ", True, False, True)
                    objDoc.SendStringToExecute("1 ", True, False, True)

                Catch ex As System.Exception

                End Try
            End If
        End If

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim answer As MsgBoxResult
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "PDF Document (*.pdf)|*.pdf"
        OpenFileDialog1.Multiselect = False
        ' Only Autodesk.AutoCAD.Runtime.Exception is caught below; exceptions of other types
        ' thrown in this block are not handled here.
        Try
            If IntPtr.Size = 8 Then
                Dim startInfoWinExp As New ProcessStartInfo()
                Dim processWinExp As Process
                ' The executable must be at this fixed path; no other location is searched.
                If File.Exists("c:\Program Files (x86)\Common Files\GTXPDFTrans\PDFTrans.exe") = False Then
                    MsgBox("PDFTrans was not found in your common files installation folder")
                    blnTIFSaved = False
                    Me.Close()
                    Exit Sub
                End If
                startInfoWinExp.FileName = "c:\Program Files (x86)\Common Files\GTXPDFTrans\PDFTrans.exe"
                startInfoWinExp.WindowStyle = ProcessWindowStyle.Normal
                processWinExp = System.Diagnostics.Process.Start(startInfoWinExp)
                Me.Close()
                Exit Sub
            Else
                ' The dialog result is not checked, so a cancel leaves FileName empty and the
                ' converters receive an empty path.
                OpenFileDialog1.ShowDialog()
                Dim inPDF As String = OpenFileDialog1.FileName
                txtBoxPDFFile.Text = inPDF
                ' A set blnPreview skips conversion for this one load and is cleared below.
                If blnPreview = False Then
                    Cursor = Cursors.WaitCursor

                    If IntPtr.Size = 8 Then

                        If answer = MsgBoxResult.No Then
                            If VeryPDFExtractTif(inPDF, False) = False Then
                                If GDPicExtractTIF(inPDF, False) = False Then
                                    If GDPicRenderTIF(inPDF, False) = False Then

                                    End If
                                End If
                            End If

                            Cursor = Cursors.Default

                        End If

                    Else
                        ' Fallback chain: each converter runs only when the one before returned
                        ' False. If all three fail, blnTIFSaved stays False and closing attaches
                        ' nothing.
                        If VeryPDFExtractTif(inPDF, False) = False Then
                            If GDPicExtractTIF(inPDF, False) = False Then
                                If GDPicRenderTIF(inPDF, False) = False Then

                                End If
                            End If
                        End If
                        Cursor = Cursors.Default

                    End If
                Else
                    Cursor = Cursors.Default
                End If
                blnPreview = False

                Dim TEMPPath As String
                TEMPPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)

            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Cursor = Cursors.Default
            Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog("The file may be too dense to load:" & vbLf & ex.Message)
        Finally


        End Try

    End Sub

    ''' <summary>
    ''' Reconverts by embedded-image extraction only, and closes only on success, so a failed
    ''' attempt leaves the form open with the image an earlier conversion made. In preview mode it
    ''' closes without converting.
    ''' </summary>
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        Try
            Dim inPDF As String = txtBoxPDFFile.Text
            Dim TEMPPath As String
            TEMPPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            If blnPreview = False Then
                Cursor = Cursors.WaitCursor
                ' GDPicExtractTIF overwrites both fields at its start even when it fails.
                ' Restoring them lets a later close still attach the image an earlier conversion
                ' saved.
                Dim lastTIF As String = TIFOutFile, lastSaved As Boolean = blnTIFSaved
                ' On success the form closes, and FormClosed attaches the new TIFF.
                If GDPicExtractTIF(inPDF, False) Then
                    Cursor = Cursors.Default
                    Me.Close()
                Else
                    TIFOutFile = lastTIF
                    blnTIFSaved = lastSaved
                    Cursor = Cursors.Default
                End If

            Else
                ' In preview mode TIFOutFile already points at the previewed file and blnTIFSaved
                ' is set, so closing attaches that file.
                Cursor = Cursors.Default
                Me.Close()
            End If


        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog("The following exception was caught:" & vbLf & ex.Message)
        Finally

        End Try



    End Sub

    ''' <summary>
    ''' Shows the chosen PDF itself in the viewer without converting it, so the image of an earlier
    ''' conversion is no longer the one to attach.
    ''' </summary>
    Private Sub ButtonX3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX3.Click

        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "PDF Document (*.pdf)|*.pdf"
        OpenFileDialog1.Multiselect = False


        ' A cancelled dialog changes nothing: the viewer, the text box and the saved-image flag
        ' all keep their values.
        If (OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            txtBoxPDFFile.Text = OpenFileDialog1.FileName
            GdViewer1.SetLicenseNumber("YOUR-GDPICTURE-LICENSE-KEY")
            viewerID = GdViewer1.DisplayFromFile(txtBoxPDFFile.Text)
            GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
            PDFInputFile = OpenFileDialog1.FileName
            blnTIFSaved = False

        End If

    End Sub

    ''' <summary>
    ''' Renders every page at the resolution in cmbResolution2 and writes the pages into one
    ''' multi-page TIFF. It returns True only when the output file exists. It returns False when the
    ''' PDF does not load, when a page fails to render, or when an exception occurs.
    ''' </summary>
    Private Function GDPicRenderTIF(ByVal inPDF As String, ByVal isColor As Boolean) As Boolean

        Try

            Dim sPDFFile As String = txtBoxPDFFile.Text
            Dim TEMPPath As String
            TEMPPath = System.IO.Path.GetTempPath()
            Dim guidResult As String = System.Guid.NewGuid().ToString()
            Dim isSuccess As Boolean = False

            Dim iPageCount As Integer, iPixelWidth As Single, iPixelHeight As Single
            Dim pdf As New GdPicturePDF()
            Dim imaging As New GdPictureImaging()
            Dim sMonth As String
            Dim sDay As String
            Dim sDate As String
            Dim sTime As String
            Dim sOutFile As String
            Dim sFilePath As String
            Dim sResolution As String
            Dim TiffComp As TiffCompression
            Dim CurDate As Date = Now()
            ' Month and day are zero-padded, so month 3 becomes "03" while 11 stays "11", and
            ' every name has the same length.
            If Month(CurDate) < 10 Then
                sMonth = "0" & Month(CurDate)
            Else
                sMonth = Month(CurDate)
            End If
            If DateAndTime.Day(CurDate) < 10 Then
                sDay = "0" & DateAndTime.Day(CurDate)
            Else
                sDay = DateAndTime.Day(CurDate)
            End If
            sDate = Year(CurDate) & "-" & sMonth & "-" & sDay
            ' HHmmssfff gives a 24-hour time with milliseconds; 2:07:09.123 PM becomes
            ' "140709123".
            sTime = Format(Now, "HHmmssfff")
            ' The fixed prefix must match the filter in PurgeImagesToolStripMenuItem_Click, which
            ' compares it in lowercase, or Purge Images will not find these files. Two calls in
            ' the same millisecond would get the same name.
            sOutFile = TEMPPath & "BRIDAVIK-" & sDate & "-" & sTime & ".tif"
            ' Set before converting, so a failed attempt still leaves TIFOutFile at this new path.
            ' blnTIFSaved, cleared just below, is what stops an attach.
            TIFOutFile = sOutFile
            Dim page As Integer = 0
            Dim status As GdPictureStatus
            Dim iDPI As Integer
            Dim iOutPage As Integer = 0
            blnTIFSaved = False
            imaging.SetLicenseNumberUpgrade("YOUR-GDPICTURE-OLD-LICENSE-KEY", "YOUR-GDPICTURE-LICENSE-KEY")

            pdf.SetLicenseNumber("YOUR-GDPICTURE-PDF-LICENSE-KEY")
            ' A PDF that fails to load returns False at once, with blnTIFSaved already False.
            If pdf.LoadFromFile(inPDF, False) = GdPictureStatus.OK Then
                iPageCount = pdf.GetPageCount()

                'normal preview return
                For page = 1 To iPageCount
                    ' Pages are processed only while the last library status is OK. Once a step
                    ' fails, later iterations do nothing, so the file holds only the pages before
                    ' the failure.
                    If status = GdPictureStatus.OK Then
                        pdf.SelectPage(page)
                        ' Convert.ToInt32 throws on a non-numeric resolution; the Catch turns that
                        ' into a message and a False result.
                        iDPI = Convert.ToInt32(cmbResolution2.Text)


                        ' page is at least 1 in this loop, so CBool(page) is always True here.
                        Dim image As Integer = pdf.RenderPageToGdPictureImage(iDPI, CBool(page))

                        status = imaging.GetStat()

                        ' A page that does not render jumps past the file-exists check. The
                        ' function then returns False even when earlier pages were already
                        ' written.
                        If image = 0 Then
                            pdf.CloseDocument()
                            imaging.ClearGdPicture()
                            GoTo TryHighDensity

                        Else
                            ' CInt rounds halves to even, so a width of 8.5 inches shows as 8 and
                            ' 11.5 shows as 12.
                            Dim DimX As Integer = CInt(imaging.GetWidthInches(image))

                            Dim DimY As Integer = CInt(imaging.GetHeightInches(image))

                            lblType.Text = "Dimensions: " & DimX.ToString & " by " & DimY.ToString & " inches"
                            If isColor = True Then
                                status = imaging.SaveAsJPEG(image, sOutFile)
                                imaging.TiffCloseMultiPageFile(image)
                                imaging.ReleaseGdPictureImage(image)
                            Else
                                imaging.SetContrast(image, 255)
                                imaging.ConvertTo1BppAT(image, 255)
                                ' CCITT Group 4 compression holds only 1-bit images, so the 1 bpp
                                ' conversion must come before the multi-page save below, which
                                ' keeps the page until it is added.
                                TiffComp = TiffCompression.TiffCompressionCCITT4
                            End If
                        End If

                        ' The first page's image becomes the handle of the multi-page file and
                        ' stays open until TiffCloseMultiPageFile after the loop. Each later page
                        ' is appended and then released at once.
                        If page = 1 Then
                            iOutPage = image
                            status = imaging.TiffSaveAsMultiPageFile(iOutPage, sOutFile, TiffComp)
                        Else
                            status = imaging.TiffAddToMultiPageFile(iOutPage, image)
                            imaging.ReleaseGdPictureImage(image)
                        End If


                    End If
                Next page

                pdf.CloseDocument()
                imaging.TiffCloseMultiPageFile(iOutPage)
                imaging.ClearGdPicture()

            Else
                imaging.ClearGdPicture()
                GDPicRenderTIF = False
                Exit Function
            End If
            ' Success is judged by the file existing, not by the last status value.
            If IO.File.Exists(sOutFile) Then

                blnTIFSaved = True


                If blnTIFSaved Then
                    GdViewer1.DisplayFromFile(sOutFile)
                End If
                GDPicRenderTIF = blnTIFSaved

                Exit Function
            End If

TryHighDensity:

        Catch ex As System.Exception
            ' In a VB Catch, Err.Description holds the caught exception's message; the function
            ' then returns its default False.
            MsgBox(Err.Description)

        Finally

        End Try


    End Function

    ''' <summary>
    ''' Takes only the image at index 1 embedded in page 1, not a rendering of the page. A page with
    ''' no embedded image gives False, and a page with several images gives only that one.
    ''' </summary>
    Private Function GDPicExtractTIF(ByVal inPDF As String, ByVal isColor As Boolean) As Boolean

        Try
            Dim sPDFFile As String = txtBoxPDFFile.Text
            Dim TEMPPath As String
            TEMPPath = System.IO.Path.GetTempPath()
            Dim guidResult As String = System.Guid.NewGuid().ToString()

            Dim sMonth As String
            Dim sDay As String
            Dim sDate As String
            Dim sTime As String
            Dim sOutFile As String
            Dim sFilePath As String
            Dim sResolution As String
            Dim CurDate As Date = Now()
            Dim ColorReserved As Boolean = False
            If Month(CurDate) < 10 Then
                sMonth = "0" & Month(CurDate)
            Else
                sMonth = Month(CurDate)
            End If
            If DateAndTime.Day(CurDate) < 10 Then
                sDay = "0" & DateAndTime.Day(CurDate)
            Else
                sDay = DateAndTime.Day(CurDate)
            End If
            sDate = Year(CurDate) & "-" & sMonth & "-" & sDay
            sTime = Format(Now, "HHmmssfff")
            sOutFile = TEMPPath & "BRIDAVIK-" & sDate & "-" & sTime & ".tif"
            TIFOutFile = sOutFile
            Dim page As Integer = 0
            Dim iDPI As Integer
            Dim iOutPage As Integer = 0

            ' False is the result for every early exit, including the no-image case below.
            GDPicExtractTIF = False
            Dim pdf As New GdPicturePDF()

            Dim imaging As New GdPictureImaging()
            Dim status As GdPictureStatus
            Dim iPageCount As Integer, iPixelWidth As Single, iPixelHeight As Single
            blnTIFSaved = False
            imaging.SetLicenseNumberUpgrade("YOUR-GDPICTURE-OLD-LICENSE-KEY", "YOUR-GDPICTURE-LICENSE-KEY")

            pdf.SetLicenseNumber("YOUR-GDPICTURE-PDF-LICENSE-KEY")
            If pdf.LoadFromFile(inPDF, False) = GdPictureStatus.OK Then

                pdf.SelectPage(1)
                Dim image As Integer = pdf.ExtractPageImage(1)
                pdf.CloseDocument()
                ' No embedded image gives 0 here; the function returns False with blnTIFSaved
                ' still False.
                If image = 0 Then
                    imaging.ClearGdPicture()
                    Exit Function

                End If
                ' A non-numeric resolution throws here, and the Catch returns False.
                iDPI = Convert.ToInt32(cmbResolution2.Text)

                Dim DimX As Integer = CInt(imaging.GetWidthInches(image))

                Dim DimY As Integer = CInt(imaging.GetHeightInches(image))

                lblType.Text = "Dimensions: " & DimX.ToString & " by " & DimY.ToString & " inches"
                If isColor = True Then
                    status = imaging.SaveAsJPEG(image, sOutFile)
                    imaging.TiffCloseMultiPageFile(image)
                    imaging.ReleaseGdPictureImage(image)
                Else
                    ' Same black-and-white path as GDPicRenderTIF, but this single page is saved,
                    ' closed and released at once.
                    imaging.SetContrast(image, 255)
                    imaging.ConvertTo1BppAT(image, 255)
                    status = imaging.TiffSaveAsMultiPageFile(image, sOutFile, TiffCompression.TiffCompressionCCITT4)
                    imaging.TiffCloseMultiPageFile(image)
                    imaging.ReleaseGdPictureImage(image)
                End If

            End If

            If IO.File.Exists(sOutFile) Then

                blnTIFSaved = True

                GdViewer1.SetLicenseNumberUpgrade("YOUR-GDPICTURE-OLD-LICENSE-KEY", "YOUR-GDPICTURE-LICENSE-KEY")
                ' SilentMode keeps the viewer from showing its own error dialogs, so the status
                ' check below gives the only warning.
                GdViewer1.SilentMode = True
                Dim myStatus As GdPicture.GdPictureStatus = GdViewer1.DisplayFromFile(sOutFile)
                ' A display failure does not undo success. The file exists, so blnTIFSaved stays
                ' True and the close handler still attaches it.
                If myStatus <> GdPictureStatus.OK Then
                    MsgBox("Warning, this file cannot be displayed, but may have converted" & vbCrLf & "Please try a lower resolution")
                End If
                GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
                GdViewer1.Visible = True
            Else
                blnTIFSaved = False
            End If

            imaging.TiffCloseMultiPageFile(iOutPage)
            imaging.ReleaseGdPictureImage(iOutPage)
            imaging.ClearGdPicture()
            Return blnTIFSaved
        Catch ex As System.Exception
            ' Any exception yields False, which lets Form1_Load try the page renderer next.
            ' blnTIFSaved keeps whatever value it had reached.
            Return False
        Finally

        End Try


    End Function


    ''' <summary>
    ''' Closes without touching blnTIFSaved, so the close handler attaches whatever the last
    ''' conversion or preview saved; btnExit is the way to close without attaching.
    ''' </summary>
    Private Sub ButtonX2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX2.Click
        Dim inPDF As String
        Try
            inPDF = txtBoxPDFFile.Text
            Dim TEMPPath As String
            TEMPPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)

            Cursor = Cursors.Default
            Me.Close()


        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog("The following exception was caught:" & vbLf & ex.Message)
        Finally

        End Try

        Exit Sub

    End Sub

    ''' <summary>
    ''' The shell hands the web address to the default browser.
    ''' </summary>
    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        System.Diagnostics.Process.Start("http://www.zenrifensystems.example/")
    End Sub


    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        System.Diagnostics.Process.Start("http://www.bridavik.example/")

    End Sub


    ''' <summary>
    ''' The viewer raises this when it opens an encrypted PDF. The ByRef argument returns the typed
    ''' password, and a cancelled InputBox returns an empty string.
    ''' </summary>
    Private Sub GdViewer1_PdfPasswordRequest(ByRef PassWord As String) Handles GdViewer1.PdfPasswordRequest

        mvarPassword = InputBox("PDF Password: ", "PDF Password Request")
        PassWord = mvarPassword

    End Sub

    ''' <summary>
    ''' Clearing blnTIFSaved before closing makes the close handler skip the attach.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Cursor = Cursors.Default
        blnTIFSaved = False
        Me.Close()
    End Sub

    Private Sub HomeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HomeToolStripMenuItem.Click
        System.Diagnostics.Process.Start("http://www.bridavik.example/")

    End Sub

    ''' <summary>
    ''' Shown modally, so this form waits until the About box closes.
    ''' </summary>
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim frmAbout1 As New frmAbout1

        frmAbout1.ShowDialog()

    End Sub

    ''' <summary>
    ''' Deletes files only in the top level of the temp folder. The lowercase full path must contain
    ''' a backslash followed by the converters' prefix; the backslash ties the match to the start of
    ''' the file name. Images already attached to drawings point at these files. A locked file
    ''' is left in place and the purge goes on.
    ''' </summary>
    Private Sub PurgeImagesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PurgeImagesToolStripMenuItem.Click
        Dim Result As String = System.IO.Path.GetTempPath()
        Dim F As String
        Dim answer As MsgBoxResult = MsgBox("OK to delete temporary TIF Images?", MsgBoxStyle.YesNo)
        If answer = MsgBoxResult.Yes Then
            For Each F In My.Computer.FileSystem.GetFiles(Result)
                If InStr(LCase(F), "\bridavik-") > 0 Then
                    ' Only IOException is caught. An access-denied failure raises
                    ' UnauthorizedAccessException, which is not an IOException and ends the loop
                    ' with the exception.
                    Try
                        IO.File.Delete(F)
                    Catch ex As IOException
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Treats OutputFilePath as the converted file. It marks the file as saved and as TIFOutFile,
    ''' then shows it and sets blnPreview, so btnOpen_Click closes without reconverting.
    ''' </summary>
    Private Sub btnPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim isSuccess As Boolean
        Dim inPDF As String = txtBoxPDFFile.Text
        Cursor = Cursors.WaitCursor
        Try
            Dim TEMPPath As String
            TEMPPath = System.IO.Path.GetTempPath()
            Dim guidResult As String = System.Guid.NewGuid().ToString()

            Dim sMonth As String
            Dim sDay As String
            Dim sDate As String
            Dim sTime As String
            Dim CurDate As Date = Now()
            isSuccess = False
            If Month(CurDate) < 10 Then
                sMonth = "0" & Month(CurDate)
            Else
                sMonth = Month(CurDate)
            End If
            If DateAndTime.Day(CurDate) < 10 Then
                sDay = "0" & DateAndTime.Day(CurDate)
            Else
                sDay = DateAndTime.Day(CurDate)
            End If
            sDate = Year(CurDate) & "-" & sMonth & "-" & sDay
            sTime = Format(Now, "HHmmssfff")

            Try
                isSuccess = True

            Catch ex As System.Exception
                MsgBox("Please try reducing the output resolution" & vbCrLf & Err.Description)
                Cursor = Cursors.Default
                isSuccess = False
            End Try
            blnTIFSaved = True
            TIFOutFile = OutputFilePath
            If isSuccess Then
                ' A missing file shows the message and returns before the viewer or blnPreview is
                ' touched.
                If Not File.Exists(OutputFilePath) Then
                    MsgBox("This file failed to convert to TIF, please try reducing the output resolution")
                    Exit Sub
                Else
                    blnPreview = True
                    Dim iID As Integer = GdViewer1.DisplayFromFile(OutputFilePath)
                    GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
                End If
            Else
                ' On failure the flag is cleared and the close button that keeps the image is
                ' disabled.
                blnTIFSaved = False
                ButtonX2.Enabled = False
            End If
            Cursor = Cursors.Default

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox("Please try reducing the output resolution" & vbCrLf & Err.Description)
            Cursor = Cursors.Default
            isSuccess = False
        End Try

        Exit Sub
    End Sub


    ''' <summary>
    ''' Hands the whole PDF to the native pdf2tif.dll extractor, which writes the TIFF itself. The
    ''' result is then loaded only to be shown in the viewer.
    ''' </summary>
    Private Function VeryPDFExtractTif(ByVal inPDF As String, ByVal iscolor As Boolean) As Boolean

        Try
            Dim sPDFFile As String = txtBoxPDFFile.Text
            Dim TEMPPath As String
            TEMPPath = System.IO.Path.GetTempPath()

            Dim sMonth As String
            Dim sDay As String
            Dim sDate As String
            Dim sTime As String
            Dim sOutFile As String
            Dim CurDate As Date = Now
            If Month(CurDate) < 10 Then
                sMonth = "0" & Month(CurDate)
            Else
                sMonth = Month(CurDate)
            End If
            If DateAndTime.Day(CurDate) < 10 Then
                sDay = "0" & DateAndTime.Day(CurDate)
            Else
                sDay = DateAndTime.Day(CurDate)
            End If
            sDate = Year(CurDate) & "-" & sMonth & "-" & sDay
            sTime = Format(Now, "HHmmssfff")

            sOutFile = TEMPPath & "BRIDAVIK-" & sDate & "-" & sTime & ".tif"
            TIFOutFile = sOutFile
            Dim page As Integer = 0
            Dim myImage As Integer
            Dim iScale As Integer
            Dim iDarkPixel As Double
            Dim iWhitePixel As Double
            Dim iOutPage As Integer = 0
            Dim iErr As Integer
            Dim convType As Integer
            Dim sWidth As Integer, sHeight As Integer
            VeryPDFExtractTif = False
            blnTIFSaved = False
            Dim imaging As New GdPictureImaging()
            Dim status As GdPictureStatus


            ' The license key and options are set before each extraction call.
            PDFExtractToTIFF_SetLicenseKey("YOUR-VERYPDF-LICENSE-KEY")
            PDFExtractToTIFF_SetOptions("RemoveThumbnail", "1")
            PDFExtractToTIFF_SetOptions("ExportJPG", "1")
            PDFExtractToTIFF_SetOptions("AutoMergeStrips", "1")
            PDFExtractToTIFF_SetOptions("AutoInvertBWImage", "1")
            Dim m_bIsSinglePage As Integer = 1
            ' Empty owner and user passwords are passed. The return code is ignored, and the
            ' output file decides success.
            PDFExtractToTIFF(inPDF, sOutFile, m_bIsSinglePage, "", "")

            If IO.File.Exists(sOutFile) Then
                VeryPDFExtractTif = True
                blnTIFSaved = True
                GdViewer1.SetLicenseNumberUpgrade("YOUR-GDPICTURE-OLD-LICENSE-KEY", "YOUR-GDPICTURE-LICENSE-KEY")

                imaging.SetLicenseNumberUpgrade("YOUR-GDPICTURE-OLD-LICENSE-KEY", "YOUR-GDPICTURE-LICENSE-KEY")
                myImage = imaging.CreateGdPictureImageFromFile(sOutFile)

                ' When black pixels outnumber white ones, the in-memory image is inverted for
                ' display only and never saved back, so the attached TIFF keeps its original
                ' polarity. For example, 600,000 black against 400,000 white inverts the image;
                ' equal counts do not.
                iDarkPixel = imaging.CountColor(myImage, Color.Black)
                iWhitePixel = imaging.CountColor(myImage, Color.White)
                If iDarkPixel > iWhitePixel Then imaging.FxNegative(myImage)


                GdViewer1.SilentMode = True
                ' The viewer shows the in-memory image, so the inversion above appears on screen
                ' but not in the file.
                Dim myStatus As GdPicture.GdPictureStatus = GdViewer1.DisplayFromGdPictureImage(myImage)

                If myStatus <> GdPictureStatus.OK Then
                    MsgBox("Warning, this file cannot be displayed, but may have converted" & vbCrLf & "Please try a lower resolution")
                End If
                GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
                GdViewer1.Visible = True
            Else
                blnTIFSaved = False
            End If
            Return blnTIFSaved

        Catch ex As System.Exception
            ' Shows the message and returns False, which was set at the start, so Form1_Load moves
            ' on to GdPicture extraction.
            MsgBox(Err.Description)
            Exit Function
        Finally

        End Try


        Exit Function
    End Function

End Class
