<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLicenseManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSiteId = New System.Windows.Forms.Label
        Me.txtSiteID = New System.Windows.Forms.TextBox
        Me.lblEnter = New System.Windows.Forms.Label
        Me.txtLicenseKey = New System.Windows.Forms.TextBox
        Me.cmdClose = New System.Windows.Forms.Button
        Me.cmdUpdateLicense = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.lblTrialAddon = New System.Windows.Forms.Label
        Me.lblAddon = New System.Windows.Forms.Label
        Me.lblOrderID = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSiteId
        '
        Me.lblSiteId.AutoSize = True
        Me.lblSiteId.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSiteId.ForeColor = System.Drawing.Color.Black
        Me.lblSiteId.Location = New System.Drawing.Point(39, 20)
        Me.lblSiteId.Name = "lblSiteId"
        Me.lblSiteId.Size = New System.Drawing.Size(219, 16)
        Me.lblSiteId.TabIndex = 0
        Me.lblSiteId.Text = "Your PDFImage Serial number Is:"
        '
        'txtSiteID
        '
        Me.txtSiteID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSiteID.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSiteID.ForeColor = System.Drawing.Color.Black
        Me.txtSiteID.Location = New System.Drawing.Point(76, 39)
        Me.txtSiteID.Name = "txtSiteID"
        Me.txtSiteID.Size = New System.Drawing.Size(427, 26)
        Me.txtSiteID.TabIndex = 1
        '
        'lblEnter
        '
        Me.lblEnter.AutoSize = True
        Me.lblEnter.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEnter.ForeColor = System.Drawing.Color.Black
        Me.lblEnter.Location = New System.Drawing.Point(30, 146)
        Me.lblEnter.Name = "lblEnter"
        Me.lblEnter.Size = New System.Drawing.Size(162, 16)
        Me.lblEnter.TabIndex = 2
        Me.lblEnter.Text = "Enter Your License Key: "
        Me.lblEnter.Visible = False
        '
        'txtLicenseKey
        '
        Me.txtLicenseKey.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLicenseKey.ForeColor = System.Drawing.Color.Black
        Me.txtLicenseKey.Location = New System.Drawing.Point(33, 174)
        Me.txtLicenseKey.Name = "txtLicenseKey"
        Me.txtLicenseKey.Size = New System.Drawing.Size(287, 22)
        Me.txtLicenseKey.TabIndex = 3
        Me.txtLicenseKey.Visible = False
        '
        'cmdClose
        '
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.ForeColor = System.Drawing.Color.Black
        Me.cmdClose.Location = New System.Drawing.Point(265, 102)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(130, 35)
        Me.cmdClose.TabIndex = 7
        Me.cmdClose.Text = "Continue Trial"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdUpdateLicense
        '
        Me.cmdUpdateLicense.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdateLicense.ForeColor = System.Drawing.Color.Black
        Me.cmdUpdateLicense.Location = New System.Drawing.Point(76, 102)
        Me.cmdUpdateLicense.Name = "cmdUpdateLicense"
        Me.cmdUpdateLicense.Size = New System.Drawing.Size(150, 35)
        Me.cmdUpdateLicense.TabIndex = 9
        Me.cmdUpdateLicense.Text = "Purchase License"
        Me.cmdUpdateLicense.UseVisualStyleBackColor = True
        Me.cmdUpdateLicense.Visible = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblTrialAddon)
        Me.GroupBox2.Controls.Add(Me.lblAddon)
        Me.GroupBox2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(12, 264)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(399, 65)
        Me.GroupBox2.TabIndex = 10
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Add-on"
        Me.GroupBox2.Visible = False
        '
        'lblTrialAddon
        '
        Me.lblTrialAddon.AutoSize = True
        Me.lblTrialAddon.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTrialAddon.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblTrialAddon.Location = New System.Drawing.Point(118, 28)
        Me.lblTrialAddon.Name = "lblTrialAddon"
        Me.lblTrialAddon.Size = New System.Drawing.Size(94, 18)
        Me.lblTrialAddon.TabIndex = 1
        Me.lblTrialAddon.Text = "Trial Add On"
        '
        'lblAddon
        '
        Me.lblAddon.AutoSize = True
        Me.lblAddon.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddon.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblAddon.Location = New System.Drawing.Point(30, 28)
        Me.lblAddon.Name = "lblAddon"
        Me.lblAddon.Size = New System.Drawing.Size(53, 18)
        Me.lblAddon.TabIndex = 0
        Me.lblAddon.Text = "Addon"
        '
        'lblOrderID
        '
        Me.lblOrderID.AutoSize = True
        Me.lblOrderID.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOrderID.Location = New System.Drawing.Point(142, 72)
        Me.lblOrderID.Name = "lblOrderID"
        Me.lblOrderID.Size = New System.Drawing.Size(77, 15)
        Me.lblOrderID.TabIndex = 11
        Me.lblOrderID.Text = "<Order ID>"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(42, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 16)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Order ID Is:"
        '
        'frmLicenseManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(528, 149)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblOrderID)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.cmdUpdateLicense)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.txtLicenseKey)
        Me.Controls.Add(Me.lblEnter)
        Me.Controls.Add(Me.txtSiteID)
        Me.Controls.Add(Me.lblSiteId)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLicenseManager"
        Me.Text = "PDF Image License Infomation"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSiteId As System.Windows.Forms.Label
    Friend WithEvents txtSiteID As System.Windows.Forms.TextBox
    Friend WithEvents lblEnter As System.Windows.Forms.Label
    Friend WithEvents txtLicenseKey As System.Windows.Forms.TextBox
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdUpdateLicense As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblTrialAddon As System.Windows.Forms.Label
    Friend WithEvents lblAddon As System.Windows.Forms.Label
    Friend WithEvents lblOrderID As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
