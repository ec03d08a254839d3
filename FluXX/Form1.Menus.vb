' Handles the main form's menus, toolbar and buttons: choosing servers and solvers, clearing or
' resetting the three image slots, opening viewer windows, restoring a recent solution, editing
' extinction coefficients, reading and writing settings, and starting a plate solve. The slots are
' indexed 0, 1 and 2 for R, G and B, as the image menus and the VOTable export show. The same
' shared fields, such as fileNames, fileDates, starCollections, catalog and wcs, are passed to
' every viewer, so a viewer shows whatever state the last run or restore left. The extinction
' properties and their TextChanged handlers feed each other, and the Tag of each box keeps the
' last accepted value.
Imports SExtractor.SExtractor.StarExtractor
Imports ViewBox
Imports Krystalware.UploadHelper
Imports Regression
Imports System.Text
Imports System.Data
Imports NetServ.Net.Json
Imports System.Xml
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Raises events that the form can handle with Handles clauses; the star-strings view reads its
    ''' starStrings text.
    ''' </summary>
    Private WithEvents astrometry As WebAstrometry
    ''' <summary>
    ''' Holds the workflow built by the last solve click; each click replaces it with a new one.
    ''' </summary>
    Private WithEvents wf As Workflow

    Private Sub ToolServer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ToolServer.SelectedIndexChanged
        ' The selected display name is the key into servers, and both the name and the URL are
        ' kept in form fields and logged.
        serverCity = CStr(ToolServer.SelectedItem)
        serverURL = servers(serverCity)
        wrt("Server " & serverCity & " " & serverURL)
    End Sub
    Private Sub ToolAstrometryServer_Click(sender As Object, e As EventArgs) Handles ToolAstrometryServer.Click
    End Sub
    Private Sub ToolAstrometryServer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ToolAstrometryServer.SelectedIndexChanged
        ' Same pattern as the server list: the selected name is the key into solvers for the
        ' solver address.
        solver = CStr(ToolAstrometryServer.SelectedItem)
        astrometryNetSolver = solvers(solver)
        wrt("Solver " & solver & " " & astrometryNetSolver)
    End Sub
    Private Sub btnClearTb0_Click(sender As Object, e As EventArgs) Handles btnClearTb0.Click
        ' Empties slot 0's name, text box and label, then lets checkSolveConditions re-evaluate
        ' with that slot empty; the next two handlers do the same for slots 1 and 2.
        fileNames(0) = String.Empty
        tb0.Clear()
        lbl0.Text = ""
        checkSolveConditions()

    End Sub
    Private Sub btnClearTb1_Click(sender As Object, e As EventArgs) Handles btnClearTb1.Click
        fileNames(1) = String.Empty
        tb1.Clear()
        lbl1.Text = ""
        checkSolveConditions()

    End Sub
    Private Sub btnClearTb2_Click(sender As Object, e As EventArgs) Handles btnClearTb2.Click
        fileNames(2) = String.Empty
        tb2.Clear()
        lbl2.Text = ""
        checkSolveConditions()

    End Sub
    Private Sub InfoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InfoToolStripMenuItem.Click
        ' Shown modally and disposed explicitly, because a form shown with ShowDialog is not
        ' disposed when it closes.
        Dim dlg As New AboutBox1
        dlg.ShowDialog()
        dlg.Dispose()
    End Sub
    Private Sub toolShowWCS_Click(sender As Object, e As EventArgs) Handles toolShowWCS.Click
        ' The WCS file is cut into 80-character records, one per output line; a last piece shorter
        ' than 80 characters is dropped, so a 2890-character file gives 36 lines and loses its
        ' last 10 characters.
        If IO.File.Exists(wcsFilename) Then
            Dim file As String
            file = IO.File.ReadAllText(wcsFilename)
            Dim sbWCS As New StringBuilder
            Using tr As IO.TextReader = New IO.StringReader(file)
                Dim length As Integer
                ' StringReader returns fewer than 80 characters only at the end of the text, and 0
                ' once it is used up, which ends the loop.
                Do
                    Dim buffer(79) As Char
                    length = tr.Read(buffer, 0, 80)
                    If length = 80 Then
                        sbWCS.AppendLine(New String(buffer))
                    End If
                Loop While length <> 0
            End Using

            ' Opened modeless with the WCS path as the window title and the caret placed at the
            ' start.
            Dim dlgNotepad As New FormNotepad
            dlgNotepad.tbText.Text = sbWCS.ToString
            dlgNotepad.Text = wcsFilename
            dlgNotepad.tbText.Select(0, 0)
            dlgNotepad.Show()
        End If
    End Sub
    Private Sub ToolShowStarStrings_Click(sender As Object, e As EventArgs) Handles ToolShowStarStrings.Click
        Dim strStarStrings As String = astrometry.starStrings.ToString
        Dim strResult As New StringBuilder
        Dim maxlen1 As Integer = 0
        Dim maxlen2 As Integer = 0
        ' First pass: find the widest value in each column, so the second pass can right-align
        ' both columns. Lines that do not split into exactly two fields on single spaces are
        ' skipped in both passes, including the empty piece after a final line end.
        For Each strLine As String In Split(strStarStrings, Environment.NewLine)
            Dim strValues() As String = Split(strLine, " ")
            If strValues.Length = 2 Then
                If strValues(0).Length > maxlen1 Then maxlen1 = strValues(0).Length
                If strValues(1).Length > maxlen2 Then maxlen2 = strValues(1).Length
            End If
        Next
        ' The extra column of width makes sure at least one space separates the columns: with
        ' widths 4 and 3, the second field is padded to 4, so "12.3" and "456" give "12.3 456".
        maxlen2 += 1

        For Each strLine As String In Split(strStarStrings, Environment.NewLine)
            Dim strValues() As String = Split(strLine, " ")
            If strValues.Length = 2 Then
                strResult.AppendLine(strValues(0).PadLeft(maxlen1) + strValues(1).PadLeft(maxlen2))
            End If
        Next


        Dim dlgNotepad As New FormNotepad
        dlgNotepad.tbText.Text = strResult.ToString
        dlgNotepad.Text = wcsFilename
        dlgNotepad.tbText.Select(0, 0)
        dlgNotepad.Show()

    End Sub
    ''' <summary>
    ''' Tick counts are 100 ns units, so the difference since timerStart converts directly to
    ''' seconds.
    ''' </summary>
    Private Function elapsed() As Double
        Return New TimeSpan(Now.Ticks - timerStart.Ticks).TotalSeconds
    End Function
    Private Sub btnReset_Click(sender As Object, e As EventArgs) Handles btnReset.Click
        resetGUI()
    End Sub
    ''' <summary>
    ''' Clears every slot listed in fileTextBoxes, restores default search inputs, and disables the
    ''' result views until new results exist.
    ''' </summary>
    Private Sub resetGUI()
        If resultTable IsNot Nothing Then resultTable.Rows.Clear()
        For i As Integer = 0 To fileTextBoxes.Count - 1
            fileTextBoxes(i).Text = ""
            ' Clearing the stored file date is the same reset that the star detector settings
            ' dialog uses, where the log says it forces a re-scan.
            fileDates(i) = Nothing
            fileNames(i) = ""
            checklabels(i).Text = " "
        Next
        tbMinMag.Text = "7.0"
        tbMaxMag.Text = "17.0"
        ' The numeric defaults are converted to text implicitly.
        tbMinFlux.Text = 10000
        tbRadius.Text = 5
        tbRa.Text = ""
        tbDec.Text = ""
        tbObject.Text = ""
        cbBlindSolve.Checked = False
        cbSolve.Checked = True
        cbReUseCatalog.Checked = True
        lblWCSStat.Text = " "
        cbSDSSStarsOnly.Checked = True
        tbR.Text = ""
        tbG.Text = ""
        tbB.Text = ""
        rtb.Clear()
        toolImageR.Enabled = False
        toolImageG.Enabled = False
        toolImageB.Enabled = False
        toolRegressionViews.Enabled = False
        toolShowWCS.Enabled = False
        ToolShowStarStrings.Enabled = False
    End Sub

    Private Sub EnglishToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EnglishToolStripMenuItem.Click
        Dim filename As String = programDir
        ' programDir may or may not end in a backslash, so one is added only when needed before
        ' the PDF name.
        If Not filename.EndsWith("\") Then filename &= "\"
        filename &= "FluXX_English.pdf"
        viewPDF(filename)
    End Sub
    Private Sub GermanToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GermanToolStripMenuItem.Click
        Dim filename As String = programDir
        If Not filename.EndsWith("\") Then filename &= "\"
        filename &= "FluXX_German.pdf"
        viewPDF(filename)
    End Sub
    ''' <summary>
    ''' Opens the document with the application the shell associates with it. A missing file or a
    ''' failed start is shown in a system-modal message instead of being thrown to the caller.
    ''' </summary>
    Public Shared Sub viewPDF(ByVal filename As String)
        If IO.File.Exists(filename) Then
            Try
                System.Diagnostics.Process.Start(filename)
            Catch ex As Exception
                MsgBox("Error reading document " & filename, MsgBoxStyle.Information + MsgBoxStyle.SystemModal)
            End Try
        Else
            MsgBox("Document " & filename & " not found", MsgBoxStyle.Information + MsgBoxStyle.SystemModal)
        End If

    End Sub
    Private Sub RGRegression_Click(sender As Object, e As EventArgs) Handles RGRegression.Click
        Dim dlg As New FormViewRegression
        dlg.setParms(1, r2gRegressAnylysis)
        dlg.Show()
    End Sub
    Private Sub RBRegression_Click(sender As Object, e As EventArgs) Handles RBRegression.Click
        Dim dlg As New FormViewRegression
        dlg.setParms(2, r2bRegressAnylysis)
        dlg.Show()
    End Sub
    Private Sub toolImageR_Click(sender As Object, e As EventArgs) Handles toolImageR.Click
        Dim dlg As New FormImage()
        ' Passes the whole fileNames array with the slot index 0 and that slot's magnitude offset;
        ' the G and B handlers use 1 and 2 with the same shared catalog, star collections,
        ' solution stars and WCS.
        dlg.setImageInfo(fileNames, 0, catalog, starCollections, solutionStars, limitingStars, wcs, magnitudeOffsets(0))
        dlg.Show()
    End Sub
    Private Sub toolImageG_Click(sender As Object, e As EventArgs) Handles toolImageG.Click
        Dim dlg As New FormImage()
        dlg.setImageInfo(fileNames, 1, catalog, starCollections, solutionStars, limitingStars, wcs, magnitudeOffsets(1))
        dlg.Show()
    End Sub
    Private Sub toolImageB_Click(sender As Object, e As EventArgs) Handles toolImageB.Click
        Dim dlg As New FormImage()
        dlg.setImageInfo(fileNames, 2, catalog, starCollections, solutionStars, limitingStars, wcs, magnitudeOffsets(2))
        dlg.Show()
    End Sub
    Private Sub ShowCatalogToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles toolShowCatalog.Click
        Dim dlg As New FormCatalogView
        dlg.setCatalog(catalog)
        dlg.Show()

    End Sub

    Private Sub toolSolveFile_Click(sender As Object, e As EventArgs) Handles toolSolveFile.Click
        ' The slot to solve is read from the menu item's Tag.
        Dim i As Integer = CInt(toolSolveFile.Tag)
        wf = New Workflow
        cbSolve.Checked = True
        ' Stars are collected for slot i first and then the plate is solved; exec runs the
        ' appended items.
        wf.append(New WorkItem("Collect Stars", AddressOf collectStars, False, New collectControl(i)), False)
        wf.append(New WorkItem("Solve Plate", AddressOf solvePlate, True), False)
        wrt("Solve " & fileNames(i))
        wf.exec()
    End Sub
    Public Shared Sub FilterRatioAtZenith(ByVal Height As Double, _
                ByVal Extinction_R As Double, ByVal Extinction_G As Double, ByVal Extinction_B As Double, _
                ByVal Intensity_R As Double, ByVal Intensity_G As Double, ByVal Intensity_B As Double, _
                ByRef FilterRatio_R_Zenith As Double, ByRef FilterRatio_G_Zenith As Double, ByRef FilterRatio_B_Zenith As Double)

        ' Transmittance(k, h) is 10^(-0.4·k·(sec(90−h) − 1)), so it is 1 at height 90. At height
        ' 30 the secant is 2, giving 10^(-0.4k): k = 0.128 gives about 0.889, and k = 0.294 gives
        ' about 0.763.
        Dim Transmittance_R As Double = Transmittance(Extinction_R, Height)
        Dim Transmittance_G As Double = Transmittance(Extinction_G, Height)
        Dim Transmittance_B As Double = Transmittance(Extinction_B, Height)
        ' Dividing each measured intensity by its transmittance scales it to what it would be at
        ' the zenith.
        Dim I0_R As Double = Intensity_R / Transmittance_R
        Dim I0_G As Double = Intensity_G / Transmittance_G
        Dim I0_B As Double = Intensity_B / Transmittance_B
        ' The ratios are taken relative to R, so R's ratio is always 1. Near height 0 the cosine
        ' approaches zero, the transmittance tends to 0, and these divisions grow without bound.
        FilterRatio_B_Zenith = I0_B / I0_R
        FilterRatio_G_Zenith = I0_G / I0_R
        FilterRatio_R_Zenith = 1.0

    End Sub
    Public Shared Function Transmittance(ByVal extinction_coefficient As Double, ByVal height As Double) As Double
        ' The airmass is approximated by the secant of the zenith distance, which is 90 minus the
        ' height in degrees. Subtracting 1 makes the loss relative to the zenith rather than to
        ' outside the atmosphere.
        Transmittance = 10 ^ (-0.4 * extinction_coefficient * (1 / Math.Cos((90.0 - height) * Math.PI / 180) - 1))
    End Function
    Private Sub tbLatitude_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tbLatitude.KeyPress
        ' CChar of vbCrLf is its first character, the carriage return that Enter sends to
        ' KeyPress. Selecting the menu item moves focus away, which runs the LostFocus handler
        ' that parses the latitude.
        If e.KeyChar = CChar(vbCrLf) Then
            LatitudeToolStripMenuItem.Select()
        End If
    End Sub
    Private Sub tbLatitude_TextChanged(sender As Object, e As EventArgs) Handles tbLatitude.TextChanged

    End Sub
    Private Function getRegBool(ByVal Key As String, ByVal defaultVal As Boolean) As Boolean
        Dim V As Boolean
        ' GetSetting returns the default's text when the key is absent, and text that does not
        ' parse also falls back to the default, so this never throws on bad stored data.
        If Boolean.TryParse(GetSetting(applId, "Settings", Key, defaultVal.ToString), V) Then
            Return V
        Else
            Return defaultVal
        End If
    End Function
    Private Function getRegDouble(ByVal Key As String, ByVal defaultVal As Double) As Double
        Dim V As Double
        ' Both ToString and TryParse use the current culture, so values written by saveReg read
        ' back the same while the culture does not change.
        If Double.TryParse(GetSetting(applId, "Settings", Key, defaultVal.ToString), V) Then
            Return V
        Else
            Return defaultVal
        End If
    End Function
    Private Function getRegInteger(ByVal Key As String, ByVal defaultVal As Integer) As Integer
        Dim V As Integer
        If Int32.TryParse(GetSetting(applId, "Settings", Key, defaultVal.ToString), V) Then
            Return V
        Else
            Return defaultVal
        End If
    End Function
    Private Function getRegString(ByVal Key As String, ByVal defaultVal As String) As String
        Return GetSetting(applId, "Settings", Key, defaultVal.ToString)
    End Function
    ''' <summary>
    ''' Stores the value's ToString text; the getReg functions parse that text back.
    ''' </summary>
    Private Sub saveReg(ByVal Key As String, ByVal v As Object)
        SaveSetting(applId, "Settings", Key, v.ToString)
    End Sub
    Private Sub FileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FileToolStripMenuItem.Click

    End Sub
    Private Sub RecentSolutionsToolStrip_DropDownItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles RecentSolutionsToolStrip.DropDownItemClicked
        Try
            ' Resetting first clears every field, so anything the row does not restore is left at
            ' its default.
            resetGUI()
            ' FindRows searches on the sort key, so Sort must be set to Object before the lookup.
            ' The menu item text is the object name. If there is no match, indexing (0) throws.
            ' That exception and any later conversion error are written to the log; the form can
            ' be left reset and only partly filled.
            recentSolutionsView.Sort = "Object"
            Dim row As DataRow = recentSolutionsView.FindRows(e.ClickedItem.Text)(0).Row
            ' Each stored file name goes back into its slot: R in 0, G in 1 and B in 2.
            storeFilename(CStr(row.Item("filenameR")), 0)
            storeFilename(CStr(row.Item("filenameG")), 1)
            storeFilename(CStr(row.Item("filenameB")), 2)

            tbObject.Text = CStr(row.Item("Object"))
            tbR.Text = CDbl(row.Item("R")).ToString("0.0000")
            tbG.Text = CDbl(row.Item("G")).ToString("0.0000")
            tbB.Text = CDbl(row.Item("B")).ToString("0.0000")
            ' The stored WCS text is written back to a file in the working directory before
            ' loadWCS runs, with the loaded name cleared first.
            wcsLoadedFilename = String.Empty
            wcsFilename = workingDirectory + row.Item("WCSFilename")
            IO.File.WriteAllText(wcsFilename, CType(row.Item("WCS"), String))
            loadWCS()
            cmbCatalogs.SelectedItem = row.Item("Catalog")
            tbMaxMag.Text = CStr(row.Item("MaxMag"))
            tbMinMag.Text = CStr(row.Item("MinMag"))
            tbMinFlux.Text = CStr(row.Item("MinFlux"))
            ' A NumericUpDown throws if the value is outside its range, which ends in the catch
            ' with the log message.
            numNobs.Value = CDec(row.Item("Nobs"))
            cbSDSSStarsOnly.Checked = CBool(row.Item("Stars"))
        Catch ex As Exception
            wrt("Recent solution " & e.ClickedItem.Text & " not restored: " & ex.Message)
        End Try
    End Sub
    Public Property Extinction_R As Double
        Get
            Return Extinction_R_
        End Get
        Set(value As Double)
            ' Every set writes the backing field, the text box and the Tag. The G and B properties
            ' follow the same pattern.
            Extinction_R_ = value
            ' Tag keeps the last accepted value, and the TextChanged handler restores from it.
            ' Setting Text here raises TextChanged again with text that parses. Text that already
            ' reads as the value, such as "0." while typing 0.5, stays as typed.
            Dim typed As Double
            toolRExtinction.Text = If(Double.TryParse(toolRExtinction.Text, typed) AndAlso typed = value, toolRExtinction.Text, Extinction_R_.ToString())
            toolRExtinction.Tag = value
        End Set
    End Property
    Public Property Extinction_G As Double
        Get
            Return Extinction_G_
        End Get
        Set(value As Double)
            Extinction_G_ = value
            Dim typed As Double
            toolGExtinction.Text = If(Double.TryParse(toolGExtinction.Text, typed) AndAlso typed = value, toolGExtinction.Text, Extinction_G_.ToString())
            toolGExtinction.Tag = value
        End Set
    End Property
    Public Property Extinction_B As Double
        Get
            Return Extinction_B_
        End Get
        Set(value As Double)
            Extinction_B_ = value
            Dim typed As Double
            toolBExtinction.Text = If(Double.TryParse(toolBExtinction.Text, typed) AndAlso typed = value, toolBExtinction.Text, Extinction_B_.ToString())
            toolBExtinction.Tag = value
        End Set
    End Property
    Private Sub toolSetDefaultExtinction_Click(sender As Object, e As EventArgs) Handles toolSetDefaultExtinction.Click
        ' The defaults go through the properties so the text boxes and Tags update too. Each
        ' assignment raises TextChanged, which parses the same value and sets it again without
        ' changing the text.
        Extinction_R = 0.128
        Extinction_G = 0.202
        Extinction_B = 0.294

    End Sub
    Private Sub toolRExtinction_TextChanged(sender As Object, e As EventArgs) Handles toolRExtinction.TextChanged
        ' Before init is set, invalid text is ignored silently. After that, for example with
        ' "abc", the message is shown and the value in Tag is set back, which rewrites the text
        ' and raises TextChanged once more with text that parses.
        Dim initialized As Boolean = init
        Dim value As Double
        Dim isValid As Boolean = Double.TryParse(toolRExtinction.Text, value)
        If isValid Then Extinction_R = value
        If initialized And Not isValid Then
            MsgBox("Invalid value", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "old value restored")
            ' Tag always holds a Double here, because every property set stores the value it
            ' accepts.
            Extinction_R = CDbl(toolRExtinction.Tag)
        End If
    End Sub
    Private Sub toolGExtinction_TextChanged(sender As Object, e As EventArgs) Handles toolGExtinction.TextChanged
        Dim initialized As Boolean = init
        Dim value As Double
        Dim isValid As Boolean = Double.TryParse(toolGExtinction.Text, value)
        If isValid Then Extinction_G = value
        If initialized And Not isValid Then
            MsgBox("Invalid value", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "old value restored")
            Extinction_G = CDbl(toolGExtinction.Tag)
        End If
    End Sub
    Private Sub toolBExtinction_TextChanged(sender As Object, e As EventArgs) Handles toolBExtinction.TextChanged
        Dim initialized As Boolean = init
        Dim value As Double
        Dim isValid As Boolean = Double.TryParse(toolBExtinction.Text, value)
        If isValid Then Extinction_B = value
        If initialized And Not isValid Then
            MsgBox("Invalid value", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "old value restored")
            Extinction_B = CDbl(toolBExtinction.Tag)
        End If
    End Sub
    Private Sub HelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HelpToolStripMenuItem.Click
        Dim pt As Point = Control.MousePosition()
        ' The panel is placed so the pointer lands 32 pixels inside its top-left corner, so
        ' MouseLeave fires only once the pointer moves out of the panel.
        pt.Offset(-32, -32)
        pnlHelpExtinction.Location = Me.PointToClient(pt)
        ' Making the form the parent lets the form-relative point from PointToClient apply, and
        ' BringToFront lifts the panel above other controls.
        pnlHelpExtinction.Parent = Me
        pnlHelpExtinction.BringToFront()
        pnlHelpExtinction.Visible = True
        pnlHelpExtinction.Select()

    End Sub
    Private Sub pnlHelpExtinction_MouseLeave(sender As Object, e As EventArgs) Handles pnlHelpExtinction.MouseLeave
        pnlHelpExtinction.Visible = False
    End Sub

    Private Sub StarDetectorSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StarDetectorSettingsToolStripMenuItem.Click
        Dim dlg As New Dialog2
        If dlg.ShowDialog() = DialogResult.OK Then
            If dlg.changed Then
                ' A fresh three-element array (indexes 0 to 2) of default dates replaces the
                ' stored file dates; the log says this forces the images to be scanned again.
                fileDates = New DateTime(2) {}
                wrt("Star detector settings change forces re-scan of images")
            End If
        End If
        dlg.Dispose()

    End Sub
    Private Sub RDetectedStars_Click(sender As Object, e As EventArgs) Handles RDetectedStars.Click
        Dim dlg As New FormDetectedStars
        dlg.Show()
        dlg.setStarList(starCollections, 0)
    End Sub
    Private Sub GDetectedStars_Click(sender As Object, e As EventArgs) Handles GDetectedStars.Click
        Dim dlg As New FormDetectedStars
        dlg.Show()
        dlg.setStarList(starCollections, 1)
    End Sub
    Private Sub BDetectedStars_Click(sender As Object, e As EventArgs) Handles BDetectedStars.Click
        Dim dlg As New FormDetectedStars
        dlg.Show()
        dlg.setStarList(starCollections, 2)

    End Sub
    Private Sub ToolExportVTTables_Click(sender As Object, e As EventArgs) Handles ToolExportVTTables.Click
        ' The chosen folder is kept in VOTableDirectory for the next time. "RGB"(i) picks the
        ' letter for slot i, and WriteAllText replaces any existing file.
        With FolderBrowserDialog1

            .SelectedPath = VOTableDirectory
            .Description = "Choose a directory for star files VOTable_R.xml, VOTable_G.xml, VOTable_B.xml"
            If .ShowDialog() = DialogResult.OK Then
                VOTableDirectory = .SelectedPath
                For i As Integer = 0 To 2
                    Dim filename As String = .SelectedPath
                    If Not filename.EndsWith("\") Then filename += "\"
                    filename &= "VOTAble_" & CStr("RGB"(i)) & ".xml"
                    IO.File.WriteAllText(filename, sex(i).VOTable)
                    wrt("File written: " & filename)
                Next
            End If

        End With

    End Sub
    Private Sub ExportExtCorrToolStrip_Click(sender As Object, e As EventArgs) Handles ExportExtCorrToolStrip.Click
        writeRGBtxt(corrected)

    End Sub
    Private Sub tbLatitude_LostFocus(sender As Object, e As EventArgs) Handles tbLatitude.LostFocus
        Try
            ' Text that DMSToDegrees cannot convert is ignored, so the previous latitude stays.
            ' Only a changed value is stored and logged.
            Dim l As Double = Utilities.DMSToDegrees(tbLatitude.Text)
            If l <> latitude Then
                latitude = l
                wrt("Latitude set to " & Utilities.DegreesToDMS(latitude, " ", " ", String.Empty))
            End If
        Catch ex As Exception

        End Try

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base Dispose is in Finally, so it runs even if disposing the designer components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
