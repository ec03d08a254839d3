' Shows a copy of a photometric catalog: setCatalog writes the table's extended properties into a
' rich text box, binds the grid to the copy's view, and gives columns tooltips and .NET numeric
' format strings. CellFormatting applies those strings to Double cells. Selection is kept in step
' across open forms by reflection. Choosing a single grid row sets the catalog's record index and
' calls a public selectCatalogRecord on every other open form that has one, passing this form as
' the sender. Incoming calls whose sender is this form are ignored.
Imports System.Reflection
Public Class FormCatalogView
    ''' <summary>
    ''' Set only by setCatalog, which must run before selectCatalogRecord or a selection change
    ''' reads it.
    ''' </summary>
    Dim catalog As PhotometricRGB

    Sub setCatalog(catalog As PhotometricRGB)
        Dim ra As Double, dec As Double
        ' The later RecordIndex, filter and sort changes are made on the object returned by clone,
        ' not on the argument passed in.
        Me.catalog = catalog.clone
        With Me.catalog
            .RecordIndex = 0
            .RowFilter = ""
            .View.Sort = "ID"
            ' The keys are read in this fixed order. RAJ2000 comes before DEJ2000, so ra already
            ' holds its value when the DEJ2000 branch writes the combined sexagesimal line; if
            ' RAJ2000 is absent, ra stays 0.
            For Each p As String In {"Catalog", "Object", "RAJ2000", "DEJ2000", "Radius", "MinMag", "MaxMag"}
                Dim prp As Object = .Table.ExtendedProperties(p)
                If (prp IsNot Nothing) Then
                    If (String.Compare(p, "Catalog", True) = 0) Then
                        wrt("Catalog".PadRight(10) + prp.ToString)
                    ElseIf (String.Compare(p, "Object", True) = 0) Then
                        wrt("Object".PadRight(10) + prp.ToString)
                    ElseIf (String.Compare(p, "RAJ2000", True) = 0) Then
                        ra = CDbl(prp)
                        wrt("RAJ2000".PadRight(10) + ra.ToString + " degrees")
                    ElseIf (String.Compare(p, "DEJ2000", True) = 0) Then
                        dec = CDbl(prp)
                        wrt("DEJ2000".PadRight(10) + dec.ToString + " degrees")
                        ' Right ascension is divided by 15 to turn degrees into hours, e.g. 150
                        ' degrees becomes 10 hours before formatting.
                        wrt(Space(10) + HoursToHMS(ra / 15, " ", " ", String.Empty, 3) + ", " + DegreesToDMS(dec, " ", " ", String.Empty, 3))
                    ElseIf (String.Compare(p, "Radius", True) = 0) Then
                        wrt("Radius".PadRight(10) + (CDbl(prp)).ToString("0.0000") + " arc min.")
                    ElseIf (String.Compare(p, "MaxMag", True) = 0) Then
                        wrt("MaxMag".PadRight(10) + (CDbl(prp)).ToString)
                    ElseIf (String.Compare(p, "MinMag", True) = 0) Then
                        wrt("MinMag".PadRight(10) + (CDbl(prp)).ToString)
                    End If
                End If
            Next p
            ' Puts the caret at the start so the box shows the top of the header text rather than
            ' its last line.
            rtb.Select(0, 0)
            dgv.DataSource = .View
            If (catalog.Table.Columns.Contains("Used")) Then
                dgv.Columns("Used").Visible = False
            End If
            ' Each column is matched by its header text. The Tag set on the cell template is the
            ' format string that dgv_CellFormatting later passes to Double.ToString, e.g. F7 gives
            ' seven decimals and F4 gives four.
            For Each col As DataGridViewColumn In dgv.Columns
                If (col.HeaderText = "RAJ2000") Then
                    col.ToolTipText = "Object RightAscension [deg]"
                    col.CellTemplate.Tag = "F7"
                ElseIf (col.HeaderText = "DEJ2000") Then
                    col.ToolTipText = "Object Declination [deg]"
                    col.CellTemplate.Tag = "F7"
                ElseIf (col.HeaderText = "gmag") Then
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "rmag") Then
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "g'mag") Then
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "r'mag") Then
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "i'mag") Then
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "*Rmag") Then
                    col.ToolTipText = "transformed R magnitude"
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "*Gmag") Then
                    col.ToolTipText = "transformed G magnitude"
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "*Bmag") Then
                    col.ToolTipText = "transformed B magnitude"
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "RFlux") Then
                    col.ToolTipText = "Flux from Rmag with MagZeroPoint -21.61"
                    col.CellTemplate.Tag = "E"
                ElseIf (col.HeaderText = "GFlux") Then
                    col.ToolTipText = "Flux from Gmag with MagZeroPoint -21.12"
                    col.CellTemplate.Tag = "E"
                ElseIf (col.HeaderText = "BFlux") Then
                    col.ToolTipText = "Flux from Bmag with MagZeroPoint -20.45"
                    col.CellTemplate.Tag = "E"
                ElseIf (col.HeaderText = "Bmag") Then
                    col.ToolTipText = "Catalog B magnitude"
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "Vmag") Then
                    col.ToolTipText = "Catalog V magnitude"
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "nobs") Then
                    col.ToolTipText = "number of observations"
                    col.CellTemplate.Tag = "D"
                ElseIf (col.HeaderText = "cl") Then
                    col.ToolTipText = "SDSS object class"
                    col.CellTemplate.Tag = "D"
                ElseIf (col.HeaderText = "ID") Then
                    col.ToolTipText = "generic object ID (non standard)"
                ElseIf (col.HeaderText = "X") Then
                    col.ToolTipText = "Object location X"
                    col.CellTemplate.Tag = "F4"
                ElseIf (col.HeaderText = "Y") Then
                    col.ToolTipText = "Object location Y"
                    col.CellTemplate.Tag = "F4"
                End If
            Next col
        End With
    End Sub

    ''' <summary>
    ''' Appends one line to the header text box, ending it with CR LF.
    ''' </summary>
    Private Sub wrt(txt As String)
        Me.rtb.AppendText(txt + vbCrLf)
    End Sub


    Sub selectCatalogRecord(sender As Object, id As String)
        ' Calls that come back from this form's own SelectionChanged broadcast stop here, so forms
        ' do not bounce the selection back and forth.
        If (sender Is Me) Then Exit Sub
        ' No work is needed when the current record already has the requested ID.
        If (catalog.recordValid AndAlso catalog.ID = id) Then Exit Sub
        With catalog
            ' The filter is cleared so every row can be reached; the grid is bound to this View,
            ' so the found index is also the grid row. A header click may have sorted the grid by
            ' another column, so the row is looked up by its ID rather than by the sort key.
            .View.RowFilter = ""
            Dim row As Integer = -1
            For i As Integer = 0 To .View.Count - 1
                If .View(i)("ID").ToString = id Then row = i : Exit For
            Next
            ' If no row has the ID, the selection is cleared, so no stale row stays highlighted.
            If (row > -1) Then
                dgv.ClearSelection()
                dgv.Rows(row).Selected = True
                Dim numOnScreen As Integer = dgv.Rows.GetRowCount(DataGridViewElementStates.Displayed)
                If (numOnScreen > 0) Then
                    ' Scrolls so the selected row sits near the middle. For example, with row 40
                    ' and 20 rows displayed, 40 - 10 gives first row 30. With row 5 and 15 rows
                    ' displayed, 5 - 7.5 rounds to -2 and is clamped to 0.
                    Dim middleRow As Integer = row - numOnScreen / 2
                    If (middleRow < 0) Then middleRow = 0
                    dgv.FirstDisplayedScrollingRowIndex = middleRow
                End If
            Else
                dgv.ClearSelection()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Header cells (index -1) and columns without a Tag keep the grid's default formatting, and so
    ''' does any value that is not a Double.
    ''' </summary>
    Private Sub dgv_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgv.CellFormatting
        If (e.ColumnIndex > -1 And e.RowIndex > -1) Then
            Dim col As DataGridViewColumn = dgv.Columns(e.ColumnIndex)
            If (col.CellTemplate.Tag IsNot Nothing) Then
                If (e.Value.GetType Is GetType(Double)) Then
                    e.Value = CDbl(e.Value).ToString(col.CellTemplate.Tag)
                    e.FormattingApplied = True
                End If
            End If
        End If
    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        ' The open forms are copied into a list first, so the loop does not enumerate
        ' Application.OpenForms while the invoked methods run.
        Dim forms As New List(Of Form)
        For Each frm As Form In Application.OpenForms
            forms.Add(frm)
        Next frm
        ' The broadcast happens only when exactly one row is selected. Clearing the selection or
        ' selecting several rows sends nothing.
        If (dgv.SelectedRows.Count = 1) Then
            For Each frm As Form In forms
                If (frm IsNot Me) Then
                    Dim cr As MethodInfo = frm.GetType.GetMethod("selectCatalogRecord")
                    If (cr IsNot Nothing) Then
                        ' RecordIndex is taken from the grid row index, so catalog.ID reads the ID
                        ' of the selected row.
                        catalog.RecordIndex = dgv.SelectedRows(0).Index
                        ' This form is passed as the sender, which lets the receiver skip it and
                        ' prevents an echo back here.
                        cr.Invoke(frm, {Me, catalog.ID})
                    End If
                End If
            Next frm
        End If
    End Sub


End Class
