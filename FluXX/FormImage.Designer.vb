<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormImage
	Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then components.Dispose()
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
		components = New ComponentModel.Container()
		Me.Panel1 = New System.Windows.Forms.Panel()
		Me.btnRot = New System.Windows.Forms.Button()
		Me.trkShadows = New System.Windows.Forms.TrackBar()
		Me.lblShadowsDefault = New System.Windows.Forms.Label()
		Me.trkTarget = New System.Windows.Forms.TrackBar()
		Me.tbAngleSeparation = New System.Windows.Forms.TextBox()
		Me.Label8 = New System.Windows.Forms.Label()
		Me.GroupBox1 = New System.Windows.Forms.GroupBox()
		Me.cbLimit = New System.Windows.Forms.CheckBox()
		Me.rbOff = New System.Windows.Forms.RadioButton()
		Me.rbAllStars = New System.Windows.Forms.RadioButton()
		Me.rbCommon = New System.Windows.Forms.RadioButton()
		Me.rbCatalog = New System.Windows.Forms.RadioButton()
		Me.rbSelected = New System.Windows.Forms.RadioButton()
		Me.cbStarInfo = New System.Windows.Forms.CheckBox()
		Me.tbY = New System.Windows.Forms.TextBox()
		Me.Label6 = New System.Windows.Forms.Label()
		Me.tbX = New System.Windows.Forms.TextBox()
		Me.Label7 = New System.Windows.Forms.Label()
		Me.btnSizeUp = New System.Windows.Forms.Button()
		Me.btnSizeDn = New System.Windows.Forms.Button()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.tbDec = New System.Windows.Forms.TextBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.tbRa = New System.Windows.Forms.TextBox()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.lblTargetDefault = New System.Windows.Forms.Label()
		Me.cbCross = New System.Windows.Forms.CheckBox()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.vbx = New ViewBox.ViewBox()
		Me.btnStarPos = New System.Windows.Forms.Button()
		Me.Panel1.SuspendLayout()
		CType(Me.trkShadows, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.trkTarget, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.GroupBox1.SuspendLayout()
		Me.SuspendLayout()
		'
		'Panel1
		'
		Me.Panel1.Controls.Add(Me.btnRot)
		Me.Panel1.Controls.Add(Me.trkShadows)
		Me.Panel1.Controls.Add(Me.lblShadowsDefault)
		Me.Panel1.Controls.Add(Me.trkTarget)
		Me.Panel1.Controls.Add(Me.tbAngleSeparation)
		Me.Panel1.Controls.Add(Me.Label8)
		Me.Panel1.Controls.Add(Me.GroupBox1)
		Me.Panel1.Controls.Add(Me.cbStarInfo)
		Me.Panel1.Controls.Add(Me.tbY)
		Me.Panel1.Controls.Add(Me.Label6)
		Me.Panel1.Controls.Add(Me.tbX)
		Me.Panel1.Controls.Add(Me.Label7)
		Me.Panel1.Controls.Add(Me.btnSizeUp)
		Me.Panel1.Controls.Add(Me.btnSizeDn)
		Me.Panel1.Controls.Add(Me.Label5)
		Me.Panel1.Controls.Add(Me.tbDec)
		Me.Panel1.Controls.Add(Me.Label4)
		Me.Panel1.Controls.Add(Me.tbRa)
		Me.Panel1.Controls.Add(Me.Label3)
		Me.Panel1.Controls.Add(Me.lblTargetDefault)
		Me.Panel1.Controls.Add(Me.cbCross)
		Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
		Me.Panel1.Location = New System.Drawing.Point(0, 0)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(1068, 58)
		Me.Panel1.TabIndex = 0
		'
		'btnRot
		'
		Me.btnRot.Font = New System.Drawing.Font("Webdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
		Me.btnRot.Location = New System.Drawing.Point(851, 22)
		Me.btnRot.Name = "btnRot"
		Me.btnRot.Size = New System.Drawing.Size(23, 23)
		Me.btnRot.TabIndex = 29
		Me.btnRot.Text = "q"
		Me.btnRot.UseVisualStyleBackColor = True
		'
		'trkShadows
		'
		Me.trkShadows.AutoSize = False
		Me.trkShadows.Location = New System.Drawing.Point(929, 28)
		Me.trkShadows.Maximum = 0
		Me.trkShadows.Minimum = -100
		Me.trkShadows.Name = "trkShadows"
		Me.trkShadows.Size = New System.Drawing.Size(128, 20)
		Me.trkShadows.TabIndex = 28
		Me.trkShadows.TickFrequency = 10
		Me.trkShadows.Value = -28
		'
		'lblShadowsDefault
		'
		Me.lblShadowsDefault.AutoSize = True
		Me.lblShadowsDefault.Location = New System.Drawing.Point(880, 30)
		Me.lblShadowsDefault.Name = "lblShadowsDefault"
		Me.lblShadowsDefault.Size = New System.Drawing.Size(46, 13)
		Me.lblShadowsDefault.TabIndex = 27
		Me.lblShadowsDefault.Text = "Shadow"
		Me.ToolTip1.SetToolTip(Me.lblShadowsDefault, "shadows clipping point in units of sigma left of the median, double click here t" & _
        "o set the default")
		'
		'trkTarget
		'
		Me.trkTarget.AutoSize = False
		Me.trkTarget.Location = New System.Drawing.Point(929, 5)
		Me.trkTarget.Maximum = 100
		Me.trkTarget.Name = "trkTarget"
		Me.trkTarget.Size = New System.Drawing.Size(128, 20)
		Me.trkTarget.TabIndex = 26
		Me.trkTarget.TickFrequency = 10
		Me.trkTarget.Value = 25
		'
		'tbAngleSeparation
		'
		Me.tbAngleSeparation.Location = New System.Drawing.Point(243, 31)
		Me.tbAngleSeparation.Name = "tbAngleSeparation"
		Me.tbAngleSeparation.ReadOnly = True
		Me.tbAngleSeparation.Size = New System.Drawing.Size(82, 20)
		Me.tbAngleSeparation.TabIndex = 25
		Me.tbAngleSeparation.Text = " "
		Me.tbAngleSeparation.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		Me.ToolTip1.SetToolTip(Me.tbAngleSeparation, "the pixel location in the Y-axis")
		'
		'Label8
		'
		Me.Label8.AutoSize = True
		Me.Label8.Location = New System.Drawing.Point(239, 8)
		Me.Label8.Name = "Label8"
		Me.Label8.Size = New System.Drawing.Size(65, 13)
		Me.Label8.TabIndex = 24
		Me.Label8.Text = "Angular dist."
		'
		'GroupBox1
		'
		Me.GroupBox1.Controls.Add(Me.btnStarPos)
		Me.GroupBox1.Controls.Add(Me.cbLimit)
		Me.GroupBox1.Controls.Add(Me.rbOff)
		Me.GroupBox1.Controls.Add(Me.rbAllStars)
		Me.GroupBox1.Controls.Add(Me.rbCommon)
		Me.GroupBox1.Controls.Add(Me.rbCatalog)
		Me.GroupBox1.Controls.Add(Me.rbSelected)
		Me.GroupBox1.Location = New System.Drawing.Point(329, 7)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(391, 46)
		Me.GroupBox1.TabIndex = 23
		Me.GroupBox1.TabStop = False
		Me.GroupBox1.Text = "Star locations"
		'
		'cbLimit
		'
		Me.cbLimit.AutoSize = True
		Me.cbLimit.Font = New System.Drawing.Font("Symbol", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
		Me.cbLimit.Location = New System.Drawing.Point(316, 21)
		Me.cbLimit.Margin = New System.Windows.Forms.Padding(2)
		Me.cbLimit.Name = "cbLimit"
		Me.cbLimit.Size = New System.Drawing.Size(35, 17)
		Me.cbLimit.TabIndex = 6
		Me.cbLimit.Text = "L"
		Me.ToolTip1.SetToolTip(Me.cbLimit, "draw marker around object with limited magnitude")
		Me.cbLimit.UseVisualStyleBackColor = True
		'
		'rbOff
		'
		Me.rbOff.AutoSize = True
		Me.rbOff.Location = New System.Drawing.Point(276, 19)
		Me.rbOff.Name = "rbOff"
		Me.rbOff.Size = New System.Drawing.Size(37, 17)
		Me.rbOff.TabIndex = 5
		Me.rbOff.TabStop = True
		Me.rbOff.Text = "off"
		Me.ToolTip1.SetToolTip(Me.rbOff, "show locations of relevant stars for the solution")
		Me.rbOff.UseVisualStyleBackColor = True
		'
		'rbAllStars
		'
		Me.rbAllStars.AutoSize = True
		Me.rbAllStars.Location = New System.Drawing.Point(6, 19)
		Me.rbAllStars.Name = "rbAllStars"
		Me.rbAllStars.Size = New System.Drawing.Size(60, 17)
		Me.rbAllStars.TabIndex = 1
		Me.rbAllStars.TabStop = True
		Me.rbAllStars.Text = "AllStars"
		Me.ToolTip1.SetToolTip(Me.rbAllStars, "show locations of all stars, found by SExtractor")
		Me.rbAllStars.UseVisualStyleBackColor = True
		'
		'rbCommon
		'
		Me.rbCommon.AutoSize = True
		Me.rbCommon.Location = New System.Drawing.Point(71, 19)
		Me.rbCommon.Name = "rbCommon"
		Me.rbCommon.Size = New System.Drawing.Size(66, 17)
		Me.rbCommon.TabIndex = 2
		Me.rbCommon.TabStop = True
		Me.rbCommon.Text = "Common"
		Me.ToolTip1.SetToolTip(Me.rbCommon, "show locations of relevant joind stars ")
		Me.rbCommon.UseVisualStyleBackColor = True
		'
		'rbCatalog
		'
		Me.rbCatalog.AutoSize = True
		Me.rbCatalog.Location = New System.Drawing.Point(141, 19)
		Me.rbCatalog.Name = "rbCatalog"
		Me.rbCatalog.Size = New System.Drawing.Size(61, 17)
		Me.rbCatalog.TabIndex = 3
		Me.rbCatalog.TabStop = True
		Me.rbCatalog.Text = "Catalog"
		Me.ToolTip1.SetToolTip(Me.rbCatalog, "show locations of relevant stars from the catalog search")
		Me.rbCatalog.UseVisualStyleBackColor = True
		'
		'rbSelected
		'
		Me.rbSelected.AutoSize = True
		Me.rbSelected.Location = New System.Drawing.Point(206, 19)
		Me.rbSelected.Name = "rbSelected"
		Me.rbSelected.Size = New System.Drawing.Size(67, 17)
		Me.rbSelected.TabIndex = 4
		Me.rbSelected.TabStop = True
		Me.rbSelected.Text = "Selected"
		Me.ToolTip1.SetToolTip(Me.rbSelected, "show locations of relevant stars for the solution")
		Me.rbSelected.UseVisualStyleBackColor = True
		'
		'cbStarInfo
		'
		Me.cbStarInfo.AutoSize = True
		Me.cbStarInfo.Enabled = False
		Me.cbStarInfo.Location = New System.Drawing.Point(726, 8)
		Me.cbStarInfo.Name = "cbStarInfo"
		Me.cbStarInfo.Size = New System.Drawing.Size(66, 17)
		Me.cbStarInfo.TabIndex = 22
		Me.cbStarInfo.Text = "Star Info"
		Me.ToolTip1.SetToolTip(Me.cbStarInfo, "displays star properties and transformed values by mouse click")
		Me.cbStarInfo.UseVisualStyleBackColor = True
		'
		'tbY
		'
		Me.tbY.Location = New System.Drawing.Point(153, 32)
		Me.tbY.Name = "tbY"
		Me.tbY.ReadOnly = True
		Me.tbY.Size = New System.Drawing.Size(82, 20)
		Me.tbY.TabIndex = 21
		Me.tbY.Text = " "
		Me.tbY.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		Me.ToolTip1.SetToolTip(Me.tbY, "the pixel location in the Y-axis")
		'
		'Label6
		'
		Me.Label6.AutoSize = True
		Me.Label6.Location = New System.Drawing.Point(118, 35)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(14, 13)
		Me.Label6.TabIndex = 20
		Me.Label6.Text = "Y"
		'
		'tbX
		'
		Me.tbX.Location = New System.Drawing.Point(31, 32)
		Me.tbX.Name = "tbX"
		Me.tbX.ReadOnly = True
		Me.tbX.Size = New System.Drawing.Size(82, 20)
		Me.tbX.TabIndex = 19
		Me.tbX.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		Me.ToolTip1.SetToolTip(Me.tbX, "the pixel location in the X-axis")
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.Location = New System.Drawing.Point(3, 35)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(14, 13)
		Me.Label7.TabIndex = 18
		Me.Label7.Text = "X"
		'
		'btnSizeUp
		'
		Me.btnSizeUp.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnSizeUp.Location = New System.Drawing.Point(800, 22)
		Me.btnSizeUp.Name = "btnSizeUp"
		Me.btnSizeUp.Size = New System.Drawing.Size(23, 23)
		Me.btnSizeUp.TabIndex = 17
		Me.btnSizeUp.Text = "+"
		Me.btnSizeUp.UseVisualStyleBackColor = True
		'
		'btnSizeDn
		'
		Me.btnSizeDn.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnSizeDn.Location = New System.Drawing.Point(824, 22)
		Me.btnSizeDn.Name = "btnSizeDn"
		Me.btnSizeDn.Size = New System.Drawing.Size(23, 23)
		Me.btnSizeDn.TabIndex = 16
		Me.btnSizeDn.Text = "-"
		Me.btnSizeDn.UseVisualStyleBackColor = True
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Location = New System.Drawing.Point(796, 6)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(27, 13)
		Me.Label5.TabIndex = 15
		Me.Label5.Text = "Size"
		'
		'tbDec
		'
		Me.tbDec.Location = New System.Drawing.Point(153, 6)
		Me.tbDec.Name = "tbDec"
		Me.tbDec.ReadOnly = True
		Me.tbDec.Size = New System.Drawing.Size(82, 20)
		Me.tbDec.TabIndex = 12
		Me.tbDec.Text = "+00 00 00.000"
		Me.tbDec.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		Me.ToolTip1.SetToolTip(Me.tbDec, "the current Declination under the mouse cursor (J2000)")
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(118, 9)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(29, 13)
		Me.Label4.TabIndex = 11
		Me.Label4.Text = "DEC"
		'
		'tbRa
		'
		Me.tbRa.Location = New System.Drawing.Point(31, 6)
		Me.tbRa.Name = "tbRa"
		Me.tbRa.ReadOnly = True
		Me.tbRa.Size = New System.Drawing.Size(82, 20)
		Me.tbRa.TabIndex = 10
		Me.tbRa.Text = "+00 00 00.000"
		Me.tbRa.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		Me.ToolTip1.SetToolTip(Me.tbRa, "the current RightAscension under the mouse cursor (J2000)")
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Location = New System.Drawing.Point(3, 9)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(22, 13)
		Me.Label3.TabIndex = 9
		Me.Label3.Text = "RA"
		'
		'lblTargetDefault
		'
		Me.lblTargetDefault.AutoSize = True
		Me.lblTargetDefault.Location = New System.Drawing.Point(880, 7)
		Me.lblTargetDefault.Name = "lblTargetDefault"
		Me.lblTargetDefault.Size = New System.Drawing.Size(38, 13)
		Me.lblTargetDefault.TabIndex = 7
		Me.lblTargetDefault.Text = "Target"
		Me.ToolTip1.SetToolTip(Me.lblTargetDefault, "adjust the image background, double click to set the default")
		'
		'cbCross
		'
		Me.cbCross.AutoSize = True
		Me.cbCross.Location = New System.Drawing.Point(726, 29)
		Me.cbCross.Name = "cbCross"
		Me.cbCross.Size = New System.Drawing.Size(69, 17)
		Me.cbCross.TabIndex = 0
		Me.cbCross.Text = "Crosshair"
		Me.ToolTip1.SetToolTip(Me.cbCross, "displays a crosshair curser, when selected")
		Me.cbCross.UseVisualStyleBackColor = True
		'
		'ToolTip1
		'
		Me.ToolTip1.AutomaticDelay = 1000
		Me.ToolTip1.IsBalloon = True
		Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
		Me.ToolTip1.ToolTipTitle = "FluXX RGB Calibration"
		'
		'vbx
		'
		Me.vbx.AutoResizeForm = False
		Me.vbx.BackColor = System.Drawing.Color.DimGray
		Me.vbx.Cross = False
		Me.vbx.CrossColor = System.Drawing.Color.White
		Me.vbx.Dock = System.Windows.Forms.DockStyle.Fill
		Me.vbx.Geometry = ImageData.View.ImageFlip.None
		Me.vbx.Inverted = False
		Me.vbx.Location = New System.Drawing.Point(0, 58)
		Me.vbx.Margin = New System.Windows.Forms.Padding(1)
		Me.vbx.MaxZoom = 8.0R
		Me.vbx.MinZoom = 0.05R
		Me.vbx.Name = "vbx"
		Me.vbx.SearchBox = 32
		Me.vbx.ShadowsClipping = -1.25R
		Me.vbx.Size = New System.Drawing.Size(1068, 577)
		Me.vbx.STF_SHADOWS_CLIP = -1.25R
		Me.vbx.STF_TARGET_BKG = 0.25R
		Me.vbx.TabIndex = 1
		Me.vbx.TargetBackground = 0.25R
		Me.vbx.Zoom = 1.0R
		'
		'btnStarPos
		'
		Me.btnStarPos.Enabled = False
		Me.btnStarPos.Font = New System.Drawing.Font("Symbol", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
		Me.btnStarPos.Location = New System.Drawing.Point(356, 17)
		Me.btnStarPos.Name = "btnStarPos"
		Me.btnStarPos.Size = New System.Drawing.Size(23, 23)
		Me.btnStarPos.TabIndex = 7
		Me.btnStarPos.Text = "Å"
		Me.ToolTip1.SetToolTip(Me.btnStarPos, "select a position by known coordinates")
		Me.btnStarPos.UseVisualStyleBackColor = True
		'
		'FormImage
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(1068, 635)
		Me.Controls.Add(Me.vbx)
		Me.Controls.Add(Me.Panel1)
		Me.KeyPreview = True
		Me.Name = "FormImage"
		Me.Text = "FormImage"
		Me.Panel1.ResumeLayout(False)
		Me.Panel1.PerformLayout()
		CType(Me.trkShadows, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.trkTarget, System.ComponentModel.ISupportInitialize).EndInit()
		Me.GroupBox1.ResumeLayout(False)
		Me.GroupBox1.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents Panel1 As Windows.Forms.Panel
	Friend WithEvents vbx As ViewBox.ViewBox
	Friend WithEvents cbCross As Windows.Forms.CheckBox
	Friend WithEvents rbSelected As Windows.Forms.RadioButton
	Friend WithEvents rbCatalog As Windows.Forms.RadioButton
	Friend WithEvents rbCommon As Windows.Forms.RadioButton
	Friend WithEvents rbAllStars As Windows.Forms.RadioButton
	Friend WithEvents lblTargetDefault As Windows.Forms.Label
	Friend WithEvents tbDec As Windows.Forms.TextBox
	Friend WithEvents Label4 As Windows.Forms.Label
	Friend WithEvents tbRa As Windows.Forms.TextBox
	Friend WithEvents Label3 As Windows.Forms.Label
	Friend WithEvents ToolTip1 As Windows.Forms.ToolTip
	Friend WithEvents btnSizeUp As Windows.Forms.Button
	Friend WithEvents btnSizeDn As Windows.Forms.Button
	Friend WithEvents Label5 As Windows.Forms.Label
	Friend WithEvents tbY As Windows.Forms.TextBox
	Friend WithEvents Label6 As Windows.Forms.Label
	Friend WithEvents tbX As Windows.Forms.TextBox
	Friend WithEvents Label7 As Windows.Forms.Label
	Friend WithEvents GroupBox1 As Windows.Forms.GroupBox
	Friend WithEvents cbStarInfo As Windows.Forms.CheckBox
	Friend WithEvents tbAngleSeparation As Windows.Forms.TextBox
	Friend WithEvents Label8 As Windows.Forms.Label
	Friend WithEvents trkShadows As Windows.Forms.TrackBar
	Friend WithEvents lblShadowsDefault As Windows.Forms.Label
	Friend WithEvents trkTarget As Windows.Forms.TrackBar
    Friend WithEvents rbOff As Windows.Forms.RadioButton
    Friend WithEvents btnRot As Windows.Forms.Button
    Friend WithEvents cbLimit As Windows.Forms.CheckBox
    Friend WithEvents btnStarPos As Windows.Forms.Button
End Class
