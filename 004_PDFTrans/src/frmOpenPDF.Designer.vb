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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOpenPDF))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtBoxPDFFile = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.btnConvert = New DevComponents.DotNetBar.ButtonX
        Me.btnVeryPDFExtract = New System.Windows.Forms.RadioButton
        Me.Label5 = New System.Windows.Forms.Label
        Me.btnGDRender = New System.Windows.Forms.RadioButton
        Me.btnGDExtract = New System.Windows.Forms.RadioButton
        Me.btnCete = New System.Windows.Forms.RadioButton
        Me.cmbResolution2 = New System.Windows.Forms.ComboBox
        Me.ButtonX1 = New DevComponents.DotNetBar.ButtonX
        Me.Label4 = New System.Windows.Forms.Label
        Me.chkIsColor = New DevComponents.DotNetBar.Controls.CheckBoxX
        Me.lblDarken = New System.Windows.Forms.Label
        Me.lblLighten = New System.Windows.Forms.Label
        Me.lblBlackCount = New System.Windows.Forms.Label
        Me.lblBitCount = New System.Windows.Forms.Label
        Me.lblPageCount = New System.Windows.Forms.Label
        Me.lblType = New System.Windows.Forms.Label
        Me.sldContrast = New DevComponents.DotNetBar.Controls.Slider
        Me.GdViewer1 = New GdPicture.GdViewer
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.btnBrowseDest = New DevComponents.DotNetBar.ButtonX
        Me.txtDestFile = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.Label2 = New System.Windows.Forms.Label
        Me.btnSource = New DevComponents.DotNetBar.ButtonX
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.PurgeImagesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HomeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.BalloonTip1 = New DevComponents.DotNetBar.BalloonTip
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.DarkBlue
        Me.Label1.Location = New System.Drawing.Point(14, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Input file:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Navy
        Me.Label3.Location = New System.Drawing.Point(37, 273)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(86, 16)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Resolution:"
        Me.Label3.Visible = False
        '
        'txtBoxPDFFile
        '
        '
        '
        '
        Me.txtBoxPDFFile.Border.Class = "TextBoxBorder"
        Me.txtBoxPDFFile.Location = New System.Drawing.Point(64, 11)
        Me.txtBoxPDFFile.Name = "txtBoxPDFFile"
        Me.txtBoxPDFFile.Size = New System.Drawing.Size(411, 20)
        Me.txtBoxPDFFile.TabIndex = 13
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
        Me.SplitContainer1.Panel1.Controls.Add(Me.LabelX1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.PictureBox2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnConvert)
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnVeryPDFExtract)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label5)
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnGDRender)
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnGDExtract)
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnCete)
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmbResolution2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ButtonX1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label4)
        Me.SplitContainer1.Panel1.Controls.Add(Me.chkIsColor)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label3)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblDarken)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblLighten)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblBlackCount)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblBitCount)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblPageCount)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblType)
        Me.SplitContainer1.Panel1.Controls.Add(Me.sldContrast)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.GdViewer1)
        Me.SplitContainer1.Size = New System.Drawing.Size(623, 359)
        Me.SplitContainer1.SplitterDistance = 226
        Me.SplitContainer1.TabIndex = 25
        '
        'LabelX1
        '
        Me.LabelX1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX1.Location = New System.Drawing.Point(18, 166)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(192, 43)
        Me.LabelX1.TabIndex = 27
        Me.LabelX1.Text = "A BRIDAVIK Product" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Powered by: LanmeRix"
        Me.LabelX1.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(40, 53)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(153, 105)
        Me.PictureBox2.TabIndex = 35
        Me.PictureBox2.TabStop = False
        '
        'btnConvert
        '
        Me.btnConvert.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnConvert.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnConvert.Enabled = False
        Me.btnConvert.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConvert.Location = New System.Drawing.Point(64, 227)
        Me.btnConvert.Name = "btnConvert"
        Me.btnConvert.Size = New System.Drawing.Size(99, 30)
        Me.btnConvert.TabIndex = 16
        Me.btnConvert.Text = "Convert"
        '
        'btnVeryPDFExtract
        '
        Me.btnVeryPDFExtract.AutoSize = True
        Me.btnVeryPDFExtract.Checked = True
        Me.btnVeryPDFExtract.Location = New System.Drawing.Point(15, 227)
        Me.btnVeryPDFExtract.Name = "btnVeryPDFExtract"
        Me.btnVeryPDFExtract.Size = New System.Drawing.Size(103, 17)
        Me.btnVeryPDFExtract.TabIndex = 41
        Me.btnVeryPDFExtract.TabStop = True
        Me.btnVeryPDFExtract.Text = "VeryPDF Extract"
        Me.btnVeryPDFExtract.UseVisualStyleBackColor = True
        Me.btnVeryPDFExtract.Visible = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(15, 313)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(49, 13)
        Me.Label5.TabIndex = 40
        Me.Label5.Text = "Contrast:"
        Me.Label5.Visible = False
        '
        'btnGDRender
        '
        Me.btnGDRender.AutoSize = True
        Me.btnGDRender.Location = New System.Drawing.Point(15, 206)
        Me.btnGDRender.Name = "btnGDRender"
        Me.btnGDRender.Size = New System.Drawing.Size(79, 17)
        Me.btnGDRender.TabIndex = 39
        Me.btnGDRender.Text = "GD Render"
        Me.btnGDRender.UseVisualStyleBackColor = True
        Me.btnGDRender.Visible = False
        '
        'btnGDExtract
        '
        Me.btnGDExtract.AutoSize = True
        Me.btnGDExtract.Location = New System.Drawing.Point(15, 185)
        Me.btnGDExtract.Name = "btnGDExtract"
        Me.btnGDExtract.Size = New System.Drawing.Size(77, 17)
        Me.btnGDExtract.TabIndex = 38
        Me.btnGDExtract.Text = "GD Extract"
        Me.btnGDExtract.UseVisualStyleBackColor = True
        Me.btnGDExtract.Visible = False
        '
        'btnCete
        '
        Me.btnCete.AutoSize = True
        Me.btnCete.Location = New System.Drawing.Point(15, 164)
        Me.btnCete.Name = "btnCete"
        Me.btnCete.Size = New System.Drawing.Size(85, 17)
        Me.btnCete.TabIndex = 37
        Me.btnCete.Text = "Cete Render"
        Me.btnCete.UseVisualStyleBackColor = True
        Me.btnCete.Visible = False
        '
        'cmbResolution2
        '
        Me.cmbResolution2.FormattingEnabled = True
        Me.cmbResolution2.Items.AddRange(New Object() {"100", "150", "200", "300", "400"})
        Me.cmbResolution2.Location = New System.Drawing.Point(139, 273)
        Me.cmbResolution2.Name = "cmbResolution2"
        Me.cmbResolution2.Size = New System.Drawing.Size(71, 21)
        Me.cmbResolution2.TabIndex = 35
        Me.cmbResolution2.Text = "200"
        Me.cmbResolution2.Visible = False
        '
        'ButtonX1
        '
        Me.ButtonX1.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX1.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.ButtonX1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonX1.Location = New System.Drawing.Point(64, 298)
        Me.ButtonX1.Name = "ButtonX1"
        Me.ButtonX1.Size = New System.Drawing.Size(99, 30)
        Me.ButtonX1.TabIndex = 36
        Me.ButtonX1.Text = "Exit"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(59, 2)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(117, 25)
        Me.Label4.TabIndex = 36
        Me.Label4.Text = "PDFTrans"
        '
        'chkIsColor
        '
        Me.chkIsColor.BackColor = System.Drawing.Color.Transparent
        Me.chkIsColor.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIsColor.Location = New System.Drawing.Point(100, 210)
        Me.chkIsColor.Name = "chkIsColor"
        Me.chkIsColor.Size = New System.Drawing.Size(110, 19)
        Me.chkIsColor.TabIndex = 25
        Me.chkIsColor.Text = "Open as Color"
        Me.chkIsColor.Visible = False
        '
        'lblDarken
        '
        Me.lblDarken.AutoSize = True
        Me.lblDarken.Location = New System.Drawing.Point(213, 166)
        Me.lblDarken.Name = "lblDarken"
        Me.lblDarken.Size = New System.Drawing.Size(42, 13)
        Me.lblDarken.TabIndex = 34
        Me.lblDarken.Text = "Darken"
        Me.lblDarken.Visible = False
        '
        'lblLighten
        '
        Me.lblLighten.AutoSize = True
        Me.lblLighten.Location = New System.Drawing.Point(45, 120)
        Me.lblLighten.Name = "lblLighten"
        Me.lblLighten.Size = New System.Drawing.Size(42, 13)
        Me.lblLighten.TabIndex = 33
        Me.lblLighten.Text = "Lighten"
        Me.lblLighten.Visible = False
        '
        'lblBlackCount
        '
        Me.lblBlackCount.AutoSize = True
        Me.lblBlackCount.Location = New System.Drawing.Point(108, 265)
        Me.lblBlackCount.Name = "lblBlackCount"
        Me.lblBlackCount.Size = New System.Drawing.Size(63, 13)
        Me.lblBlackCount.TabIndex = 32
        Me.lblBlackCount.Text = "DarkPixels: "
        Me.lblBlackCount.Visible = False
        '
        'lblBitCount
        '
        Me.lblBitCount.AutoSize = True
        Me.lblBitCount.Location = New System.Drawing.Point(37, 262)
        Me.lblBitCount.Name = "lblBitCount"
        Me.lblBitCount.Size = New System.Drawing.Size(50, 13)
        Me.lblBitCount.TabIndex = 31
        Me.lblBitCount.Text = "BitCount:"
        Me.lblBitCount.Visible = False
        '
        'lblPageCount
        '
        Me.lblPageCount.AutoSize = True
        Me.lblPageCount.Location = New System.Drawing.Point(44, 282)
        Me.lblPageCount.Name = "lblPageCount"
        Me.lblPageCount.Size = New System.Drawing.Size(40, 13)
        Me.lblPageCount.TabIndex = 30
        Me.lblPageCount.Text = "Pages:"
        Me.lblPageCount.Visible = False
        '
        'lblType
        '
        Me.lblType.AutoSize = True
        Me.lblType.Location = New System.Drawing.Point(50, 249)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(64, 13)
        Me.lblType.TabIndex = 29
        Me.lblType.Text = "Dimensions:"
        Me.lblType.Visible = False
        '
        'sldContrast
        '
        Me.sldContrast.Location = New System.Drawing.Point(64, 306)
        Me.sldContrast.Name = "sldContrast"
        Me.sldContrast.Size = New System.Drawing.Size(160, 20)
        Me.sldContrast.Step = 5
        Me.sldContrast.TabIndex = 26
        Me.sldContrast.Value = 100
        Me.sldContrast.Visible = False
        '
        'GdViewer1
        '
        Me.GdViewer1.AllowDrop = True
        Me.GdViewer1.AnimateGIF = False
        Me.GdViewer1.BackColor = System.Drawing.Color.SteelBlue
        Me.GdViewer1.BackgroundImage = Nothing
        Me.GdViewer1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.GdViewer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.GdViewer1.ContinuousViewMode = True
        Me.GdViewer1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.GdViewer1.DisplayQuality = CType(4, GdPicture.DisplayQuality)
        Me.GdViewer1.DisplayQualityAuto = False
        Me.GdViewer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GdViewer1.DocumentAlignment = GdPicture.ViewerDocumentAlignment.DocumentAlignmentTopCenter
        Me.GdViewer1.DocumentPosition = GdPicture.ViewerDocumentPosition.DocumentPositionMiddleCenter
        Me.GdViewer1.EnableMenu = True
        Me.GdViewer1.EnableMouseWheel = True
        Me.GdViewer1.ForceScrollBars = False
        Me.GdViewer1.ForceTemporaryModeForImage = False
        Me.GdViewer1.ForceTemporaryModeForPDF = False
        Me.GdViewer1.ForeColor = System.Drawing.Color.Black
        Me.GdViewer1.Gamma = 1.0!
        Me.GdViewer1.HQAnnotationRendering = True
        Me.GdViewer1.IgnoreDocumentResolution = False
        Me.GdViewer1.KeepDocumentPosition = False
        Me.GdViewer1.Location = New System.Drawing.Point(0, 0)
        Me.GdViewer1.LockViewer = False
        Me.GdViewer1.MagnifierHeight = 90
        Me.GdViewer1.MagnifierWidth = 160
        Me.GdViewer1.MagnifierZoomX = 2.0!
        Me.GdViewer1.MagnifierZoomY = 2.0!
        Me.GdViewer1.MouseButtonForMouseMode = GdPicture.MouseButton.MouseButtonLeft
        Me.GdViewer1.MouseMode = GdPicture.ViewerMouseMode.MouseModePan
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
        Me.GdViewer1.ScrollBars = False
        Me.GdViewer1.ScrollLargeChange = CType(50, Short)
        Me.GdViewer1.ScrollSmallChange = CType(1, Short)
        Me.GdViewer1.SilentMode = False
        Me.GdViewer1.Size = New System.Drawing.Size(393, 359)
        Me.GdViewer1.TabIndex = 85
        Me.GdViewer1.Zoom = 0.001
        Me.GdViewer1.ZoomCenterAtMousePosition = False
        Me.GdViewer1.ZoomMode = GdPicture.ViewerZoomMode.ZoomModeFitToViewer
        Me.GdViewer1.ZoomStep = 25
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
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnBrowseDest)
        Me.SplitContainer2.Panel1.Controls.Add(Me.txtDestFile)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Label2)
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnSource)
        Me.SplitContainer2.Panel1.Controls.Add(Me.txtBoxPDFFile)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Label1)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer1)
        Me.SplitContainer2.Size = New System.Drawing.Size(623, 446)
        Me.SplitContainer2.SplitterDistance = 83
        Me.SplitContainer2.TabIndex = 26
        '
        'btnBrowseDest
        '
        Me.btnBrowseDest.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnBrowseDest.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnBrowseDest.Enabled = False
        Me.btnBrowseDest.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowseDest.Location = New System.Drawing.Point(483, 43)
        Me.btnBrowseDest.Name = "btnBrowseDest"
        Me.btnBrowseDest.Size = New System.Drawing.Size(78, 25)
        Me.btnBrowseDest.TabIndex = 20
        Me.btnBrowseDest.Text = "Browse"
        '
        'txtDestFile
        '
        '
        '
        '
        Me.txtDestFile.Border.Class = "TextBoxBorder"
        Me.txtDestFile.Location = New System.Drawing.Point(64, 46)
        Me.txtDestFile.Name = "txtDestFile"
        Me.txtDestFile.Size = New System.Drawing.Size(411, 20)
        Me.txtDestFile.TabIndex = 19
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.DarkBlue
        Me.Label2.Location = New System.Drawing.Point(14, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(48, 13)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Dest file:"
        '
        'btnSource
        '
        Me.btnSource.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSource.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnSource.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSource.Location = New System.Drawing.Point(483, 8)
        Me.btnSource.Name = "btnSource"
        Me.btnSource.Size = New System.Drawing.Size(78, 25)
        Me.btnSource.TabIndex = 17
        Me.btnSource.Text = "Open"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PurgeImagesToolStripMenuItem, Me.HomeToolStripMenuItem, Me.AboutToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(623, 24)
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
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'BalloonTip1
        '
        Me.BalloonTip1.AlertAnimationDuration = 1000
        '
        'frmOpenPDF
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.LightGray
        Me.ClientSize = New System.Drawing.Size(623, 470)
        Me.Controls.Add(Me.SplitContainer2)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmOpenPDF"
        Me.Text = "PDFTrans"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtBoxPDFFile As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents btnConvert As DevComponents.DotNetBar.ButtonX
    Friend WithEvents chkIsColor As DevComponents.DotNetBar.Controls.CheckBoxX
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
    Friend WithEvents cmbResolution2 As System.Windows.Forms.ComboBox
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ButtonX1 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents btnSource As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnBrowseDest As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtDestFile As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents GdViewer1 As GdPicture.GdViewer
    Friend WithEvents btnGDRender As System.Windows.Forms.RadioButton
    Friend WithEvents btnGDExtract As System.Windows.Forms.RadioButton
    Friend WithEvents btnCete As System.Windows.Forms.RadioButton
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnVeryPDFExtract As System.Windows.Forms.RadioButton
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents BalloonTip1 As DevComponents.DotNetBar.BalloonTip

End Class
