<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormViewRegression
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
        Me.pnlPlot = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'pnlPlot
        '
        Me.pnlPlot.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlPlot.Location = New System.Drawing.Point(80, 35)
        Me.pnlPlot.Name = "pnlPlot"
        Me.pnlPlot.Size = New System.Drawing.Size(500, 500)
        Me.pnlPlot.TabIndex = 1
        '
        'FormViewRegression
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(667, 593)
        Me.Controls.Add(Me.pnlPlot)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MinimizeBox = False
        Me.Name = "FormViewRegression"
        Me.Text = "FormViewRegression"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlPlot As System.Windows.Forms.Panel
End Class
