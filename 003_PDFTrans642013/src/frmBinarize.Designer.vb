<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBinarize
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBinarize))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ButtonX2 = New DevComponents.DotNetBar.ButtonX()
        Me.ButtonX3 = New DevComponents.DotNetBar.ButtonX()
        Me.txtBoxPDFFile = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.ProgressBarX1 = New DevComponents.DotNetBar.Controls.ProgressBarX()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.cmbResolution = New DevComponents.Editors.IntegerInput()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.GdViewer1 = New GdPicture.GdViewer()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.sldSensitivity = New DevComponents.DotNetBar.ScrollBar.HScrollBarAdv()
        Me.SLDtHRESHOLD = New DevComponents.DotNetBar.ScrollBar.HScrollBarAdv()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.Label2 = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbResolution, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Input file:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 223)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(57, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Threshold:"
        '
        'ButtonX2
        '
        Me.ButtonX2.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX2.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.ButtonX2.Location = New System.Drawing.Point(47, 300)
        Me.ButtonX2.Name = "ButtonX2"
        Me.ButtonX2.Size = New System.Drawing.Size(108, 32)
        Me.ButtonX2.TabIndex = 11
        Me.ButtonX2.Text = "Attach in GTX"
        '
        'ButtonX3
        '
        Me.ButtonX3.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX3.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.ButtonX3.Location = New System.Drawing.Point(457, 18)
        Me.ButtonX3.Name = "ButtonX3"
        Me.ButtonX3.Size = New System.Drawing.Size(56, 25)
        Me.ButtonX3.TabIndex = 12
        Me.ButtonX3.Text = "Browse"
        '
        'txtBoxPDFFile
        '
        Me.txtBoxPDFFile.Border.Class = "TextBoxBorder"
        Me.txtBoxPDFFile.Location = New System.Drawing.Point(70, 18)
        Me.txtBoxPDFFile.Name = "txtBoxPDFFile"
        Me.txtBoxPDFFile.Size = New System.Drawing.Size(367, 20)
        Me.txtBoxPDFFile.TabIndex = 13
        '
        'ProgressBarX1
        '
        Me.ProgressBarX1.Location = New System.Drawing.Point(211, 0)
        Me.ProgressBarX1.Name = "ProgressBarX1"
        Me.ProgressBarX1.Size = New System.Drawing.Size(158, 22)
        Me.ProgressBarX1.TabIndex = 15
        Me.ProgressBarX1.Text = "ProgressBarX1"
        Me.ProgressBarX1.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(20, 16)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(158, 99)
        Me.PictureBox1.TabIndex = 17
        Me.PictureBox1.TabStop = False
        '
        'cmbResolution
        '
        Me.cmbResolution.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.cmbResolution.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
        Me.cmbResolution.Increment = 100
        Me.cmbResolution.Location = New System.Drawing.Point(106, 111)
        Me.cmbResolution.MaxValue = 600
        Me.cmbResolution.MinValue = 200
        Me.cmbResolution.Name = "cmbResolution"
        Me.cmbResolution.ShowUpDown = True
        Me.cmbResolution.Size = New System.Drawing.Size(78, 20)
        Me.cmbResolution.TabIndex = 18
        Me.cmbResolution.Value = 200
        Me.cmbResolution.Visible = False
        '
        'PictureBox2
        '
        Me.PictureBox2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(33, 121)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(132, 82)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox2.TabIndex = 23
        Me.PictureBox2.TabStop = False
        '
        'GdViewer1
        '
        Me.GdViewer1.AnimateGIF = False
        Me.GdViewer1.BackColor = System.Drawing.Color.Black
        Me.GdViewer1.BackgroundImage = Nothing
        Me.GdViewer1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.GdViewer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.GdViewer1.ContinuousViewMode = True
        Me.GdViewer1.Cursor = System.Windows.Forms.Cursors.Default
        Me.GdViewer1.DisplayQuality = GdPicture.DisplayQuality.DisplayQualityBicubic
        Me.GdViewer1.DisplayQualityAuto = False
        Me.GdViewer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GdViewer1.DocumentAlignment = GdPicture.ViewerDocumentAlignment.DocumentAlignmentTopCenter
        Me.GdViewer1.DocumentPosition = GdPicture.ViewerDocumentPosition.DocumentPositionTopCenter
        Me.GdViewer1.EnableMenu = True
        Me.GdViewer1.EnableMouseWheel = True
        Me.GdViewer1.ForceScrollBars = False
        Me.GdViewer1.ForceTemporaryModeForImage = False
        Me.GdViewer1.ForceTemporaryModeForPDF = False
        Me.GdViewer1.ForeColor = System.Drawing.Color.Black
        Me.GdViewer1.Gamma = 1.0!
        Me.GdViewer1.IgnoreDocumentResolution = False
        Me.GdViewer1.KeepDocumentPosition = False
        Me.GdViewer1.Location = New System.Drawing.Point(0, 0)
        Me.GdViewer1.LockViewer = False
        Me.GdViewer1.MouseButtonForMouseMode = GdPicture.MouseButton.MouseButtonLeft
        Me.GdViewer1.MouseMode = GdPicture.ViewerMouseMode.MouseModePan
        Me.GdViewer1.MouseWheelMode = GdPicture.ViewerMouseWheelMode.MouseWheelModeDisabled
        Me.GdViewer1.Name = "GdViewer1"
        Me.GdViewer1.OptimizeDrawingSpeed = False
        Me.GdViewer1.PDFShowDialogForPassword = True
        Me.GdViewer1.RectBorderColor = System.Drawing.Color.Black
        Me.GdViewer1.RectBorderSize = 1
        Me.GdViewer1.RectIsEditable = True
        Me.GdViewer1.RegionsAreEditable = True
        Me.GdViewer1.ScrollBars = True
        Me.GdViewer1.ScrollLargeChange = CType(50, Short)
        Me.GdViewer1.ScrollSmallChange = CType(1, Short)
        Me.GdViewer1.SilentMode = True
        Me.GdViewer1.Size = New System.Drawing.Size(447, 344)
        Me.GdViewer1.TabIndex = 24
        Me.GdViewer1.Zoom = 1.0R
        Me.GdViewer1.ZoomCenterAtMousePosition = False
        Me.GdViewer1.ZoomMode = GdPicture.ViewerZoomMode.ZoomMode100
        Me.GdViewer1.ZoomStep = 25
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.sldSensitivity)
        Me.SplitContainer1.Panel1.Controls.Add(Me.SLDtHRESHOLD)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ButtonX2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmbResolution)
        Me.SplitContainer1.Panel1.Controls.Add(Me.PictureBox2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label3)
        Me.SplitContainer1.Panel1.Controls.Add(Me.PictureBox1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.GdViewer1)
        Me.SplitContainer1.Size = New System.Drawing.Size(637, 344)
        Me.SplitContainer1.SplitterDistance = 186
        Me.SplitContainer1.TabIndex = 25
        '
        'sldSensitivity
        '
        Me.sldSensitivity.Appearance = DevComponents.DotNetBar.eScrollBarAppearance.ApplicationScroll
        Me.sldSensitivity.Cursor = System.Windows.Forms.Cursors.VSplit
        Me.sldSensitivity.Location = New System.Drawing.Point(80, 249)
        Me.sldSensitivity.Name = "sldSensitivity"
        Me.sldSensitivity.Size = New System.Drawing.Size(85, 32)
        Me.sldSensitivity.TabIndex = 25
        '
        'SLDtHRESHOLD
        '
        Me.SLDtHRESHOLD.Appearance = DevComponents.DotNetBar.eScrollBarAppearance.ApplicationScroll
        Me.SLDtHRESHOLD.Cursor = System.Windows.Forms.Cursors.VSplit
        Me.SLDtHRESHOLD.Location = New System.Drawing.Point(70, 215)
        Me.SLDtHRESHOLD.Name = "SLDtHRESHOLD"
        Me.SLDtHRESHOLD.Size = New System.Drawing.Size(92, 28)
        Me.SLDtHRESHOLD.TabIndex = 24
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.txtBoxPDFFile)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer2.Panel1.Controls.Add(Me.ProgressBarX1)
        Me.SplitContainer2.Panel1.Controls.Add(Me.ButtonX3)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer1)
        Me.SplitContainer2.Size = New System.Drawing.Size(637, 401)
        Me.SplitContainer2.SplitterDistance = 53
        Me.SplitContainer2.TabIndex = 26
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 258)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 13)
        Me.Label2.TabIndex = 26
        Me.Label2.Text = "Sensitivity:"
        '
        'frmBinarize
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.LightBlue
        Me.ClientSize = New System.Drawing.Size(637, 401)
        Me.Controls.Add(Me.SplitContainer2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmBinarize"
        Me.Text = "PDF Importer (www.vendor.example)"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbResolution, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ButtonX2 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ButtonX3 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtBoxPDFFile As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents ProgressBarX1 As DevComponents.DotNetBar.Controls.ProgressBarX
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents cmbResolution As DevComponents.Editors.IntegerInput
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents GdViewer1 As GdPicture.GdViewer
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents sldSensitivity As DevComponents.DotNetBar.ScrollBar.HScrollBarAdv
    Friend WithEvents SLDtHRESHOLD As DevComponents.DotNetBar.ScrollBar.HScrollBarAdv
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
