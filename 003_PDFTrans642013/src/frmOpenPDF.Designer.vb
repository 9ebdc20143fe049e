<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOpenPDF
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOpenPDF))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ButtonX2 = New DevComponents.DotNetBar.ButtonX()
        Me.ButtonX3 = New DevComponents.DotNetBar.ButtonX()
        Me.txtBoxPDFFile = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.ProgressBarX1 = New DevComponents.DotNetBar.Controls.ProgressBarX()
        Me.GdViewer1 = New GdPicture.GdViewer()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.lblDarken = New System.Windows.Forms.Label()
        Me.lblLighten = New System.Windows.Forms.Label()
        Me.lblBlackCount = New System.Windows.Forms.Label()
        Me.lblBitCount = New System.Windows.Forms.Label()
        Me.lblPageCount = New System.Windows.Forms.Label()
        Me.lblType = New System.Windows.Forms.Label()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.sldContrast = New DevComponents.DotNetBar.Controls.Slider()
        Me.btnExit = New DevComponents.DotNetBar.ButtonX()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.btnOpen = New DevComponents.DotNetBar.ButtonX()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.PurgeImagesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HomeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbResolution2 = New System.Windows.Forms.ComboBox()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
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
        'ButtonX2
        '
        Me.ButtonX2.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX2.ColorTable = CType(3, DevComponents.DotNetBar.eButtonColor)
        Me.ButtonX2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonX2.Location = New System.Drawing.Point(24, 220)
        Me.ButtonX2.Name = "ButtonX2"
        Me.ButtonX2.Size = New System.Drawing.Size(124, 28)
        Me.ButtonX2.TabIndex = 11
        Me.ButtonX2.Text = "Attach"
        '
        'ButtonX3
        '
        Me.ButtonX3.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX3.ColorTable = CType(3, DevComponents.DotNetBar.eButtonColor)
        Me.ButtonX3.Location = New System.Drawing.Point(541, 13)
        Me.ButtonX3.Name = "ButtonX3"
        Me.ButtonX3.Size = New System.Drawing.Size(56, 25)
        Me.ButtonX3.TabIndex = 12
        Me.ButtonX3.Text = "Browse"
        Me.ButtonX3.Visible = False
        '
        'txtBoxPDFFile
        '
        '
        '
        '
        Me.txtBoxPDFFile.Border.Class = "TextBoxBorder"
        Me.txtBoxPDFFile.Location = New System.Drawing.Point(70, 18)
        Me.txtBoxPDFFile.Name = "txtBoxPDFFile"
        Me.txtBoxPDFFile.Size = New System.Drawing.Size(524, 20)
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
        'GdViewer1
        '
        Me.GdViewer1.AnimateGIF = False
        Me.GdViewer1.BackColor = System.Drawing.Color.Black
        Me.GdViewer1.BackgroundImage = Nothing
        Me.GdViewer1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.GdViewer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.GdViewer1.ContinuousViewMode = True
        Me.GdViewer1.Cursor = System.Windows.Forms.Cursors.Default
        Me.GdViewer1.DisplayQuality = CType(4, GdPicture.DisplayQuality)
        Me.GdViewer1.DisplayQualityAuto = False
        Me.GdViewer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GdViewer1.DocumentAlignment = GdPicture.ViewerDocumentAlignment.DocumentAlignmentMiddleCenter
        Me.GdViewer1.DocumentPosition = GdPicture.ViewerDocumentPosition.DocumentPositionMiddleCenter
        Me.GdViewer1.EnableMenu = True
        Me.GdViewer1.EnableMouseWheel = True
        Me.GdViewer1.ForceScrollBars = False
        Me.GdViewer1.ForceTemporaryModeForImage = False
        Me.GdViewer1.ForceTemporaryModeForPDF = False
        Me.GdViewer1.ForeColor = System.Drawing.Color.Black
        Me.GdViewer1.Gamma = 1!
        Me.GdViewer1.HQAnnotationRendering = True
        Me.GdViewer1.IgnoreDocumentResolution = False
        Me.GdViewer1.KeepDocumentPosition = False
        Me.GdViewer1.Location = New System.Drawing.Point(0, 0)
        Me.GdViewer1.LockViewer = False
        Me.GdViewer1.MouseButtonForMouseMode = CType(1, GdPicture.MouseButton)
        Me.GdViewer1.MouseMode = CType(2, GdPicture.ViewerMouseMode)
        Me.GdViewer1.MouseWheelMode = GdPicture.ViewerMouseWheelMode.MouseWheelModeZoom
        Me.GdViewer1.Name = "GdViewer1"
        Me.GdViewer1.OptimizeDrawingSpeed = False
        Me.GdViewer1.PdfDisplayFormField = True
        Me.GdViewer1.PdfEnableLinks = True
        Me.GdViewer1.PDFShowDialogForPassword = True
        Me.GdViewer1.RectBorderColor = System.Drawing.Color.Black
        Me.GdViewer1.RectBorderSize = 1
        Me.GdViewer1.RectIsEditable = True
        Me.GdViewer1.RegionsAreEditable = True
        Me.GdViewer1.ScrollBars = True
        Me.GdViewer1.ScrollLargeChange = CType(50, Short)
        Me.GdViewer1.ScrollSmallChange = CType(1, Short)
        Me.GdViewer1.SilentMode = True
        Me.GdViewer1.Size = New System.Drawing.Size(458, 387)
        Me.GdViewer1.TabIndex = 24
        Me.GdViewer1.Zoom = 1R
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
        Me.SplitContainer1.Panel1.Controls.Add(Me.LabelX3)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label4)
        Me.SplitContainer1.Panel1.Controls.Add(Me.PictureBox2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.LabelX2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmbResolution2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblDarken)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblLighten)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblBlackCount)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblBitCount)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblPageCount)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblType)
        Me.SplitContainer1.Panel1.Controls.Add(Me.LabelX1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.sldContrast)
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnExit)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ButtonX2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.GdViewer1)
        Me.SplitContainer1.Size = New System.Drawing.Size(640, 387)
        Me.SplitContainer1.SplitterDistance = 178
        Me.SplitContainer1.TabIndex = 25
        '
        'LabelX2
        '
        Me.LabelX2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX2.Location = New System.Drawing.Point(17, 249)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(85, 22)
        Me.LabelX2.TabIndex = 36
        Me.LabelX2.Text = "Resolution"
        Me.LabelX2.Visible = False
        '
        'lblDarken
        '
        Me.lblDarken.AutoSize = True
        Me.lblDarken.Location = New System.Drawing.Point(134, 326)
        Me.lblDarken.Name = "lblDarken"
        Me.lblDarken.Size = New System.Drawing.Size(42, 13)
        Me.lblDarken.TabIndex = 34
        Me.lblDarken.Text = "Darken"
        Me.lblDarken.Visible = False
        '
        'lblLighten
        '
        Me.lblLighten.AutoSize = True
        Me.lblLighten.Location = New System.Drawing.Point(14, 326)
        Me.lblLighten.Name = "lblLighten"
        Me.lblLighten.Size = New System.Drawing.Size(42, 13)
        Me.lblLighten.TabIndex = 33
        Me.lblLighten.Text = "Lighten"
        Me.lblLighten.Visible = False
        '
        'lblBlackCount
        '
        Me.lblBlackCount.AutoSize = True
        Me.lblBlackCount.Location = New System.Drawing.Point(85, 310)
        Me.lblBlackCount.Name = "lblBlackCount"
        Me.lblBlackCount.Size = New System.Drawing.Size(63, 13)
        Me.lblBlackCount.TabIndex = 32
        Me.lblBlackCount.Text = "DarkPixels: "
        Me.lblBlackCount.Visible = False
        '
        'lblBitCount
        '
        Me.lblBitCount.AutoSize = True
        Me.lblBitCount.Location = New System.Drawing.Point(6, 310)
        Me.lblBitCount.Name = "lblBitCount"
        Me.lblBitCount.Size = New System.Drawing.Size(50, 13)
        Me.lblBitCount.TabIndex = 31
        Me.lblBitCount.Text = "BitCount:"
        Me.lblBitCount.Visible = False
        '
        'lblPageCount
        '
        Me.lblPageCount.AutoSize = True
        Me.lblPageCount.Location = New System.Drawing.Point(57, 313)
        Me.lblPageCount.Name = "lblPageCount"
        Me.lblPageCount.Size = New System.Drawing.Size(40, 13)
        Me.lblPageCount.TabIndex = 30
        Me.lblPageCount.Text = "Pages:"
        Me.lblPageCount.Visible = False
        '
        'lblType
        '
        Me.lblType.AutoSize = True
        Me.lblType.Location = New System.Drawing.Point(114, 289)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(34, 13)
        Me.lblType.TabIndex = 29
        Me.lblType.Text = "Type:"
        Me.lblType.Visible = False
        '
        'LabelX1
        '
        Me.LabelX1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX1.Location = New System.Drawing.Point(12, 280)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(85, 22)
        Me.LabelX1.TabIndex = 27
        Me.LabelX1.Text = "Contrast"
        Me.LabelX1.Visible = False
        '
        'sldContrast
        '
        Me.sldContrast.Location = New System.Drawing.Point(0, 303)
        Me.sldContrast.Maximum = 255
        Me.sldContrast.Name = "sldContrast"
        Me.sldContrast.Size = New System.Drawing.Size(160, 20)
        Me.sldContrast.Step = 5
        Me.sldContrast.TabIndex = 26
        Me.sldContrast.Value = 100
        Me.sldContrast.Visible = False
        '
        'btnExit
        '
        Me.btnExit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnExit.ColorTable = CType(3, DevComponents.DotNetBar.eButtonColor)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(24, 342)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(124, 28)
        Me.btnExit.TabIndex = 24
        Me.btnExit.Text = "Exit"
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 24)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnOpen)
        Me.SplitContainer2.Panel1.Controls.Add(Me.txtBoxPDFFile)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer2.Panel1.Controls.Add(Me.ProgressBarX1)
        Me.SplitContainer2.Panel1.Controls.Add(Me.ButtonX3)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer1)
        Me.SplitContainer2.Size = New System.Drawing.Size(640, 449)
        Me.SplitContainer2.SplitterDistance = 58
        Me.SplitContainer2.TabIndex = 26
        '
        'btnOpen
        '
        Me.btnOpen.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnOpen.ColorTable = CType(3, DevComponents.DotNetBar.eButtonColor)
        Me.btnOpen.Location = New System.Drawing.Point(479, 12)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(78, 25)
        Me.btnOpen.TabIndex = 16
        Me.btnOpen.Text = "Open"
        Me.btnOpen.Visible = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PurgeImagesToolStripMenuItem, Me.HomeToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(640, 24)
        Me.MenuStrip1.TabIndex = 27
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'PurgeImagesToolStripMenuItem
        '
        Me.PurgeImagesToolStripMenuItem.Name = "PurgeImagesToolStripMenuItem"
        Me.PurgeImagesToolStripMenuItem.Size = New System.Drawing.Size(91, 20)
        Me.PurgeImagesToolStripMenuItem.Text = "Purge Images"
        '
        'HomeToolStripMenuItem
        '
        Me.HomeToolStripMenuItem.Name = "HomeToolStripMenuItem"
        Me.HomeToolStripMenuItem.Size = New System.Drawing.Size(52, 20)
        Me.HomeToolStripMenuItem.Text = "Home"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(52, 20)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(17, 52)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(153, 105)
        Me.PictureBox2.TabIndex = 38
        Me.PictureBox2.TabStop = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(31, 10)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(117, 25)
        Me.Label4.TabIndex = 39
        Me.Label4.Text = "PDFTrans"
        '
        'cmbResolution2
        '
        Me.cmbResolution2.FormattingEnabled = True
        Me.cmbResolution2.Items.AddRange(New Object() {"100", "150", "200", "300", "400"})
        Me.cmbResolution2.Location = New System.Drawing.Point(70, 271)
        Me.cmbResolution2.Name = "cmbResolution2"
        Me.cmbResolution2.Size = New System.Drawing.Size(60, 21)
        Me.cmbResolution2.TabIndex = 35
        Me.cmbResolution2.Text = "200"
        Me.cmbResolution2.Visible = False
        '
        'LabelX3
        '
        Me.LabelX3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX3.Location = New System.Drawing.Point(-14, 172)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(206, 43)
        Me.LabelX3.TabIndex = 40
        Me.LabelX3.Text = "A BRIDAVIK Product" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Powered by: LanmeRix"
        Me.LabelX3.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'frmOpenPDF
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.LightGray
        Me.ClientSize = New System.Drawing.Size(640, 473)
        Me.Controls.Add(Me.SplitContainer2)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmOpenPDF"
        Me.Text = "PDF Importer"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ButtonX2 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ButtonX3 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtBoxPDFFile As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents ProgressBarX1 As DevComponents.DotNetBar.Controls.ProgressBarX
    Friend WithEvents GdViewer1 As GdPicture.GdViewer
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents btnExit As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnOpen As DevComponents.DotNetBar.ButtonX
    Friend WithEvents sldContrast As DevComponents.DotNetBar.Controls.Slider
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents PurgeImagesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HomeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblPageCount As System.Windows.Forms.Label
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents lblBlackCount As System.Windows.Forms.Label
    Friend WithEvents lblBitCount As System.Windows.Forms.Label
    Friend WithEvents lblDarken As System.Windows.Forms.Label
    Friend WithEvents lblLighten As System.Windows.Forms.Label
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents cmbResolution2 As System.Windows.Forms.ComboBox

End Class
