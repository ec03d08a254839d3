''' <summary>
''' Shows a caller-supplied DataTable in a three-column grid with Key, Value and Comment fields,
''' plus a checkbox that keeps the window on top. The Load handler builds the columns, setTable
''' binds the table to them, and each resize stretches the last column to fill the grid.
''' </summary>
Public Class FormStarInfo
    Private Sub FormStarInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        With dgv
            .Columns.Clear()
            ' Columns are declared by hand and bound through DataPropertyName, so only table
            ' columns named Key, Value and Comment are shown.
            .AutoGenerateColumns = False
            .Columns.Add("Key", "Name")
            .Columns.Add("Value", "Value")
            .Columns.Add("Comment", "Comment")
            .Columns("Key").DataPropertyName = "Key"
            .Columns("Value").DataPropertyName = "Value"
            .Columns("Comment").DataPropertyName = "Comment"
            .Columns("Key").Width = 128
            .Columns("Value").Width = 144
            .Columns("Comment").Width = 300
            Dim xStyle = New DataGridViewCellStyle()
            xStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            .Columns("Key").DefaultCellStyle = xStyle
            xStyle = New DataGridViewCellStyle()
            xStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            .Columns("Value").DefaultCellStyle = xStyle
        End With

    End Sub
    Public Sub setTable(tbl As DataTable)
        dgv.DataSource = tbl
    End Sub

    Private Sub cbOnTop_CheckedChanged(sender As Object, e As EventArgs) Handles cbOnTop.CheckedChanged
        Me.TopMost = cbOnTop.Checked
    End Sub

    Private Sub FormStarInfo_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        If dgv.ColumnCount > 0 Then
            ' The Comment column takes the remaining width but never less than its MinimumWidth; a
            ' 600-pixel client area gives 600 - 128 - 144 - 2 = 326.
            dgv.Columns(2).Width = Math.Max(dgv.Columns(2).MinimumWidth, dgv.ClientRectangle.Width - dgv.Columns(0).Width - dgv.Columns(1).Width - 2)
        End If
    End Sub
End Class
