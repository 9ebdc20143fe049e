''' <summary>
''' The About box: product name, version, OK.
''' </summary>
Public Class frmAbout1
    Inherits Form

    Friend WithEvents lblProduct As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents btnOK As Button

    Public Sub New()
        ' Name and version come from the assembly that contains this form, so they follow that
        ' DLL's build settings and need no editing here.
        Dim asmName = GetType(frmAbout1).Assembly.GetName()
        lblProduct = New Label With {.Text = "PDFTrans (" & asmName.Name & ")", .AutoSize = True, .Location = New Point(12, 12)}
        lblVersion = New Label With {.Text = "Version " & asmName.Version.ToString(), .AutoSize = True, .Location = New Point(12, 36)}
        ' Setting DialogResult to OK lets a click close the modal dialog without a Click handler;
        ' AcceptButton below also makes Enter press it.
        btnOK = New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(197, 64)}
        Me.Text = "About PDFTrans"
        Me.ClientSize = New Size(284, 99)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.AcceptButton = btnOK
        Me.Controls.AddRange(New Control() {lblProduct, lblVersion, btnOK})
    End Sub
End Class
