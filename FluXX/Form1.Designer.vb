Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lbl0 = New System.Windows.Forms.Label()
        Me.tbR = New System.Windows.Forms.TextBox()
        Me.lbl2 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.rtb = New System.Windows.Forms.RichTextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.gbEstimatedCoordinates = New System.Windows.Forms.GroupBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lblWCSStat = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.cbSolve = New System.Windows.Forms.CheckBox()
        Me.tbRa = New System.Windows.Forms.TextBox()
        Me.tbDec = New System.Windows.Forms.TextBox()
        Me.tbObject = New System.Windows.Forms.TextBox()
        Me.cbBlindSolve = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.btnSearch = New System.Windows.Forms.Button()
        Me.tbRadius = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.tbG = New System.Windows.Forms.TextBox()
        Me.tbB = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tbMinFlux = New System.Windows.Forms.TextBox()
        Me.tbMaxMag = New System.Windows.Forms.TextBox()
        Me.tbMinMag = New System.Windows.Forms.TextBox()
        Me.btn1 = New System.Windows.Forms.Button()
        Me.btn2 = New System.Windows.Forms.Button()
        Me.btn3 = New System.Windows.Forms.Button()
        Me.cbReUseCatalog = New System.Windows.Forms.CheckBox()
        Me.tb0 = New System.Windows.Forms.TextBox()
        Me.tb1 = New System.Windows.Forms.TextBox()
        Me.tb2 = New System.Windows.Forms.TextBox()
        Me.btnEvaluation = New System.Windows.Forms.Button()
        Me.cbFormatFlag = New System.Windows.Forms.CheckBox()
        Me.btnClearTb2 = New System.Windows.Forms.Button()
        Me.btnClearTb1 = New System.Windows.Forms.Button()
        Me.btnClearTb0 = New System.Windows.Forms.Button()
        Me.cbSDSSStarsOnly = New System.Windows.Forms.CheckBox()
        Me.numNobs = New System.Windows.Forms.NumericUpDown()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlLeftInTop = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cmbCatalogs = New System.Windows.Forms.ComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.pnlHelpExtinction = New System.Windows.Forms.Panel()
        Me.rtbHelpExtinction = New System.Windows.Forms.RichTextBox()
        Me.lbl1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.pnlTopInBottom = New System.Windows.Forms.Panel()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AstrometryKeyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripAstrometryServer = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolAstrometryServer = New System.Windows.Forms.ToolStripComboBox()
        Me.toolCatalogServer = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolServer = New System.Windows.Forms.ToolStripComboBox()
        Me.RecentSolutionsToolStrip = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.toolResultsToCSV = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolCatalogToCSV = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolExportVTTables = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportExtCorrToolStrip = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolTrace = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolViews = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolRegressionViews = New System.Windows.Forms.ToolStripMenuItem()
        Me.RGRegression = New System.Windows.Forms.ToolStripMenuItem()
        Me.RBRegression = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolImageR = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolImageG = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolImageB = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolShowWCS = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolShowCatalog = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowDetectedStarsTool = New System.Windows.Forms.ToolStripMenuItem()
        Me.RDetectedStars = New System.Windows.Forms.ToolStripMenuItem()
        Me.GDetectedStars = New System.Windows.Forms.ToolStripMenuItem()
        Me.BDetectedStars = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolShowStarStrings = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.LatitudeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbLatitude = New System.Windows.Forms.ToolStripTextBox()
        Me.ExtinctionToolStrip = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolSetDefaultExtinction = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolRExtinction = New System.Windows.Forms.ToolStripTextBox()
        Me.toolGExtinction = New System.Windows.Forms.ToolStripTextBox()
        Me.toolBExtinction = New System.Windows.Forms.ToolStripTextBox()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StarDetectorSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnglishToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GermanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.InfoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.toolSolveFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.gbEstimatedCoordinates.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.numNobs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTop.SuspendLayout()
        Me.pnlLeftInTop.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.pnlHelpExtinction.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTopInBottom.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbl0
        '
        Me.lbl0.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl0.Font = New System.Drawing.Font("Wingdings", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.lbl0.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lbl0.Location = New System.Drawing.Point(414, 20)
        Me.lbl0.Name = "lbl0"
        Me.lbl0.Size = New System.Drawing.Size(23, 23)
        Me.lbl0.TabIndex = 51
        Me.lbl0.Tag = "ü"
        Me.lbl0.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tbR
        '
        Me.tbR.AllowDrop = True
        Me.tbR.Location = New System.Drawing.Point(53, 19)
        Me.tbR.Name = "tbR"
        Me.tbR.ReadOnly = True
        Me.tbR.Size = New System.Drawing.Size(52, 20)
        Me.tbR.TabIndex = 47
        Me.tbR.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl2
        '
        Me.lbl2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl2.Font = New System.Drawing.Font("Wingdings", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.lbl2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lbl2.Location = New System.Drawing.Point(414, 72)
        Me.lbl2.Name = "lbl2"
        Me.lbl2.Size = New System.Drawing.Size(23, 23)
        Me.lbl2.TabIndex = 53
        Me.lbl2.Tag = "ü"
        Me.lbl2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.Red
        Me.Label12.Location = New System.Drawing.Point(9, 22)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(30, 13)
        Me.Label12.TabIndex = 40
        Me.Label12.Text = "Red"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label11.Location = New System.Drawing.Point(115, 22)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(41, 13)
        Me.Label11.TabIndex = 41
        Me.Label11.Text = "Green"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.Blue
        Me.Label10.Location = New System.Drawing.Point(236, 22)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(32, 13)
        Me.Label10.TabIndex = 42
        Me.Label10.Text = "Blue"
        '
        'rtb
        '
        Me.rtb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtb.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtb.Location = New System.Drawing.Point(471, 0)
        Me.rtb.Name = "rtb"
        Me.rtb.ReadOnly = True
        Me.rtb.Size = New System.Drawing.Size(505, 422)
        Me.rtb.TabIndex = 55
        Me.rtb.Text = ""
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(375, 47)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(34, 13)
        Me.Label14.TabIndex = 58
        Me.Label14.Text = "[deg.]"
        '
        'gbEstimatedCoordinates
        '
        Me.gbEstimatedCoordinates.Controls.Add(Me.Label9)
        Me.gbEstimatedCoordinates.Controls.Add(Me.lblWCSStat)
        Me.gbEstimatedCoordinates.Controls.Add(Me.btnCancel)
        Me.gbEstimatedCoordinates.Controls.Add(Me.cbSolve)
        Me.gbEstimatedCoordinates.Controls.Add(Me.tbRa)
        Me.gbEstimatedCoordinates.Controls.Add(Me.tbDec)
        Me.gbEstimatedCoordinates.Controls.Add(Me.tbObject)
        Me.gbEstimatedCoordinates.Controls.Add(Me.cbBlindSolve)
        Me.gbEstimatedCoordinates.Controls.Add(Me.Label6)
        Me.gbEstimatedCoordinates.Controls.Add(Me.Label7)
        Me.gbEstimatedCoordinates.Controls.Add(Me.Label8)
        Me.gbEstimatedCoordinates.Controls.Add(Me.btnSearch)
        Me.gbEstimatedCoordinates.Controls.Add(Me.tbRadius)
        Me.gbEstimatedCoordinates.Controls.Add(Me.Label14)
        Me.gbEstimatedCoordinates.Location = New System.Drawing.Point(10, 199)
        Me.gbEstimatedCoordinates.Name = "gbEstimatedCoordinates"
        Me.gbEstimatedCoordinates.Size = New System.Drawing.Size(450, 75)
        Me.gbEstimatedCoordinates.TabIndex = 59
        Me.gbEstimatedCoordinates.TabStop = False
        Me.gbEstimatedCoordinates.Text = "Coordinates"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(166, 22)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(32, 13)
        Me.Label9.TabIndex = 76
        Me.Label9.Text = "WCS"
        '
        'lblWCSStat
        '
        Me.lblWCSStat.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblWCSStat.Font = New System.Drawing.Font("Wingdings", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.lblWCSStat.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblWCSStat.Location = New System.Drawing.Point(202, 17)
        Me.lblWCSStat.Name = "lblWCSStat"
        Me.lblWCSStat.Size = New System.Drawing.Size(23, 23)
        Me.lblWCSStat.TabIndex = 75
        Me.lblWCSStat.Tag = "ü"
        Me.lblWCSStat.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnCancel
        '
        Me.btnCancel.Enabled = False
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.ImageIndex = 1
        Me.btnCancel.ImageList = Me.ImageList1
        Me.btnCancel.Location = New System.Drawing.Point(414, 45)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(23, 23)
        Me.btnCancel.TabIndex = 41
        Me.ToolTip1.SetToolTip(Me.btnCancel, "Cancel plate solving")
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "exit2.png")
        Me.ImageList1.Images.SetKeyName(1, "exit3.png")
        '
        'cbSolve
        '
        Me.cbSolve.AutoSize = True
        Me.cbSolve.Checked = True
        Me.cbSolve.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbSolve.Location = New System.Drawing.Point(284, 46)
        Me.cbSolve.Name = "cbSolve"
        Me.cbSolve.Size = New System.Drawing.Size(51, 17)
        Me.cbSolve.TabIndex = 40
        Me.cbSolve.Text = "solve"
        Me.ToolTip1.SetToolTip(Me.cbSolve, "Unchecked, if wcs found. Force re-solve by unchecking. Solve is executed in the e" &
        "valuation process, when all stars have been colleted.")
        Me.cbSolve.UseVisualStyleBackColor = True
        '
        'tbRa
        '
        Me.tbRa.AllowDrop = True
        Me.tbRa.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbRa.Location = New System.Drawing.Point(57, 19)
        Me.tbRa.Name = "tbRa"
        Me.tbRa.Size = New System.Drawing.Size(85, 20)
        Me.tbRa.TabIndex = 32
        Me.tbRa.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.tbRa, "Estimated center coordinates for the plate solver. If unknown, click Search and r" &
        "etrieve a record from the catalog. The plate solver gets the exact coordinates.")
        '
        'tbDec
        '
        Me.tbDec.AllowDrop = True
        Me.tbDec.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbDec.Location = New System.Drawing.Point(57, 45)
        Me.tbDec.Name = "tbDec"
        Me.tbDec.Size = New System.Drawing.Size(85, 20)
        Me.tbDec.TabIndex = 33
        Me.tbDec.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.tbDec, "Estimated center coordinates for the plate solver. If unknown, click Search and r" &
        "etrieve a record from the catalog. The plate solver gets the exact coordinates.")
        '
        'tbObject
        '
        Me.tbObject.AllowDrop = True
        Me.tbObject.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbObject.Location = New System.Drawing.Point(284, 20)
        Me.tbObject.Name = "tbObject"
        Me.tbObject.Size = New System.Drawing.Size(85, 20)
        Me.tbObject.TabIndex = 34
        Me.ToolTip1.SetToolTip(Me.tbObject, "The name of the object, also used as an identifier for the wcs- and catalog file." &
        " If unknown, give any name here, enter the estimated image coordinates and solve" &
        " the image.")
        '
        'cbBlindSolve
        '
        Me.cbBlindSolve.AutoSize = True
        Me.cbBlindSolve.Location = New System.Drawing.Point(202, 46)
        Me.cbBlindSolve.Name = "cbBlindSolve"
        Me.cbBlindSolve.Size = New System.Drawing.Size(76, 17)
        Me.cbBlindSolve.TabIndex = 68
        Me.cbBlindSolve.Text = "blind solve"
        Me.ToolTip1.SetToolTip(Me.cbBlindSolve, "Use this option, if the object's position is completely unknown. The solution tak" &
        "es much more time. Properties Ra, Dec and solve radius are ignored.")
        Me.cbBlindSolve.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(21, 13)
        Me.Label6.TabIndex = 35
        Me.Label6.Text = "Ra"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 47)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(27, 13)
        Me.Label7.TabIndex = 36
        Me.Label7.Text = "Dec"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(240, 24)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(38, 13)
        Me.Label8.TabIndex = 37
        Me.Label8.Text = "Object"
        '
        'btnSearch
        '
        Me.btnSearch.Enabled = False
        Me.btnSearch.Location = New System.Drawing.Point(375, 18)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(62, 23)
        Me.btnSearch.TabIndex = 38
        Me.btnSearch.Text = "Search "
        Me.ToolTip1.SetToolTip(Me.btnSearch, "Searches for object in the cache and  pursues with a catalog search, if no equiva" &
        "lent WCS-file is present.")
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'tbRadius
        '
        Me.tbRadius.AllowDrop = True
        Me.tbRadius.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbRadius.Location = New System.Drawing.Point(337, 45)
        Me.tbRadius.Name = "tbRadius"
        Me.tbRadius.Size = New System.Drawing.Size(32, 20)
        Me.tbRadius.TabIndex = 56
        Me.tbRadius.Text = "5.0"
        Me.tbRadius.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.tbRadius, "the plate solver will search within this radius for a solution" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.tbR)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.tbG)
        Me.GroupBox1.Controls.Add(Me.tbB)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 358)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(346, 52)
        Me.GroupBox1.TabIndex = 54
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "PixInsight ColorCalibration manual settings"
        '
        'tbG
        '
        Me.tbG.AllowDrop = True
        Me.tbG.Location = New System.Drawing.Point(171, 19)
        Me.tbG.Name = "tbG"
        Me.tbG.ReadOnly = True
        Me.tbG.Size = New System.Drawing.Size(52, 20)
        Me.tbG.TabIndex = 48
        Me.tbG.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbB
        '
        Me.tbB.AllowDrop = True
        Me.tbB.Location = New System.Drawing.Point(284, 19)
        Me.tbB.Name = "tbB"
        Me.tbB.ReadOnly = True
        Me.tbB.Size = New System.Drawing.Size(52, 20)
        Me.tbB.TabIndex = 49
        Me.tbB.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ToolTip1
        '
        Me.ToolTip1.AutomaticDelay = 1000
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ToolTip1.ToolTipTitle = "FluXX RGB Calibration"
        '
        'tbMinFlux
        '
        Me.tbMinFlux.AllowDrop = True
        Me.tbMinFlux.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbMinFlux.Location = New System.Drawing.Point(253, 19)
        Me.tbMinFlux.Name = "tbMinFlux"
        Me.tbMinFlux.Size = New System.Drawing.Size(63, 20)
        Me.tbMinFlux.TabIndex = 66
        Me.tbMinFlux.Text = "10000"
        Me.tbMinFlux.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.tbMinFlux, "This is the minimum flux (counts) of the selected filter measured in a 16-bit ran" &
        "ge. Normalized pixel values of single- or double precision fits/xisf files are a" &
        "utomatically converted." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'tbMaxMag
        '
        Me.tbMaxMag.AllowDrop = True
        Me.tbMaxMag.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbMaxMag.Location = New System.Drawing.Point(155, 19)
        Me.tbMaxMag.Name = "tbMaxMag"
        Me.tbMaxMag.Size = New System.Drawing.Size(32, 20)
        Me.tbMaxMag.TabIndex = 62
        Me.tbMaxMag.Text = "17.0"
        Me.tbMaxMag.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.tbMaxMag, "limit catalog to a maximum Vmag" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'tbMinMag
        '
        Me.tbMinMag.AllowDrop = True
        Me.tbMinMag.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbMinMag.Location = New System.Drawing.Point(63, 19)
        Me.tbMinMag.Name = "tbMinMag"
        Me.tbMinMag.Size = New System.Drawing.Size(32, 20)
        Me.tbMinMag.TabIndex = 60
        Me.tbMinMag.Text = "7.0"
        Me.tbMinMag.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.tbMinMag, "limit catalog to a minimum Vmag")
        '
        'btn1
        '
        Me.btn1.Font = New System.Drawing.Font("Wingdings", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.btn1.Location = New System.Drawing.Point(365, 20)
        Me.btn1.Name = "btn1"
        Me.btn1.Size = New System.Drawing.Size(37, 23)
        Me.btn1.TabIndex = 21
        Me.btn1.Text = "úúú"
        Me.btn1.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.btn1, "locate a fits or xisf file")
        Me.btn1.UseVisualStyleBackColor = True
        '
        'btn2
        '
        Me.btn2.Font = New System.Drawing.Font("Wingdings", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.btn2.Location = New System.Drawing.Point(365, 46)
        Me.btn2.Name = "btn2"
        Me.btn2.Size = New System.Drawing.Size(37, 23)
        Me.btn2.TabIndex = 24
        Me.btn2.Text = "úúú"
        Me.btn2.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.btn2, "locate a fits or xisf file")
        Me.btn2.UseVisualStyleBackColor = True
        '
        'btn3
        '
        Me.btn3.Font = New System.Drawing.Font("Wingdings", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.btn3.Location = New System.Drawing.Point(365, 72)
        Me.btn3.Name = "btn3"
        Me.btn3.Size = New System.Drawing.Size(37, 23)
        Me.btn3.TabIndex = 27
        Me.btn3.Text = "úúú"
        Me.btn3.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.btn3, "locate a fits or xisf file")
        Me.btn3.UseVisualStyleBackColor = True
        '
        'cbReUseCatalog
        '
        Me.cbReUseCatalog.AutoSize = True
        Me.cbReUseCatalog.Checked = True
        Me.cbReUseCatalog.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbReUseCatalog.Location = New System.Drawing.Point(245, 21)
        Me.cbReUseCatalog.Name = "cbReUseCatalog"
        Me.cbReUseCatalog.Size = New System.Drawing.Size(178, 17)
        Me.cbReUseCatalog.TabIndex = 71
        Me.cbReUseCatalog.Text = "Use saved catalog of this object"
        Me.ToolTip1.SetToolTip(Me.cbReUseCatalog, "Re-use a saved catalog for this object. If not all criteria match the stored cata" &
        "log, the data will be re-loaded from the server.")
        Me.cbReUseCatalog.UseVisualStyleBackColor = True
        '
        'tb0
        '
        Me.tb0.AllowDrop = True
        Me.tb0.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb0.Location = New System.Drawing.Point(57, 22)
        Me.tb0.Name = "tb0"
        Me.tb0.ShortcutsEnabled = False
        Me.tb0.Size = New System.Drawing.Size(272, 20)
        Me.tb0.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.tb0, "Drag and drop the filename from the explorer for the red channel here.")
        '
        'tb1
        '
        Me.tb1.AllowDrop = True
        Me.tb1.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb1.Location = New System.Drawing.Point(57, 48)
        Me.tb1.Name = "tb1"
        Me.tb1.ShortcutsEnabled = False
        Me.tb1.Size = New System.Drawing.Size(272, 20)
        Me.tb1.TabIndex = 25
        Me.ToolTip1.SetToolTip(Me.tb1, "Drag and drop the filename from the explorer for the green channel here.")
        '
        'tb2
        '
        Me.tb2.AllowDrop = True
        Me.tb2.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb2.Location = New System.Drawing.Point(57, 74)
        Me.tb2.Name = "tb2"
        Me.tb2.ShortcutsEnabled = False
        Me.tb2.Size = New System.Drawing.Size(272, 20)
        Me.tb2.TabIndex = 28
        Me.ToolTip1.SetToolTip(Me.tb2, "Drag and drop the filename from the explorer for the blue channel here.")
        '
        'btnEvaluation
        '
        Me.btnEvaluation.Enabled = False
        Me.btnEvaluation.Location = New System.Drawing.Point(375, 375)
        Me.btnEvaluation.Name = "btnEvaluation"
        Me.btnEvaluation.Size = New System.Drawing.Size(72, 23)
        Me.btnEvaluation.TabIndex = 43
        Me.btnEvaluation.Text = "Evaluate"
        Me.ToolTip1.SetToolTip(Me.btnEvaluation, resources.GetString("btnEvaluation.ToolTip"))
        Me.btnEvaluation.UseVisualStyleBackColor = True
        '
        'cbFormatFlag
        '
        Me.cbFormatFlag.AutoSize = True
        Me.cbFormatFlag.Checked = True
        Me.cbFormatFlag.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbFormatFlag.Location = New System.Drawing.Point(21, 6)
        Me.cbFormatFlag.Name = "cbFormatFlag"
        Me.cbFormatFlag.Size = New System.Drawing.Size(228, 17)
        Me.cbFormatFlag.TabIndex = 0
        Me.cbFormatFlag.Text = "Format coordinates in sexagesimal notation"
        Me.ToolTip1.SetToolTip(Me.cbFormatFlag, "If checked, celestial coordidates are formatted in sexagesimal notation. Unchecki" &
        "ng displays Ra in degrees!")
        Me.cbFormatFlag.UseVisualStyleBackColor = True
        '
        'btnClearTb2
        '
        Me.btnClearTb2.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.btnClearTb2.Location = New System.Drawing.Point(336, 72)
        Me.btnClearTb2.Name = "btnClearTb2"
        Me.btnClearTb2.Size = New System.Drawing.Size(23, 23)
        Me.btnClearTb2.TabIndex = 54
        Me.btnClearTb2.Text = "Õ"
        Me.btnClearTb2.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.btnClearTb2, "erase the filename")
        Me.btnClearTb2.UseVisualStyleBackColor = True
        '
        'btnClearTb1
        '
        Me.btnClearTb1.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.btnClearTb1.Location = New System.Drawing.Point(336, 46)
        Me.btnClearTb1.Name = "btnClearTb1"
        Me.btnClearTb1.Size = New System.Drawing.Size(23, 23)
        Me.btnClearTb1.TabIndex = 55
        Me.btnClearTb1.Text = "Õ"
        Me.btnClearTb1.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.btnClearTb1, "erase the filename")
        Me.btnClearTb1.UseVisualStyleBackColor = True
        '
        'btnClearTb0
        '
        Me.btnClearTb0.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.btnClearTb0.Location = New System.Drawing.Point(336, 21)
        Me.btnClearTb0.Name = "btnClearTb0"
        Me.btnClearTb0.Size = New System.Drawing.Size(23, 23)
        Me.btnClearTb0.TabIndex = 56
        Me.btnClearTb0.Text = "Õ"
        Me.btnClearTb0.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.btnClearTb0, "erase the filename")
        Me.btnClearTb0.UseVisualStyleBackColor = True
        '
        'cbSDSSStarsOnly
        '
        Me.cbSDSSStarsOnly.AutoSize = True
        Me.cbSDSSStarsOnly.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cbSDSSStarsOnly.Checked = True
        Me.cbSDSSStarsOnly.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbSDSSStarsOnly.Location = New System.Drawing.Point(337, 45)
        Me.cbSDSSStarsOnly.Name = "cbSDSSStarsOnly"
        Me.cbSDSSStarsOnly.Size = New System.Drawing.Size(72, 17)
        Me.cbSDSSStarsOnly.TabIndex = 71
        Me.cbSDSSStarsOnly.Text = "Stars only"
        Me.ToolTip1.SetToolTip(Me.cbSDSSStarsOnly, "Limit SDSS selection on type class 6 = Stars if checked, otherwise class 3 = Gala" &
        "xies and class 6 = Stars are used. In many cases, SDSS classifies Galaxies as st" &
        "ars.")
        Me.cbSDSSStarsOnly.UseVisualStyleBackColor = True
        '
        'numNobs
        '
        Me.numNobs.Enabled = False
        Me.numNobs.Location = New System.Drawing.Point(384, 19)
        Me.numNobs.Maximum = New Decimal(New Integer() {7, 0, 0, 0})
        Me.numNobs.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numNobs.Name = "numNobs"
        Me.numNobs.Size = New System.Drawing.Size(39, 20)
        Me.numNobs.TabIndex = 69
        Me.ToolTip1.SetToolTip(Me.numNobs, "APASS number of observations.")
        Me.numNobs.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(375, 3)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(72, 23)
        Me.btnReset.TabIndex = 77
        Me.btnReset.Text = "Reset"
        Me.ToolTip1.SetToolTip(Me.btnReset, "Reset all filenames, coordinates. Set default magnitudes, radius and flags")
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(201, 21)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(46, 13)
        Me.Label18.TabIndex = 67
        Me.Label18.Text = "Min Flux"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(101, 21)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(51, 13)
        Me.Label16.TabIndex = 63
        Me.Label16.Text = "Max Mag"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(9, 21)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(48, 13)
        Me.Label15.TabIndex = 61
        Me.Label15.Text = "Min Mag"
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.rtb)
        Me.pnlTop.Controls.Add(Me.pnlLeftInTop)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 24)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(976, 422)
        Me.pnlTop.TabIndex = 73
        '
        'pnlLeftInTop
        '
        Me.pnlLeftInTop.Controls.Add(Me.Label1)
        Me.pnlLeftInTop.Controls.Add(Me.GroupBox1)
        Me.pnlLeftInTop.Controls.Add(Me.btnReset)
        Me.pnlLeftInTop.Controls.Add(Me.gbEstimatedCoordinates)
        Me.pnlLeftInTop.Controls.Add(Me.GroupBox4)
        Me.pnlLeftInTop.Controls.Add(Me.btnEvaluation)
        Me.pnlLeftInTop.Controls.Add(Me.GroupBox3)
        Me.pnlLeftInTop.Controls.Add(Me.GroupBox2)
        Me.pnlLeftInTop.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlLeftInTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlLeftInTop.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlLeftInTop.Name = "pnlLeftInTop"
        Me.pnlLeftInTop.Size = New System.Drawing.Size(471, 422)
        Me.pnlLeftInTop.TabIndex = 79
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(323, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Calculate RGB weighting factors from FITS or XISF files"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label13)
        Me.GroupBox4.Controls.Add(Me.cbReUseCatalog)
        Me.GroupBox4.Controls.Add(Me.cmbCatalogs)
        Me.GroupBox4.Location = New System.Drawing.Point(10, 141)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(450, 52)
        Me.GroupBox4.TabIndex = 76
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Catalog options"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(9, 22)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(43, 13)
        Me.Label13.TabIndex = 73
        Me.Label13.Text = "Catalog"
        '
        'cmbCatalogs
        '
        Me.cmbCatalogs.FormattingEnabled = True
        Me.cmbCatalogs.Location = New System.Drawing.Point(57, 19)
        Me.cmbCatalogs.Name = "cmbCatalogs"
        Me.cmbCatalogs.Size = New System.Drawing.Size(85, 21)
        Me.cmbCatalogs.TabIndex = 74
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnClearTb0)
        Me.GroupBox3.Controls.Add(Me.pnlHelpExtinction)
        Me.GroupBox3.Controls.Add(Me.btnClearTb1)
        Me.GroupBox3.Controls.Add(Me.btnClearTb2)
        Me.GroupBox3.Controls.Add(Me.lbl2)
        Me.GroupBox3.Controls.Add(Me.lbl1)
        Me.GroupBox3.Controls.Add(Me.lbl0)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.tb2)
        Me.GroupBox3.Controls.Add(Me.btn1)
        Me.GroupBox3.Controls.Add(Me.btn3)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.tb1)
        Me.GroupBox3.Controls.Add(Me.tb0)
        Me.GroupBox3.Controls.Add(Me.btn2)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Location = New System.Drawing.Point(10, 32)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(450, 103)
        Me.GroupBox3.TabIndex = 75
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Drop fit or xisf files here or open file dialog"
        '
        'pnlHelpExtinction
        '
        Me.pnlHelpExtinction.BackColor = System.Drawing.Color.Blue
        Me.pnlHelpExtinction.Controls.Add(Me.rtbHelpExtinction)
        Me.pnlHelpExtinction.Location = New System.Drawing.Point(414, 10)
        Me.pnlHelpExtinction.Name = "pnlHelpExtinction"
        Me.pnlHelpExtinction.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlHelpExtinction.Size = New System.Drawing.Size(380, 98)
        Me.pnlHelpExtinction.TabIndex = 78
        Me.pnlHelpExtinction.Visible = False
        '
        'rtbHelpExtinction
        '
        Me.rtbHelpExtinction.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.rtbHelpExtinction.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbHelpExtinction.Font = New System.Drawing.Font("Segoe UI Semibold", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbHelpExtinction.Location = New System.Drawing.Point(1, 1)
        Me.rtbHelpExtinction.Name = "rtbHelpExtinction"
        Me.rtbHelpExtinction.ReadOnly = True
        Me.rtbHelpExtinction.Size = New System.Drawing.Size(378, 96)
        Me.rtbHelpExtinction.TabIndex = 0
        Me.rtbHelpExtinction.Text = resources.GetString("rtbHelpExtinction.Text")
        '
        'lbl1
        '
        Me.lbl1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl1.Font = New System.Drawing.Font("Wingdings", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.lbl1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lbl1.Location = New System.Drawing.Point(414, 46)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(23, 23)
        Me.lbl1.TabIndex = 52
        Me.lbl1.Tag = "ü"
        Me.lbl1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 78)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(28, 13)
        Me.Label3.TabIndex = 29
        Me.Label3.Text = "Blue"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(36, 13)
        Me.Label2.TabIndex = 26
        Me.Label2.Text = "Green"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 26)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(27, 13)
        Me.Label5.TabIndex = 23
        Me.Label5.Text = "Red"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cbSDSSStarsOnly)
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.tbMinMag)
        Me.GroupBox2.Controls.Add(Me.Label19)
        Me.GroupBox2.Controls.Add(Me.tbMaxMag)
        Me.GroupBox2.Controls.Add(Me.numNobs)
        Me.GroupBox2.Controls.Add(Me.Label16)
        Me.GroupBox2.Controls.Add(Me.tbMinFlux)
        Me.GroupBox2.Controls.Add(Me.Label18)
        Me.GroupBox2.Location = New System.Drawing.Point(10, 280)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(450, 72)
        Me.GroupBox2.TabIndex = 72
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Evaluation constraints"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(334, 21)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(44, 13)
        Me.Label19.TabIndex = 70
        Me.Label19.Text = "Nobs>="
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgv.DefaultCellStyle = DataGridViewCellStyle9
        Me.dgv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv.Location = New System.Drawing.Point(0, 27)
        Me.dgv.Name = "dgv"
        Me.dgv.Size = New System.Drawing.Size(976, 209)
        Me.dgv.TabIndex = 72
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        Me.OpenFileDialog1.Filter = "Fits or XISF|*.fit;*.xisf;*.fits;*.fts"
        '
        'pnlTopInBottom
        '
        Me.pnlTopInBottom.Controls.Add(Me.cbFormatFlag)
        Me.pnlTopInBottom.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTopInBottom.Location = New System.Drawing.Point(0, 0)
        Me.pnlTopInBottom.Name = "pnlTopInBottom"
        Me.pnlTopInBottom.Size = New System.Drawing.Size(976, 27)
        Me.pnlTopInBottom.TabIndex = 74
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.dgv)
        Me.pnlBottom.Controls.Add(Me.pnlTopInBottom)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBottom.Location = New System.Drawing.Point(0, 446)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(976, 236)
        Me.pnlBottom.TabIndex = 75
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.toolViews, Me.ToolStripMenuItem4, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(976, 24)
        Me.MenuStrip1.TabIndex = 76
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AstrometryKeyToolStripMenuItem, Me.ToolStripAstrometryServer, Me.toolCatalogServer, Me.RecentSolutionsToolStrip, Me.ToolStripMenuItem1, Me.toolResultsToCSV, Me.toolCatalogToCSV, Me.ToolExportVTTables, Me.ExportExtCorrToolStrip, Me.toolTrace, Me.ToolStripSeparator1, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'AstrometryKeyToolStripMenuItem
        '
        Me.AstrometryKeyToolStripMenuItem.Name = "AstrometryKeyToolStripMenuItem"
        Me.AstrometryKeyToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.AstrometryKeyToolStripMenuItem.Text = "Astrometry Key"
        '
        'ToolStripAstrometryServer
        '
        Me.ToolStripAstrometryServer.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolAstrometryServer})
        Me.ToolStripAstrometryServer.Name = "ToolStripAstrometryServer"
        Me.ToolStripAstrometryServer.Size = New System.Drawing.Size(215, 22)
        Me.ToolStripAstrometryServer.Text = "Astrometry Server"
        '
        'ToolAstrometryServer
        '
        Me.ToolAstrometryServer.Name = "ToolAstrometryServer"
        Me.ToolAstrometryServer.Size = New System.Drawing.Size(121, 23)
        '
        'toolCatalogServer
        '
        Me.toolCatalogServer.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolServer})
        Me.toolCatalogServer.Name = "toolCatalogServer"
        Me.toolCatalogServer.Size = New System.Drawing.Size(215, 22)
        Me.toolCatalogServer.Text = "Catalog Server"
        '
        'ToolServer
        '
        Me.ToolServer.Name = "ToolServer"
        Me.ToolServer.Size = New System.Drawing.Size(121, 23)
        '
        'RecentSolutionsToolStrip
        '
        Me.RecentSolutionsToolStrip.Name = "RecentSolutionsToolStrip"
        Me.RecentSolutionsToolStrip.Size = New System.Drawing.Size(215, 22)
        Me.RecentSolutionsToolStrip.Text = "Recent solutions"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(212, 6)
        '
        'toolResultsToCSV
        '
        Me.toolResultsToCSV.Enabled = False
        Me.toolResultsToCSV.Name = "toolResultsToCSV"
        Me.toolResultsToCSV.Size = New System.Drawing.Size(215, 22)
        Me.toolResultsToCSV.Text = "Save Results as CSV"
        '
        'toolCatalogToCSV
        '
        Me.toolCatalogToCSV.Enabled = False
        Me.toolCatalogToCSV.Name = "toolCatalogToCSV"
        Me.toolCatalogToCSV.Size = New System.Drawing.Size(215, 22)
        Me.toolCatalogToCSV.Text = "Save Catalog as CSV"
        '
        'ToolExportVTTables
        '
        Me.ToolExportVTTables.Enabled = False
        Me.ToolExportVTTables.Name = "ToolExportVTTables"
        Me.ToolExportVTTables.Size = New System.Drawing.Size(215, 22)
        Me.ToolExportVTTables.Text = "Export VOTables"
        '
        'ExportExtCorrToolStrip
        '
        Me.ExportExtCorrToolStrip.Checked = True
        Me.ExportExtCorrToolStrip.CheckOnClick = True
        Me.ExportExtCorrToolStrip.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ExportExtCorrToolStrip.Name = "ExportExtCorrToolStrip"
        Me.ExportExtCorrToolStrip.Size = New System.Drawing.Size(215, 22)
        Me.ExportExtCorrToolStrip.Text = "Export extinction corrected"
        Me.ExportExtCorrToolStrip.ToolTipText = "if checked, the extinction corrected factors are displayd as ColorCalibration set" &
    "tings and also written to RGB.txt "
        '
        'toolTrace
        '
        Me.toolTrace.CheckOnClick = True
        Me.toolTrace.Name = "toolTrace"
        Me.toolTrace.Size = New System.Drawing.Size(215, 22)
        Me.toolTrace.Text = "Astrometry.net Trace"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(212, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.ExitToolStripMenuItem.Text = "E&xit"
        '
        'toolViews
        '
        Me.toolViews.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolRegressionViews, Me.ImageToolStripMenuItem, Me.toolShowWCS, Me.toolShowCatalog, Me.ShowDetectedStarsTool, Me.ToolShowStarStrings})
        Me.toolViews.Name = "toolViews"
        Me.toolViews.Size = New System.Drawing.Size(49, 20)
        Me.toolViews.Text = "Views"
        '
        'toolRegressionViews
        '
        Me.toolRegressionViews.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RGRegression, Me.RBRegression})
        Me.toolRegressionViews.Enabled = False
        Me.toolRegressionViews.Name = "toolRegressionViews"
        Me.toolRegressionViews.Size = New System.Drawing.Size(196, 22)
        Me.toolRegressionViews.Text = "Regression"
        '
        'RGRegression
        '
        Me.RGRegression.Name = "RGRegression"
        Me.RGRegression.Size = New System.Drawing.Size(92, 22)
        Me.RGRegression.Text = "R:G"
        '
        'RBRegression
        '
        Me.RBRegression.Name = "RBRegression"
        Me.RBRegression.Size = New System.Drawing.Size(92, 22)
        Me.RBRegression.Text = "R:B"
        '
        'ImageToolStripMenuItem
        '
        Me.ImageToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolImageR, Me.toolImageG, Me.toolImageB})
        Me.ImageToolStripMenuItem.Name = "ImageToolStripMenuItem"
        Me.ImageToolStripMenuItem.Size = New System.Drawing.Size(196, 22)
        Me.ImageToolStripMenuItem.Text = "Image"
        '
        'toolImageR
        '
        Me.toolImageR.Enabled = False
        Me.toolImageR.Name = "toolImageR"
        Me.toolImageR.Size = New System.Drawing.Size(82, 22)
        Me.toolImageR.Text = "R"
        '
        'toolImageG
        '
        Me.toolImageG.Enabled = False
        Me.toolImageG.Name = "toolImageG"
        Me.toolImageG.Size = New System.Drawing.Size(82, 22)
        Me.toolImageG.Text = "G"
        '
        'toolImageB
        '
        Me.toolImageB.Enabled = False
        Me.toolImageB.Name = "toolImageB"
        Me.toolImageB.Size = New System.Drawing.Size(82, 22)
        Me.toolImageB.Text = "B"
        '
        'toolShowWCS
        '
        Me.toolShowWCS.Enabled = False
        Me.toolShowWCS.Name = "toolShowWCS"
        Me.toolShowWCS.Size = New System.Drawing.Size(196, 22)
        Me.toolShowWCS.Text = "Show WCS"
        '
        'toolShowCatalog
        '
        Me.toolShowCatalog.Enabled = False
        Me.toolShowCatalog.Name = "toolShowCatalog"
        Me.toolShowCatalog.Size = New System.Drawing.Size(196, 22)
        Me.toolShowCatalog.Text = "Show catalog"
        '
        'ShowDetectedStarsTool
        '
        Me.ShowDetectedStarsTool.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RDetectedStars, Me.GDetectedStars, Me.BDetectedStars})
        Me.ShowDetectedStarsTool.Name = "ShowDetectedStarsTool"
        Me.ShowDetectedStarsTool.Size = New System.Drawing.Size(196, 22)
        Me.ShowDetectedStarsTool.Text = "Show detected stars"
        '
        'RDetectedStars
        '
        Me.RDetectedStars.Enabled = False
        Me.RDetectedStars.Name = "RDetectedStars"
        Me.RDetectedStars.Size = New System.Drawing.Size(82, 22)
        Me.RDetectedStars.Text = "R"
        '
        'GDetectedStars
        '
        Me.GDetectedStars.Enabled = False
        Me.GDetectedStars.Name = "GDetectedStars"
        Me.GDetectedStars.Size = New System.Drawing.Size(82, 22)
        Me.GDetectedStars.Text = "G"
        '
        'BDetectedStars
        '
        Me.BDetectedStars.Enabled = False
        Me.BDetectedStars.Name = "BDetectedStars"
        Me.BDetectedStars.Size = New System.Drawing.Size(82, 22)
        Me.BDetectedStars.Text = "B"
        '
        'ToolShowStarStrings
        '
        Me.ToolShowStarStrings.Enabled = False
        Me.ToolShowStarStrings.Name = "ToolShowStarStrings"
        Me.ToolShowStarStrings.Size = New System.Drawing.Size(196, 22)
        Me.ToolShowStarStrings.Text = "Show uploaded star list"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LatitudeToolStripMenuItem, Me.ExtinctionToolStrip, Me.StarDetectorSettingsToolStripMenuItem})
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(61, 20)
        Me.ToolStripMenuItem4.Text = "Options"
        '
        'LatitudeToolStripMenuItem
        '
        Me.LatitudeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbLatitude})
        Me.LatitudeToolStripMenuItem.Name = "LatitudeToolStripMenuItem"
        Me.LatitudeToolStripMenuItem.Size = New System.Drawing.Size(185, 22)
        Me.LatitudeToolStripMenuItem.Text = "Latitude"
        '
        'tbLatitude
        '
        Me.tbLatitude.Name = "tbLatitude"
        Me.tbLatitude.Size = New System.Drawing.Size(80, 23)
        '
        'ExtinctionToolStrip
        '
        Me.ExtinctionToolStrip.Checked = True
        Me.ExtinctionToolStrip.CheckOnClick = True
        Me.ExtinctionToolStrip.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ExtinctionToolStrip.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolSetDefaultExtinction, Me.toolRExtinction, Me.toolGExtinction, Me.toolBExtinction, Me.HelpToolStripMenuItem})
        Me.ExtinctionToolStrip.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExtinctionToolStrip.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ExtinctionToolStrip.Name = "ExtinctionToolStrip"
        Me.ExtinctionToolStrip.Size = New System.Drawing.Size(185, 22)
        Me.ExtinctionToolStrip.Text = "Extinction"
        '
        'toolSetDefaultExtinction
        '
        Me.toolSetDefaultExtinction.Name = "toolSetDefaultExtinction"
        Me.toolSetDefaultExtinction.Size = New System.Drawing.Size(136, 22)
        Me.toolSetDefaultExtinction.Text = "Set defaults"
        '
        'toolRExtinction
        '
        Me.toolRExtinction.BackColor = System.Drawing.Color.Red
        Me.toolRExtinction.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.toolRExtinction.ForeColor = System.Drawing.SystemColors.Info
        Me.toolRExtinction.Name = "toolRExtinction"
        Me.toolRExtinction.Size = New System.Drawing.Size(72, 23)
        Me.toolRExtinction.Text = "R"
        '
        'toolGExtinction
        '
        Me.toolGExtinction.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.toolGExtinction.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.toolGExtinction.ForeColor = System.Drawing.SystemColors.Info
        Me.toolGExtinction.Name = "toolGExtinction"
        Me.toolGExtinction.Size = New System.Drawing.Size(72, 23)
        Me.toolGExtinction.Text = "G"
        '
        'toolBExtinction
        '
        Me.toolBExtinction.BackColor = System.Drawing.Color.Blue
        Me.toolBExtinction.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.toolBExtinction.ForeColor = System.Drawing.SystemColors.Info
        Me.toolBExtinction.Name = "toolBExtinction"
        Me.toolBExtinction.Size = New System.Drawing.Size(72, 23)
        Me.toolBExtinction.Text = "B"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(136, 22)
        Me.HelpToolStripMenuItem.Text = "? help"
        '
        'StarDetectorSettingsToolStripMenuItem
        '
        Me.StarDetectorSettingsToolStripMenuItem.Name = "StarDetectorSettingsToolStripMenuItem"
        Me.StarDetectorSettingsToolStripMenuItem.Size = New System.Drawing.Size(185, 22)
        Me.StarDetectorSettingsToolStripMenuItem.Text = "Star detector settings"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem3, Me.ToolStripMenuItem2, Me.InfoToolStripMenuItem})
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(52, 20)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EnglishToolStripMenuItem, Me.GermanToolStripMenuItem})
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(117, 22)
        Me.ToolStripMenuItem3.Text = "ReadMe"
        '
        'EnglishToolStripMenuItem
        '
        Me.EnglishToolStripMenuItem.Name = "EnglishToolStripMenuItem"
        Me.EnglishToolStripMenuItem.Size = New System.Drawing.Size(116, 22)
        Me.EnglishToolStripMenuItem.Text = "English"
        '
        'GermanToolStripMenuItem
        '
        Me.GermanToolStripMenuItem.Name = "GermanToolStripMenuItem"
        Me.GermanToolStripMenuItem.Size = New System.Drawing.Size(116, 22)
        Me.GermanToolStripMenuItem.Text = "German"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(114, 6)
        '
        'InfoToolStripMenuItem
        '
        Me.InfoToolStripMenuItem.Name = "InfoToolStripMenuItem"
        Me.InfoToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
        Me.InfoToolStripMenuItem.Text = "Info"
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.DefaultExt = "csv"
        Me.SaveFileDialog1.Filter = "*.csv|*.csv"
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList2.Images.SetKeyName(0, "R.png")
        Me.ImageList2.Images.SetKeyName(1, "G.png")
        Me.ImageList2.Images.SetKeyName(2, "B.png")
        Me.ImageList2.Images.SetKeyName(3, "R2G.png")
        Me.ImageList2.Images.SetKeyName(4, "R2B.png")
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolSolveFile})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(172, 26)
        '
        'toolSolveFile
        '
        Me.toolSolveFile.Name = "toolSolveFile"
        Me.toolSolveFile.Size = New System.Drawing.Size(171, 22)
        Me.toolSolveFile.Text = "Plate solve this file"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(976, 682)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "FluXX - Photometric RGB Calibration"
        Me.gbEstimatedCoordinates.ResumeLayout(False)
        Me.gbEstimatedCoordinates.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.numNobs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTop.ResumeLayout(False)
        Me.pnlLeftInTop.ResumeLayout(False)
        Me.pnlLeftInTop.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.pnlHelpExtinction.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTopInBottom.ResumeLayout(False)
        Me.pnlTopInBottom.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
