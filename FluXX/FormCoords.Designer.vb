<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCoords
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormCoords))
        Me.cbOnTop = New System.Windows.Forms.CheckBox()
        Me.tbDec = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbRa = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnSet = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'cbOnTop
        '
        Me.cbOnTop.AllowDrop = True
        Me.cbOnTop.AutoSize = True
        Me.cbOnTop.Checked = True
        Me.cbOnTop.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbOnTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbOnTop.Location = New System.Drawing.Point(0, 0)
        Me.cbOnTop.Name = "cbOnTop"
        Me.cbOnTop.Size = New System.Drawing.Size(145, 17)
        Me.cbOnTop.TabIndex = 2
        Me.cbOnTop.Text = "stay on top"
        Me.cbOnTop.UseVisualStyleBackColor = True
        '
        'tbDec
        '
        Me.tbDec.AllowDrop = True
        Me.tbDec.Location = New System.Drawing.Point(44, 55)
        Me.tbDec.Name = "tbDec"
        Me.tbDec.Size = New System.Drawing.Size(82, 20)
        Me.tbDec.TabIndex = 16
        Me.tbDec.Text = "+00 00 00.000"
        Me.tbDec.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label4
        '
        Me.Label4.AllowDrop = True
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 58)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(29, 13)
        Me.Label4.TabIndex = 15
        Me.Label4.Text = "DEC"
        '
        'tbRa
        '
        Me.tbRa.AllowDrop = True
        Me.tbRa.Location = New System.Drawing.Point(44, 26)
        Me.tbRa.Name = "tbRa"
        Me.tbRa.Size = New System.Drawing.Size(82, 20)
        Me.tbRa.TabIndex = 14
        Me.tbRa.Text = "+00 00 00.000"
        Me.tbRa.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label3
        '
        Me.Label3.AllowDrop = True
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 29)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(22, 13)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "RA"
        '
        'btnSet
        '
        Me.btnSet.AllowDrop = True
        Me.btnSet.Location = New System.Drawing.Point(44, 81)
        Me.btnSet.Name = "btnSet"
        Me.btnSet.Size = New System.Drawing.Size(54, 23)
        Me.btnSet.TabIndex = 17
        Me.btnSet.Text = "Set"
        Me.btnSet.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        Me.btnRemove.AllowDrop = True
        Me.btnRemove.ImageIndex = 0
        Me.btnRemove.ImageList = Me.ImageList1
        Me.btnRemove.Location = New System.Drawing.Point(103, 81)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(23, 23)
        Me.btnRemove.TabIndex = 18
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "exit16x16.png")
        '
        'FormCoords
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(145, 112)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnSet)
        Me.Controls.Add(Me.tbDec)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbRa)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cbOnTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormCoords"
        Me.Text = "Ra, Dec (J2000)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cbOnTop As CheckBox
    Friend WithEvents tbDec As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents tbRa As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents btnSet As Button
    Friend WithEvents btnRemove As Button
    Friend WithEvents ImageList1 As ImageList
End Class
