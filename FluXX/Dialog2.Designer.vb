<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Dialog2
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbDETECT_MINAREA = New System.Windows.Forms.TextBox()
        Me.tbDETECT_THRESH = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbANALYSIS_THRESH = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tbFILTER_THRESH = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tbSATUR_LEVEL = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cbFilter = New System.Windows.Forms.CheckBox()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.cmbConvolution = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(109, 411)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(219, 45)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(4, 5)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(100, 35)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(114, 5)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(100, 35)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Abbrechen"
        '
        'ToolTip1
        '
        Me.ToolTip1.AutomaticDelay = 1000
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ToolTip1.ToolTipTitle = "FluXX RGB Calibration"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(159, 20)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "DETECT_MINAREA "
        '
        'tbDETECT_MINAREA
        '
        Me.tbDETECT_MINAREA.Location = New System.Drawing.Point(229, 20)
        Me.tbDETECT_MINAREA.Name = "tbDETECT_MINAREA"
        Me.tbDETECT_MINAREA.Size = New System.Drawing.Size(100, 26)
        Me.tbDETECT_MINAREA.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.tbDETECT_MINAREA, "Minimum number of pixels above threshold triggering detection.")
        '
        'tbDETECT_THRESH
        '
        Me.tbDETECT_THRESH.Location = New System.Drawing.Point(229, 63)
        Me.tbDETECT_THRESH.Name = "tbDETECT_THRESH"
        Me.tbDETECT_THRESH.Size = New System.Drawing.Size(100, 26)
        Me.tbDETECT_THRESH.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.tbDETECT_THRESH, "Detection threshold: (ADUs or relative to Background RMS, see THRESH TYPE)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 66)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(152, 20)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "DETECT_THRESH "
        '
        'tbANALYSIS_THRESH
        '
        Me.tbANALYSIS_THRESH.Location = New System.Drawing.Point(229, 105)
        Me.tbANALYSIS_THRESH.Name = "tbANALYSIS_THRESH"
        Me.tbANALYSIS_THRESH.Size = New System.Drawing.Size(100, 26)
        Me.tbANALYSIS_THRESH.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 108)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(169, 20)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "ANALYSIS_THRESH "
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 198)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(131, 20)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "ConvolutionFilter "
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 156)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(69, 20)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "FILTER "
        '
        'tbFILTER_THRESH
        '
        Me.tbFILTER_THRESH.Location = New System.Drawing.Point(229, 246)
        Me.tbFILTER_THRESH.Name = "tbFILTER_THRESH"
        Me.tbFILTER_THRESH.Size = New System.Drawing.Size(100, 26)
        Me.tbFILTER_THRESH.TabIndex = 12
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 249)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(145, 20)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "FILTER_THRESH "
        '
        'tbSATUR_LEVEL
        '
        Me.tbSATUR_LEVEL.Location = New System.Drawing.Point(229, 297)
        Me.tbSATUR_LEVEL.Name = "tbSATUR_LEVEL"
        Me.tbSATUR_LEVEL.Size = New System.Drawing.Size(100, 26)
        Me.tbSATUR_LEVEL.TabIndex = 18
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 300)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(128, 20)
        Me.Label9.TabIndex = 17
        Me.Label9.Text = "SATUR_LEVEL "
        '
        'cbFilter
        '
        Me.cbFilter.AutoSize = True
        Me.cbFilter.Location = New System.Drawing.Point(229, 155)
        Me.cbFilter.Name = "cbFilter"
        Me.cbFilter.Size = New System.Drawing.Size(57, 24)
        Me.cbFilter.TabIndex = 23
        Me.cbFilter.Text = "Off"
        Me.ToolTip1.SetToolTip(Me.cbFilter, "If true, filtering is applied to the data before extraction")
        Me.cbFilter.UseVisualStyleBackColor = True
        '
        'btnDefaults
        '
        Me.btnDefaults.Location = New System.Drawing.Point(16, 361)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(99, 35)
        Me.btnDefaults.TabIndex = 24
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'cmbConvolution
        '
        Me.cmbConvolution.FormattingEnabled = True
        Me.cmbConvolution.Items.AddRange(New Object() {"3x3", "5x5"})
        Me.cmbConvolution.Location = New System.Drawing.Point(229, 195)
        Me.cmbConvolution.Name = "cmbConvolution"
        Me.cmbConvolution.Size = New System.Drawing.Size(100, 28)
        Me.cmbConvolution.TabIndex = 25
        '
        'Dialog2
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(345, 474)
        Me.Controls.Add(Me.cmbConvolution)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.cbFilter)
        Me.Controls.Add(Me.tbSATUR_LEVEL)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.tbFILTER_THRESH)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbANALYSIS_THRESH)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tbDETECT_THRESH)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbDETECT_MINAREA)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Dialog2"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Star detector settings"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout

End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents OK_Button As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Label1 As Label
    Friend WithEvents tbDETECT_MINAREA As TextBox
    Friend WithEvents tbDETECT_THRESH As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents tbANALYSIS_THRESH As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents tbFILTER_THRESH As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents tbSATUR_LEVEL As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents cbFilter As CheckBox
    Friend WithEvents btnDefaults As Button
    Friend WithEvents cmbConvolution As ComboBox
End Class
