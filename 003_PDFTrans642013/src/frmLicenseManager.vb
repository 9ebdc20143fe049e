' Shows the stored serial number when the form opens, checks a typed license key for a hyphen, and
' can save the trimmed key to a license file beside the program. Closing reports Cancel to the
' caller.
Imports System.IO

Public Class frmLicenseManager


    Private Sub frmLicenseManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Reads SerialNumber from section 1 of the PlantListPro registry settings, falling
            ' back to "nonreg" when nothing is stored.
            txtSiteID.Text = GetSetting("PlantListPro", 1, "SerialNumber", "nonreg")
            Me.cmdUpdateLicense.Visible = True

        Catch ex As Exception
            ' On failure the key entry controls are shown so a key can still be typed.
            Me.lblEnter.Visible = True
            Me.txtLicenseKey.Visible = True
            Me.cmdUpdateLicense.Visible = True
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub cmdApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Blank or whitespace-only input is ignored silently, and any text containing a hyphen
        ' passes, e.g. "AB-12".
        If Trim(txtLicenseKey.Text) = "" Then
            Exit Sub
        Else
            If InStr(txtLicenseKey.Text, "-") <= 0 Then
                MsgBox("Invalid License key.", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If
        Try
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Function WriteLicenseFile() As Boolean
        Dim strFilePath As String = System.AppDomain.CurrentDomain.BaseDirectory + "\PlantListPro.lic"
        Dim sw As System.IO.StreamWriter
        Try
            ' StreamWriter(path) creates the file or truncates an existing one, so each save
            ' replaces the previous key.
            sw = New StreamWriter(strFilePath)
            sw.Write(Trim(Me.txtLicenseKey.Text()))
            sw.Close()
            Return True

        Catch ex As Exception
            ' Failures such as a read-only folder are reported here and signalled to the caller by
            ' returning False.
            MsgBox("Error Writing License File." & vbNewLine & _
                   Err.Description, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click

        ' Setting DialogResult closes a modally shown form and reports Cancel to the code that
        ' opened it.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub


End Class
