Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' The plug-in's start: the commands typed at the host's command line, each showing its form.
''' </summary>
Public Class Commands

    <CommandMethod("GPDF")>
    Public Shared Sub ImportPDF()
        Using form As New frmOpenPDF
            form.ShowDialog()
        End Using
    End Sub

    <CommandMethod("GBINARIZE")>
    Public Shared Sub BinarizeJPG()
        Using form As New frmBinarize
            form.ShowDialog()
        End Using
    End Sub

    <CommandMethod("GPDFLICENSE")>
    Public Shared Sub ShowLicense()
        Using form As New frmLicenseManager
            form.ShowDialog()
        End Using
    End Sub

    <CommandMethod("GTIF2PDF")>
    Public Shared Sub TIFToPDF()
        Using form As New frmSavePDF
            form.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' frmSaveTIF asks for the PDF name; on close it sends GSAVE to this TIFF, then GPDFSILENT.
    ''' </summary>
    <CommandMethod("GSAVEPDF")>
    Public Shared Sub SaveAsPDF()
        TIFOutFile = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.ChangeExtension(IO.Path.GetRandomFileName(), "tif"))
        Using form As New frmSaveTIF
            form.ShowDialog()
        End Using
    End Sub

    <CommandMethod("GPDFSILENT")>
    Public Shared Sub SavePDFSilent()
        Using form As New frmSavePDFSilent
            form.ShowDialog()
        End Using
    End Sub

End Class
