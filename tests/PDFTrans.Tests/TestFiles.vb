Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer
Imports UglyToad.PdfPig.Fonts.Standard14Fonts

''' <summary>Makes the input files the tests convert, in a fresh folder under the temp path.</summary>
Friend Module TestFiles
    Function NewFolder() As String
        ' A GUID keeps each folder unique; nothing in the module deletes it.
        Dim dir = Path.Combine(Path.GetTempPath(), "pdftrans-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>A photo-like JPEG: a gradient with a dark disc.</summary>
    Function Jpeg(width As Integer, height As Integer) As Byte()
        ' The picture is a white field with 4-pixel vertical lines over its top third and a black
        ' ellipse, saved as JPEG bytes in memory.
        Using bmp As New Bitmap(width, height), g = Graphics.FromImage(bmp), ms As New MemoryStream()
            g.Clear(Color.White)
            For x = 0 To width - 1 Step 4
                ' Red rises with x by integer division: at width 40, x=20 gives 20*255\40 = 127.
                Using p As New Pen(Color.FromArgb(255, x * 255 \ width, 128, 200), 4)
                    g.DrawLine(p, x, 0, x, height \ 3)
                End Using
            Next
            g.FillEllipse(Brushes.Black, width \ 4, height \ 2, width \ 3, height \ 3)
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>An 8-bit greyscale image (a left-to-right gradient), which libgdiplus loads as indexed.</summary>
    Function GreyPng(path As String, width As Integer, height As Integer) As String
        Using bmp As New Bitmap(width, height, Imaging.PixelFormat.Format8bppIndexed)
            Dim palette = bmp.Palette
            For i = 0 To 255
                palette.Entries(i) = Color.FromArgb(i, i, i)
            Next
            bmp.Palette = palette
            Dim data = bmp.LockBits(New Rectangle(0, 0, width, height), Imaging.ImageLockMode.WriteOnly, bmp.PixelFormat)
            ' Rows are padded to Stride bytes, so the buffer covers stride times height.
            Dim pixels(data.Stride * height - 1) As Byte
            For i = 0 To pixels.Length - 1
                ' Each byte's grey depends on its column within the stride: with a stride of 40,
                ' byte 20 gives 127.
                pixels(i) = CByte((i Mod data.Stride) * 255 \ data.Stride)
            Next
            Runtime.InteropServices.Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
            bmp.UnlockBits(data)
            bmp.Save(path, Imaging.ImageFormat.Png)
        End Using
        Return path
    End Function

    ''' <summary>A letter-size PDF: each page holds text, and page 1 also an embedded JPEG when asked.</summary>
    Function Pdf(path As String, pages As Integer, withImage As Boolean) As String
        Dim builder As New PdfDocumentBuilder()
        Dim font = builder.AddStandard14Font(Standard14Font.Helvetica)
        For i = 1 To pages
            ' 612 by 792 points is US letter at 72 points per inch.
            Dim page = builder.AddPage(612, 792)
            page.AddText("Page " & i & " of a drawing", 24, New PdfPoint(72, 700), font)
            page.DrawRectangle(New PdfPoint(72, 300), 300, 200, 3)
            ' The JPEG is 400 by 300 pixels and fills a 400 by 300 point box, from (72,72) to
            ' (472,372).
            If withImage AndAlso i = 1 Then page.AddJpeg(Jpeg(400, 300), New PdfRectangle(72, 72, 472, 372))
        Next
        File.WriteAllBytes(path, builder.Build())
        Return path
    End Function
End Module
