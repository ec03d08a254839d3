<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormNotepad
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tbText = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'tbText
        '
        Me.tbText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbText.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.tbText.Multiline = True
        Me.tbText.Name = "tbText"
        Me.tbText.ReadOnly = True
        Me.tbText.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbText.WordWrap = False
        '
        'FormNotepad
        '
        Me.ClientSize = New System.Drawing.Size(640, 480)
        Me.Controls.Add(Me.tbText)
        Me.Name = "FormNotepad"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tbText As System.Windows.Forms.TextBox

End Class
