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

End Class
