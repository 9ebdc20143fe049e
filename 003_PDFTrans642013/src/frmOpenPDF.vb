' Lets the user pick a PDF inside AutoCAD, turns it into a TIFF in the user's temp folder, shows
' the result in an image viewer and, when the form closes in a 32-bit process, types commands into
' the active drawing to attach that TIFF. In a 64-bit process the form only starts a separate
' 32-bit executable and closes. Three converters are tried in a fixed order: the native
' pdf2tif.dll extraction, the GdPicture extraction of page 1's embedded image, and GdPicture
' rendering of every page. Each converter first points TIFOutFile at a new timestamped name and
' clears blnTIFSaved, then sets the flag only if the file exists on disk. FormClosed reads that
' pair, so whichever handler last touched them decides what gets attached.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.IO
Imports System.Security.Permissions
Imports GdPicture
Imports System.Runtime.CompilerServices.MethodImplAttribute
Imports System.Runtime.InteropServices
Imports DevComponents.DotNetBar


''' <summary>
''' The field TIFOutFile and the flag blnTIFSaved carry the conversion result between handlers.
''' Every path that closes the form leaves blnTIFSaved deciding whether FormClosed queues the attach
''' commands.
''' </summary>
Public Class frmOpenPDF
    Inherits System.Windows.Forms.Form

#Region "Win Entry"

    'PDFExtractToTIFF_SetLicenseKey and PDFExtractToTIFF_SetOptions must be called before PDFExtractToTIFF
    ' Call this code once in your program.

    Declare Sub PDFExtractToTIFF_SetLicenseKey Lib "pdf2tif.dll" ( _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpCode As String)

    ''' <summary>
    ''' VeryPDFExtractTif sets four options through this call on every run, after setting the key
    ''' and before extracting.
    ''' </summary>
    Declare Sub PDFExtractToTIFF_SetOptions Lib "pdf2tif.dll" _
    (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef ptrKey As String, _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef ptrValue As String)

    ''' <summary>
    ''' VeryPDFExtractTif ignores the returned integer and judges success only by whether Dest
    ''' exists afterwards.
    ''' </summary>
    Declare Function PDFExtractToTIFF Lib "pdf2tif.dll" _
    (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef Source As String, _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Dest As String, _
    ByVal m_bIsSinglePage As Integer, _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef ownerpassword As String, _
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef userpassword As String) As Integer

#End Region

    ''' <summary>
    ''' Set by each converter before it tries to convert, so it can name a file that was never
    ''' written. btnOpen_Click puts the earlier value back when its extraction fails.
    ''' </summary>
    Dim TIFOutFile As String
    ''' <summary>
    ''' Holds the last password typed at the viewer's prompt. The native converter is still given
    ''' empty passwords.
    ''' </summary>
    Dim mvarPassword As String = ""
    ''' <summary>
    ''' Receives the result of DisplayFromFile in ButtonX3_Click. The converters declare locals of
    ''' the same name, which hide this field.
    ''' </summary>
    Dim viewerID As Integer
    ''' <summary>
    ''' When True, Form1_Load and btnOpen_Click skip conversion. Only btnPreview_Click sets it, and
    ''' Form1_Load sets it back to False.
    ''' </summary>
    Dim blnPreview As Boolean = False
    ''' <summary>
    ''' btnPreview_Click checks this path, marks it as the image to attach and shows it.
    ''' </summary>
    Dim OutputFilePath As String

    ''' <summary>
    ''' Runs after every close path. In a 64-bit process nothing is queued here, because Form1_Load
    ''' has already handed off to the external program.
    ''' </summary>
    Private Sub frmOpenPDF_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        If IntPtr.Size <> 8 Then 'treat as 32 bit process
            If blnTIFSaved Then
                'We have to manually attach to avoid crash
                Try
                    Dim strTIFFile As String
                    Dim acDoc As Document
                    ' The path is wrapped in double quotes because a space at the AutoCAD command
                    ' line acts like Enter and would cut a path such as one under a user folder
                    ' with a space in its name.
                    strTIFFile = Chr(34) + TIFOutFile + Chr(34)
                    ' The commands go to whichever drawing is active when the form closes.
                    acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                    ' Each string is queued and runs after this handler returns, in the order
                    ' sent. The trailing space ends each input. Turning filedia off first makes
                    ' the attach command prompt for the path on the command line instead of
                    ' opening a file dialog.
                    acDoc.SendStringToExecute("filedia ", True, False, True)
                    acDoc.SendStringToExecute("0 ", True, False, True)
                    acDoc.SendStringToExecute("gattach ", True, False, True)
                    acDoc.SendStringToExecute(strTIFFile, True, False, True)
                    ' The quoted path has no trailing space, so a carriage return is sent to end
                    ' that input.
                    acDoc.SendStringToExecute(vbCr, True, False, True)
                    ' File dialogs are switched back on after the attach. Any exception while
                    ' queuing is swallowed, so the form still closes.
                    acDoc.SendStringToExecute("filedia ", True, False, True)
                    acDoc.SendStringToExecute("1 ", True, False, True)
                Catch ee As Exception
                End Try
            End If
        End If
        Return
    End Sub

    ''' <summary>
    ''' The 64-bit and 32-bit cases take entirely separate paths; only the 32-bit path converts
    ''' inside this form.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim FileToOpen As String
        Dim PDFFolder As String
        ' The dialog is reset each time so a name left from an earlier pick is not offered again.
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "PDF Document (*.pdf)|*.pdf"
        OpenFileDialog1.Multiselect = False
        Dim msgry As MsgBoxResult
        Try
            'Guess what - Autodesk has disabled any 32 bit process in AutoCAD 2015, so we must redirect!!
            If IntPtr.Size = 8 Then
                Dim thisProcess As Process
                Dim thisPSI As New ProcessStartInfo

                ' Checking the fixed install path first turns a missing helper into a message
                ' instead of a Process.Start exception.
                If Not File.Exists("c:\Program Files (x86)\Common Files\GTXPDFTrans\PDFTrans.exe") Then
                    MsgBox("PDFTrans was not found in your common files installation folder")
                    blnTIFSaved = False
                    Me.Close()
                    Return
                End If
                thisPSI.FileName = "c:\Program Files (x86)\Common Files\GTXPDFTrans\PDFTrans.exe"
                thisPSI.WindowStyle = ProcessWindowStyle.Normal

                ' The started process is not waited on; this form closes at once and leaves the
                ' work to that program.
                thisProcess = Process.Start(thisPSI)
                Me.Close()
                Exit Sub

            Else
                OpenFileDialog1.ShowDialog()
                ' The chosen path is copied to the text box, which btnOpen_Click reads later.
                FileToOpen = OpenFileDialog1.FileName
                txtBoxPDFFile.Text = FileToOpen
                If blnPreview = False Then
                    Me.Cursor = Cursors.WaitCursor
                    If IntPtr.Size = 8 Then
                        If msgry = MsgBoxResult.No Then
                            If VeryPDFExtractTif(FileToOpen, False) Then
                            ElseIf GDPicExtractTIF(FileToOpen, False) Then
                            ElseIf GDPicRenderTIF(FileToOpen, False) Then

                            End If
                            Me.Cursor = Cursors.Default

                        End If
                    Else

                        ' Because ElseIf stops at the first True, conversion ends with the first
                        ' converter that leaves a file on disk. If pdf2tif.dll writes nothing,
                        ' page 1's embedded image is tried next, then full rendering at the
                        ' resolution in the combo box.
                        If VeryPDFExtractTif(FileToOpen, False) Then
                        ElseIf GDPicExtractTIF(FileToOpen, False) Then
                        ElseIf GDPicRenderTIF(FileToOpen, False) Then

                        End If
                        Me.Cursor = Cursors.Default

                    End If

                Else
                    Me.Cursor = Cursors.Default
                End If
                ' Resetting the flag makes the next load convert again.
                blnPreview = False
                PDFFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

            End If

        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught here; other exception types propagate out
            ' of the Load handler.
            Me.Cursor = Cursors.Default
            Autodesk.AutoCAD.ApplicationServices.Core.Application. _
            ShowAlertDialog("The file may be too dense to load:" & vbLf + Ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only the embedded-image extraction is tried here. The form closes only on success, so a
    ''' failure leaves it open with the image an earlier conversion made.
    ''' </summary>
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        Dim PDFFolder As String
        Dim errStat As GdPictureStatus
        Try
            Dim FileToOpen As String = txtBoxPDFFile.Text
            PDFFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            If blnPreview = False Then
                Me.Cursor = Cursors.WaitCursor
                ' GDPicExtractTIF replaces TIFOutFile and clears blnTIFSaved before it knows
                ' whether it will succeed. Both are saved here so they can be restored.
                Dim lastTIF As String = TIFOutFile, lastSaved As Boolean = blnTIFSaved

                ' On success the close triggers FormClosed, which attaches the file just written.
                If GDPicExtractTIF(FileToOpen, False) Then
                    Me.Cursor = Cursors.Default
                    Me.Close()
                Else
                    TIFOutFile = lastTIF
                    blnTIFSaved = lastSaved
                    Me.Cursor = Cursors.Default

                End If
            Else
                ' In preview mode the form closes without converting, leaving the path and flag
                ' that btnPreview_Click set.
                Me.Cursor = Cursors.Default
                Me.Close()
            End If

        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            ' Other exception types are not caught here and propagate out of the click handler.
            Autodesk.AutoCAD.ApplicationServices.Core.Application. _
            ShowAlertDialog("The following exception was caught:" & vbLf + Ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' This loads the chosen PDF straight into the viewer without converting it, so the image of an
    ''' earlier conversion is no longer the one to attach. It also records the path in PDFInputFile.
    ''' </summary>
    Private Sub ButtonX3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX3.Click
        Dim reslt As DialogResult
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "PDF Document (*.pdf)|*.pdf"
        OpenFileDialog1.Multiselect = False

        reslt = OpenFileDialog1.ShowDialog()
        ' Cancelling leaves the text box, the viewer and both flags as they were.
        If reslt = DialogResult.OK Then
            txtBoxPDFFile.Text = OpenFileDialog1.FileName
            GdViewer1.SetLicenseNumber("GDPICTURE_LICENSE_KEY_2")
            ' The PDF itself is displayed, not a converted image.
            viewerID = GdViewer1.DisplayFromFile(txtBoxPDFFile.Text)
            GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
            PDFInputFile = OpenFileDialog1.FileName
            ' With the flag False, FormClosed will not attach TIFOutFile, which still names the
            ' last converted file.
            blnTIFSaved = False
        End If

    End Sub

    ''' <summary>
    ''' Renders every page at the DPI typed in cmbResolution2, reduces each page to one bit per
    ''' pixel, and writes all pages into one CCITT Group 4 multipage TIFF. Page 1's image opens the
    ''' file and stays alive as its handle; each later page is appended through that handle and then
    ''' released. Returns the value of blnTIFSaved, or False on a load failure, a page render
    ''' failure or an exception.
    ''' </summary>
    Private Function GDPicRenderTIF(ByVal inPDF As String, ByVal isColor As Boolean) As Boolean

        Dim FirstCompression As TiffCompression
        Dim FilterCompression As TiffCompression

        Try
            Dim PDFFolder As String
            Dim FileToOpen As String = txtBoxPDFFile.Text
            ' GetTempPath ends with a directory separator, so the name below is joined straight
            ' onto it and the file lands directly in the temp folder.
            PDFFolder = System.IO.Path.GetTempPath
            Dim BRIDAVIKSubFolder As String
            Dim guidString As String = System.Guid.NewGuid.ToString()
            BRIDAVIKSubFolder = guidString

            Dim blnBRIDAVIK As Boolean = False
            'Start ExtractTIF
            Dim myDate As Date
            Dim DateString As String
            Dim TimeString As String
            Dim ReturnTIFFile As String
            Dim myPDF As GdPicture.GdPicturePDF
            Dim PageID As Integer
            Dim viewerID As Integer

            myPDF = New GdPicture.GdPicturePDF
            Dim errStatus As GdPictureStatus
            Dim myImage As New GdPictureImaging
            Dim PageCount As Integer

            Dim M1 As String
            Dim D1 As String

            myDate = Now()
            ' Month and day are zero-padded, so month 3 becomes "03" and day 7 becomes "07". This
            ' keeps the names the same width and in sortable order.
            If Month(myDate) < 10 Then
                M1 = "0" & Month(myDate)
            Else
                M1 = Month(myDate)
            End If
            If DateAndTime.Day(myDate) < 10 Then
                D1 = "0" & DateAndTime.Day(myDate)
            Else
                D1 = DateAndTime.Day(myDate)
            End If

            DateString = CStr(Year(myDate)) + "-" + M1 + "-" + D1
            ' HHmmssfff gives hours through milliseconds, so 14:05:09.123 becomes "140509123". Two
            ' conversions in the same millisecond would produce the same name.
            TimeString = Format$(Now, "HHmmssfff")
            ReturnTIFFile = PDFFolder & "BRIDAVIK-" & DateString + "-" & TimeString & ".tif"
            ' Set before any work so FormClosed and btnOpen_Click see the new target even if
            ' rendering fails.
            TIFOutFile = ReturnTIFFile
            Dim TiffFile1 As String
            Dim I1 As Integer
            Dim PageNumber As Integer
            Dim OutImage As Integer

            OutImage = 0
            PageNumber = 0
            ' Cleared first so any early exit leaves nothing marked for attachment.
            blnTIFSaved = False


            myImage.SetLicenseNumberUpgrade("GDPICTURE_LICENSE_KEY_1", "GDPICTURE_LICENSE_KEY_2")
            myPDF.SetLicenseNumber("GDPICTURE_PDF_LICENSE_KEY")

            If myPDF.LoadFromFile(inPDF, False) = GdPictureStatus.OK Then

                ' Pages are numbered from 1 up to the count.
                For I1 = 1 To myPDF.GetPageCount

                    ' Each page is handled only while the last save or append reported OK, so one
                    ' failed write skips every later page.
                    If errStatus = GdPictureStatus.OK Then
                        myPDF.SelectPage(I1)
                        Dim OutRes As Integer
                        ' Text in the combo box that is not a whole number throws here. The catch
                        ' below then shows the error, and the function returns False.
                        OutRes = System.Convert.ToInt32(cmbResolution2.Text)

                        ' A zero image id means the page could not be rendered.
                        PageID = myPDF.RenderPageToGdPictureImage(OutRes, I1)

                        Dim errStat As GdPictureStatus
                        errStat = myImage.GetStat

                        ' A render failure on any page ends the whole conversion with a False
                        ' result, even when earlier pages were already written.
                        If PageID = 0 Then

                            myPDF.CloseDocument()
                            myImage.ClearGdPicture()
                            Exit Function

                        End If

                        Dim DimWidth As Integer
                        Dim DimHeight As Integer
                        ' CInt rounds to the nearest whole inch, with halves going to the even
                        ' number, so 8.5 by 11 shows as 8 by 11. The label ends up showing the
                        ' last page handled.
                        DimWidth = CInt(myImage.GetWidthInches(PageID))
                        DimHeight = CInt(myImage.GetHeightInches(PageID))

                        lblType.Text = "Dimensions: " + DimWidth.ToString + " by " + DimHeight.ToString + " inches"

                        If isColor = True Then
                            errStatus = myImage.SaveAsJPEG(PageID, ReturnTIFFile)
                            myImage.TiffCloseMultiPageFile(PageID)
                            myImage.ReleaseGdPictureImage(PageID)

                        Else
                            'pixelcount is height in inches * width in inches 
                            myImage.SetContrast(PageID, 255)
                            myImage.ConvertTo1BppAT(PageID, 255)
                            ' The multi-page save below keeps the page until it is added.
                            FirstCompression = TiffCompression.TiffCompressionCCITT4

                        End If
                        ' The first page creates the file and becomes OutImage. Later pages are
                        ' appended through OutImage and released right away, so only one extra
                        ' page image is held at a time.
                        If I1 = 1 Then 'Initial page
                            OutImage = PageID
                            errStatus = myImage.TiffSaveAsMultiPageFile(OutImage, ReturnTIFFile, FirstCompression)
                        Else
                            errStatus = myImage.TiffAddToMultiPageFile(OutImage, PageID)
                            myImage.ReleaseGdPictureImage(PageID)

                        End If

                    End If
                Next

                ' Closing the multipage file through OutImage finishes writing it. ClearGdPicture
                ' then drops every image still held.
                myPDF.CloseDocument()
                myImage.TiffCloseMultiPageFile(OutImage)
                myImage.ClearGdPicture()

            Else
                myImage.ClearGdPicture()
                GDPicRenderTIF = False
                Exit Function
            End If


            'Confirm extraction...Used for snapping or affine
            If IO.File.Exists(ReturnTIFFile) Then
                ' Success is decided by the file being on disk, not by the last status returned.
                blnTIFSaved = True
            Else
                blnTIFSaved = False
            End If

            If blnTIFSaved = True Then
                'View extracted TIF
                GdViewer1.DisplayFromFile(ReturnTIFFile)

            End If

            ' The viewer shows the file only when it exists; the same flag is returned to the
            ' caller.
            GDPicRenderTIF = blnTIFSaved

            Exit Function
        Catch ex As Exception
            ' Any exception shows the error text, and the function returns False because no value
            ' was assigned on that path.
            MsgBox(Err.Description)
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Loads the PDF and takes one image out of page 1 only; later pages are ignored. That image is
    ''' reduced to one bit per pixel, saved as a single-page CCITT Group 4 TIFF under a new
    ''' timestamped name, and displayed. Returns the value of blnTIFSaved, or False on every early
    ''' exit or exception.
    ''' </summary>
    Private Function GDPicExtractTIF(ByVal inPDF As String, ByVal isColor As Boolean) As Boolean

        Try
            Dim PDFFolder As String
            Dim FileToOpen As String = txtBoxPDFFile.Text
            PDFFolder = System.IO.Path.GetTempPath
            Dim BRIDAVIKSubFolder As String
            Dim guidString As String = System.Guid.NewGuid.ToString()
            BRIDAVIKSubFolder = guidString

            Dim blnBRIDAVIK As Boolean = False
            'Start ExtractTIF
            Dim myDate As Date
            Dim DateString As String
            Dim TimeString As String
            Dim ReturnTIFFile As String
            Dim myPDF As GdPicture.GdPicturePDF
            Dim PageID As Integer
            Dim viewerID As Integer

            myDate = Now()
            ' Set first so each early Exit Function reports failure.
            GDPicExtractTIF = False

            myPDF = New GdPicture.GdPicturePDF
            Dim errStatus As GdPictureStatus
            Dim myImage As New GdPictureImaging
            Dim M1 As String
            Dim D1 As String


            If Month(myDate) < 10 Then
                M1 = "0" & Month(myDate)
            Else
                M1 = Month(myDate)
            End If
            If DateAndTime.Day(myDate) < 10 Then
                D1 = "0" & DateAndTime.Day(myDate)
            Else
                D1 = DateAndTime.Day(myDate)
            End If

            DateString = CStr(Year(myDate)) + "-" + M1 + "-" + D1
            TimeString = Format$(Now, "HHmmssfff")
            ReturnTIFFile = PDFFolder & "BRIDAVIK-" & DateString + "-" & TimeString & ".tif"
            ' As in the other converters, the new name is published before anything is written.
            TIFOutFile = ReturnTIFFile
            Dim TiffFile1 As String
            Dim I1 As Integer
            Dim PageNumber As Integer
            Dim OutImage As Integer

            OutImage = 0
            PageNumber = 0
            blnTIFSaved = False
            Dim ExportWidth As Integer
            Dim ExportHeight As Integer


            myImage.SetLicenseNumberUpgrade("GDPICTURE_LICENSE_KEY_1", "GDPICTURE_LICENSE_KEY_2")
            myPDF.SetLicenseNumber("GDPICTURE_PDF_LICENSE_KEY")


            If myPDF.LoadFromFile(inPDF, False) = GdPictureStatus.OK Then

                myPDF.SelectPage(1)
                PageID = myPDF.ExtractPageImage(1)
                ' The document is closed as soon as the image is taken; the extracted image is
                ' kept and used on its own.
                myPDF.CloseDocument()
                ' A zero id means no image came out of page 1, and the function returns False so
                ' the caller falls back to rendering.
                If PageID = 0 Then 'No extraction of TIF 

                    myImage.ClearGdPicture()
                    Exit Function

                End If


                Dim OutRes As Integer
                ' Non-numeric resolution text throws here, and the catch returns False.
                OutRes = System.Convert.ToInt32(cmbResolution2.Text)

                Dim DimWidth As Integer
                Dim DimHeight As Integer
                DimWidth = CInt(myImage.GetWidthInches(PageID))
                DimHeight = CInt(myImage.GetHeightInches(PageID))

                lblType.Text = "Dimensions: " + DimWidth.ToString + " by " + DimHeight.ToString + " inches"

                If isColor = True Then
                    errStatus = myImage.SaveAsJPEG(PageID, ReturnTIFFile)
                    myImage.TiffCloseMultiPageFile(PageID)
                    myImage.ReleaseGdPictureImage(PageID)

                Else
                    'pixelcount is height in inches * width in inches 
                    myImage.SetContrast(PageID, 255)
                    myImage.ConvertTo1BppAT(PageID, 255)
                    ' The single page is written as a one-page TIFF and released right after.
                    errStatus = myImage.TiffSaveAsMultiPageFile(PageID, ReturnTIFFile, TiffCompression.TiffCompressionCCITT4)
                    myImage.TiffCloseMultiPageFile(PageID)
                    myImage.ReleaseGdPictureImage(PageID)

                End If

            End If


            'Confirm extraction...Used for snapping or affine
            If IO.File.Exists(ReturnTIFFile) Then
                blnTIFSaved = True
                'View extracted TIF
                GdViewer1.SetLicenseNumberUpgrade("GDPICTURE_LICENSE_KEY_1", "GDPICTURE_LICENSE_KEY_2")
                GdViewer1.SilentMode = True
                Dim statResult As GdPictureStatus
                statResult = GdViewer1.DisplayFromFile(ReturnTIFFile)
                ' A display failure only warns the user; the result stays True because the file
                ' exists.
                If statResult <> GdPictureStatus.OK Then
                    MsgBox("Warning, this file cannot be displayed, but may have converted" _
                           + vbCrLf + "Please try a lower resolution")
                End If

                GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
                GdViewer1.Visible = True

            Else
                blnTIFSaved = False
            End If


            myImage.TiffCloseMultiPageFile(OutImage)
            myImage.ReleaseGdPictureImage(OutImage)
            ' Releases any images this converter still holds.
            myImage.ClearGdPicture()

            GDPicExtractTIF = blnTIFSaved
            Exit Function

        Catch ex As Exception

            ' Unlike the other two converters, this one fails silently, so the fallback chain
            ' moves on without a message box.
            GDPicExtractTIF = False
            Exit Function

        Finally
        End Try

    End Function

    ''' <summary>
    ''' Closes without touching the flag, so a successful earlier conversion is still attached by
    ''' FormClosed.
    ''' </summary>
    Private Sub ButtonX2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX2.Click
        Dim PDFFolder As String
        Try
            Dim FileToOpen As String = txtBoxPDFFile.Text
            PDFFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Me.Cursor = Cursors.Default
            Me.Close()

        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            Autodesk.AutoCAD.ApplicationServices.Core.Application. _
            ShowAlertDialog("The following exception was caught:" & vbLf + Ex.Message)
        Finally
        End Try
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Opens the page in the default browser. No Handles clause is shown, so this runs only if
        ' wired elsewhere.
        System.Diagnostics.Process.Start("http://www.syvanor.example/")
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        System.Diagnostics.Process.Start("http://www.bridavik.example/")
    End Sub

    Private Sub GdViewer1_PdfPasswordRequest(ByRef PassWord As String) Handles GdViewer1.PdfPasswordRequest
        ' Cancelling InputBox returns an empty string, which is then handed back as the password.
        mvarPassword = InputBox("PDF Password: ", "PDF Password Request")
        PassWord = mvarPassword
    End Sub


    ''' <summary>
    ''' Clearing the flag before closing stops FormClosed from attaching anything.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Cursor = Cursors.Default
        blnTIFSaved = False
        Me.Close()
    End Sub

    Private Sub HomeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HomeToolStripMenuItem.Click
        System.Diagnostics.Process.Start("http://www.bridavik.example/")
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ' Shown modally, so this form waits until the About box closes.
        Dim frmVersion1 = New frmAbout1
        frmVersion1.ShowDialog()
    End Sub

    ''' <summary>
    ''' Deletes every file directly in the user's temp folder whose lower-cased path contains a
    ''' backslash followed by the converters' file prefix. The match ignores case, and subfolders
    ''' are not searched. This includes the image just converted, so a later attach may find no
    ''' file. A locked file is left in place and the purge goes on.
    ''' </summary>
    Private Sub PurgeImagesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PurgeImagesToolStripMenuItem.Click

        Dim guidString As String = System.Guid.NewGuid.ToString()
        Dim tempFolderName As String = System.IO.Path.GetTempPath()
        Dim msgry As MsgBoxResult
        ' Nothing is deleted unless the user answers Yes.
        msgry = MsgBox("OK to delete temporary TIF Images?", vbYesNo)
        If msgry = MsgBoxResult.Yes Then

            For Each foundFile As String In My.Computer.FileSystem.GetFiles(tempFolderName)
                If InStr(LCase(foundFile), "\bridavik-") > 0 Then
                    ' Only IOException is caught; any other exception from Delete ends the loop
                    ' and leaves the remaining files in place.
                    Try
                        File.Delete(foundFile)
                    Catch ex As IOException
                    End Try

                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Treats OutputFilePath as an already converted image. It marks that path for attachment,
    ''' shows it, and turns on preview mode, so btnOpen_Click then just closes the form. No Handles
    ''' clause is shown for it.
    ''' </summary>
    Private Sub btnPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim isSuccess As Boolean
        Dim stat As Integer
        Dim PDFPath As String = txtBoxPDFFile.Text
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim PDFFolder As String
            PDFFolder = System.IO.Path.GetTempPath
            Dim BRIDAVIKSubFolder As String
            Dim guidString As String = System.Guid.NewGuid.ToString()
            BRIDAVIKSubFolder = guidString

            Dim myDate As Date
            Dim DateString As String
            Dim TimeString As String
            Dim M1 As String
            Dim D1 As String

            myDate = Now
            isSuccess = False
            If Month(myDate) < 10 Then
                M1 = "0" & Month(myDate)
            Else
                M1 = Month(myDate)
            End If
            If DateAndTime.Day(myDate) < 10 Then
                D1 = "0" & DateAndTime.Day(myDate)
            Else
                D1 = DateAndTime.Day(myDate)
            End If

            DateString = CStr(Year(myDate)) + "-" + M1 + "-" + D1
            TimeString = Format$(Now, "HHmmssfff")

            Try
                ' Nothing in this block can throw, so isSuccess is always True here.
                isSuccess = True

            Catch myex As Exception
                MsgBox("Please try reducing the output resolution" + vbCrLf + Err.Description)
                Me.Cursor = Cursors.Default
                isSuccess = False
            End Try

            ' The flag and path are set before the existence check below, so they stay set even
            ' when that check fails and the method exits.
            blnTIFSaved = True
            TIFOutFile = OutputFilePath

            If isSuccess = True Then
                If IO.File.Exists(OutputFilePath) = False Then
                    MsgBox("This file failed to convert to TIF, please try reducing the output resolution", vbOKOnly)
                    Exit Sub
                End If
                ' From here on, Form1_Load and btnOpen_Click skip conversion.
                blnPreview = True

                stat = GdViewer1.DisplayFromFile(OutputFilePath)
                GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer

            Else
                blnTIFSaved = False
                ' Disables the plain close button on the failure path.
                ButtonX2.Enabled = False

            End If

            Me.Cursor = Cursors.Default

            Exit Sub
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox("Please try reducing the output resolution" + vbCrLf + Err.Description)
            Me.Cursor = Cursors.Default
            isSuccess = False
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Uses pdf2tif.dll to extract the PDF into a timestamped TIFF in the temp folder. It sets the
    ''' key and four options on every call before extracting. When the file appears, it loads the
    ''' file into memory, inverts the in-memory copy if black pixels outnumber white ones, and
    ''' displays that copy. Returns blnTIFSaved. If pdf2tif.dll cannot be loaded, the exception
    ''' lands in the catch, and the caller moves on to the GdPicture converters.
    ''' </summary>
    Private Function VeryPDFExtractTif(ByVal inPDF As String, ByVal iscolor As Boolean) As Boolean

        Try
            Dim PDFFolder As String
            Dim FileToOpen As String = txtBoxPDFFile.Text
            PDFFolder = System.IO.Path.GetTempPath
            Dim BRIDAVIKSubFolder As String

            Dim blnBRIDAVIK As Boolean = False
            'Start ExtractTIF
            Dim myDate As Date
            Dim DateString As String
            Dim TimeString As String
            Dim ReturnTIFFile As String


            myDate = Now()
            VeryPDFExtractTif = False
            Dim myImage As New GdPicture.GdPictureImaging
            Dim M1 As String
            Dim D1 As String


            If Month(myDate) < 10 Then
                M1 = "0" & Month(myDate)
            Else
                M1 = Month(myDate)
            End If
            If DateAndTime.Day(myDate) < 10 Then
                D1 = "0" & DateAndTime.Day(myDate)
            Else
                D1 = DateAndTime.Day(myDate)
            End If

            DateString = CStr(Year(myDate)) + "-" + M1 + "-" + D1
            TimeString = Format$(Now, "HHmmssfff")
            ReturnTIFFile = PDFFolder & "BRIDAVIK-" & DateString + "-" & TimeString & ".tif"
            TIFOutFile = ReturnTIFFile
            Dim I1 As Integer
            Dim PageNumber As Integer
            Dim OutImage As Integer

            OutImage = 0
            PageNumber = 0
            blnTIFSaved = False

            'Start new style code
            'PDFExtractToTIFF_SetLicenseKey must be called before PDFExtractToTIFF.
            'Call this code once in your program.
            Dim thekey, theValue As String

            ' The key and the options are set on every call, not just once per session.
            thekey = "VERYPDF_LICENSE_KEY"

            PDFExtractToTIFF_SetLicenseKey(thekey)

            thekey = "RemoveThumbnail"
            theValue = "1"
            PDFExtractToTIFF_SetOptions(thekey, theValue)


            thekey = "ExportJPG"
            theValue = "1"
            PDFExtractToTIFF_SetOptions(thekey, theValue)

            thekey = "AutoMergeStrips"
            theValue = "1"
            PDFExtractToTIFF_SetOptions(thekey, theValue)

            thekey = "AutoInvertBWImage"
            theValue = "1"
            PDFExtractToTIFF_SetOptions(thekey, theValue)


            Dim ownerpassword As String = ""
            Dim userpassword As String = ""

            ' Empty owner and user passwords are passed; the password typed at the viewer prompt
            ' is not forwarded to this call.
            PDFExtractToTIFF(inPDF, ReturnTIFFile, 1, ownerpassword, userpassword)
            ' end new style code
            If IO.File.Exists(ReturnTIFFile) Then
                VeryPDFExtractTif = True
                blnTIFSaved = True

                'View extracted TIF
                GdViewer1.SetLicenseNumberUpgrade("GDPICTURE_LICENSE_KEY_1", "GDPICTURE_LICENSE_KEY_2")
                myImage.SetLicenseNumberUpgrade("GDPICTURE_LICENSE_KEY_1", "GDPICTURE_LICENSE_KEY_2")
                ' The TIFF is reloaded into a GdPicture image so its colours can be counted and
                ' shown.
                Dim imageID As Integer = myImage.CreateGdPictureImageFromFile(ReturnTIFFile)
                Dim iBlackCount As Double
                iBlackCount = myImage.CountColor(imageID, Color.Black)
                Dim iWhiteCount As Double
                iWhiteCount = myImage.CountColor(imageID, Color.White)
                ' For example, 600000 black pixels against 400000 white ones makes the image
                ' negative, so the viewer shows dark lines on a light background.
                If iBlackCount > iWhiteCount Then
                    ' Only the in-memory copy is inverted; the file on disk is not saved again, so
                    ' the attached image keeps the polarity pdf2tif.dll wrote.
                    myImage.FxNegative(imageID)
                End If

                GdViewer1.SilentMode = True
                Dim statResult As GdPictureStatus
                ' The viewer shows the possibly inverted in-memory image, not the file.
                statResult = GdViewer1.DisplayFromGdPictureImage(imageID)
                If statResult <> GdPictureStatus.OK Then
                    MsgBox("Warning, this file cannot be displayed, but may have converted" _
                           + vbCrLf + "Please try a lower resolution")
                End If

                GdViewer1.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
                GdViewer1.Visible = True

            Else
                blnTIFSaved = False
            End If


            VeryPDFExtractTif = blnTIFSaved


            Exit Function
        Catch ex As Exception

            ' If the exception comes after the file was found, the True already assigned is
            ' returned despite the message. Before that point, the False set at the start is
            ' returned.
            MsgBox(Err.Description)
            Exit Function

        Finally
        End Try

    End Function


End Class
