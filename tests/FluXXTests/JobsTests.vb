Imports System.Windows.Forms
Imports FluXX
Imports FluXXTests.EvaluateTests

''' <summary>The jobs of the main window, each as its user starts it.</summary>
<Collection("stand-in")>
Public Class JobsTests

    ''' <summary>
    ''' Opens a main window, switches extinction off, sets a key and runs a full evaluation on even
    ''' frames. Frame file names lose the spaces, so "M67 recent" gives M67recent_R.fit. The caller
    ''' owns the returned form and disposes it with Using.
    ''' </summary>
    Private Shared Function Evaluated(name As String) As Form1
        Dim f = ShowMain()
        f.ExtinctionToolStrip.Checked = False
        SetKey(f, "test-key")
        Evaluate(f, WriteRGB(name.Replace(" ", ""), {1, 1, 1}, Header(name)))
        Return f
    End Function

    <Fact>
    Public Sub LoadingAFrameTakesItsHeaderAndReportsAFileItCannotRead()
        Using f = ShowMain()
            Dim frames = WriteRGB("load", {1, 1, 1}, Header("M67 load"))
            ' The drop fills object, RA and Dec from the cards Header wrote. It also leaves a
            ' normalised copy named after the dropped file, load_R.fit, in WorkingDirectory.
            Drop(f.tb0, frames(0))
            Assert.Equal("M67 load", f.tbObject.Text)
            Assert.Equal("08 51 18.000", f.tbRa.Text)
            Assert.Equal("+11 48 00.00", f.tbDec.Text)
            Assert.True(File.Exists(Path.Combine(WorkingDirectory, "load_R.fit")), "normalised copy")
            ' A text file with a .fit name, so it can never be read as a FITS frame.
            Dim bad As String = Path.Combine(TempDir, "bad.fit")
            File.WriteAllText(bad, "no FITS here")
            ' tb1 first takes the good green frame and then the bad file. The last non-blank log
            ' line must name bad.fit, while tb1 keeps showing load_G.fit.
            Drop(f.tb1, frames(1))
            Drop(f.tb1, bad)
            Assert.Contains("bad.fit", f.rtb.Text.Split({vbLf}, StringSplitOptions.None).Last(Function(l) l.Trim <> ""))
            ' The channel keeps its file, for processing and for its header alike.
            Assert.Equal("load_G.fit", f.tb1.Text)
            ' rawFileNames is private and read by reflection; index 1 holds the green channel's
            ' source path.
            Assert.Equal(frames(1), CType(GetType(Form1).GetField("rawFileNames", Hidden).GetValue(f), String())(1))
            ' With only red and green loaded and a rejected drop, evaluation stays disabled.
            Assert.False(f.btnEvaluation.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub LoadingAnXisfFrameConvertsItToFits()
        Using f = ShowMain()
            ' Dropping the written .xisf frame on tb2 converts it to frame.fit in the working
            ' folder. tbObject is then filled from the converted frame.
            Drop(f.tb2, XISFReaderTests.WriteXISF("frame", XISFReaderTests.Raw(), Nothing, Nothing))
            Assert.Contains("frame.xisf converted to", f.rtb.Text)
            Assert.True(File.Exists(Path.Combine(WorkingDirectory, "frame.fit")))
            Assert.Equal("M 67", f.tbObject.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ClearAndResetEmptyTheFields()
        Using f = ShowMain()
            Dim frames = WriteRGB("clear", {1, 1, 1}, Header("M67 clear"))
            Drop(f.tb0, frames(0)) : Drop(f.tb1, frames(1))
            ' Clearing tb0 leaves the green box as it was, whereas Reset empties every file box
            ' and the header fields.
            f.btnClearTb0.PerformClick()
            Assert.Equal("", f.tb0.Text)
            Assert.Equal("clear_G.fit", f.tb1.Text)
            f.btnReset.PerformClick()
            Assert.Equal("", f.tb1.Text)
            Assert.Equal("", f.tbObject.Text)
            Assert.Equal("", f.tbRa.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsARunningSolve()
        Using f = ShowMain()
            SetKey(f, "test-key")
            ' Load only drops the frames, so Evaluate is pressed here directly. Cancel is pressed
            ' as soon as it becomes enabled, while the solve is still running. The run must then
            ' end with btn1 enabled, "Canceled" logged and no red factor.
            Load(f, WriteRGB("cancel", {1, 1, 1}, Header("M67 cancel")))
            f.btnEvaluation.PerformClick()
            Assert.True(StandIn.WaitFor(Function() f.btnCancel.Enabled, 60), f.rtb.Text)
            f.btnCancel.PerformClick()
            Assert.True(StandIn.WaitFor(Function() f.btn1.Enabled, 60), f.rtb.Text)
            Assert.Contains("Canceled", f.rtb.Text)
            Assert.Equal("", f.tbR.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PlateSolveThisFileSolvesTheRedFrame()
        Using f = ShowMain()
            SetKey(f, "test-key")
            Drop(f.tb0, WriteRGB("solvefile", {1, 1, 1}, Header("M67 solvefile"))(0))
            ' A right mouse-down on tb0, as before a user picks from the context menu. The menu is
            ' closed again and its item is clicked directly.
            Raise(f.tb0, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            f.ContextMenuStrip1.Close()
            f.toolSolveFile.PerformClick()
            ' The solved WCS is saved under the object name without its space, M67solvefile.wcs.
            Assert.True(StandIn.WaitFor(Function() f.rtb.Text.Contains("File saved"), 120), f.rtb.Text)
            Assert.True(File.Exists(Path.Combine(WorkingDirectory, "M67solvefile.wcs")))
            ' Without a catalog the image offers no star info, which looks each click up in it.
            f.toolImageR.PerformClick()
            ' Using disposes the image window before the main window.
            Using image = Application.OpenForms.OfType(Of FormImage).Single
                Assert.False(image.cbStarInfo.Enabled)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TheAstrometryKeyIsKeptInTheSettings()
        Using f = ShowMain()
            ' The key set in one session must reach Visual Basic's per-user settings, read here
            ' with GetSetting under Form1.applId. A later window must then not report it missing.
            SetKey(f, "kept-key")
        End Using
        Assert.Equal("kept-key", GetSetting(Form1.applId, "Settings", "APIkey"))
        Using f = ShowMain()
            Assert.DoesNotContain("The APIkey must be set", f.rtb.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChosenServersAreUsedAndTraceShowsTheSolversCalls()
        Using f = ShowMain()
            SetKey(f, "test-key")
            f.ToolAstrometryServer.SelectedItem = "Astrometry.Net Local Server"
            f.ToolServer.SelectedItem = "Tokyo"
            f.cmbCatalogs.SelectedItem = "APASS"
            f.cbBlindSolve.Checked = True
            f.toolTrace.PerformClick()
            Evaluate(f, WriteRGB("servers", {1, 1, 1}, Header("M67 servers")))
            Assert.Contains("Login http://127.0.0.1:8080/api/login", f.rtb.Text)
            Assert.Contains("Read APASS from http://vizier.nao.ac.jp/", f.rtb.Text)
            ' The frames' red follows the catalog's g'r' colour.
            Assert.InRange(Double.Parse(f.tbR.Text, Globalization.CultureInfo.InvariantCulture), 0.95, 1.05)
            ' The three choices go back to Astrometry.Net, Strasbourg and SDSS-DR9 before the
            ' window is disposed.
            f.ToolAstrometryServer.SelectedItem = "Astrometry.Net"
            f.ToolServer.SelectedItem = "Strasbourg"
            f.cmbCatalogs.SelectedItem = "SDSS-DR9"
        End Using
    End Sub

    <Fact>
    Public Sub RecentSolutionsRestoreARun()
        Using f = Evaluated("M67 recent")
            Dim factors = {f.tbR.Text, f.tbG.Text, f.tbB.Text}
            f.btnReset.PerformClick()
            ' After Reset has emptied the fields, the recent-solutions item named after the object
            ' must restore the three factors, the red file box, the object name and the WCS view.
            f.RecentSolutionsToolStrip.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "M67 recent").PerformClick()
            Assert.Equal(factors, {f.tbR.Text, f.tbG.Text, f.tbB.Text})
            Assert.Equal("M67recent_R.fit", f.tb0.Text)
            Assert.Equal("M67 recent", f.tbObject.Text)
            Assert.True(f.toolShowWCS.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ResultsAndCatalogAreSavedAsTabSeparatedFiles()
        Using f = Evaluated("M67 csv")
            Dim results As String = Path.Combine(TempDir, "results.csv"), catalog As String = Path.Combine(TempDir, "catalog.csv")
            ' Deleted first, so the files read afterwards can only come from this run's exports.
            File.Delete(results) : File.Delete(catalog)
            ' Each export opens SaveFileDialog1 modally. The timer callback types the path into it
            ' and presses Save through the dialog's private controls, reaching the dialog through
            ' f.SaveFileDialog1.
            WithDialog(Of Form)(Sub() f.toolResultsToCSV.PerformClick(), Sub(d) AcceptFile(f.SaveFileDialog1, results))
            WithDialog(Of Form)(Sub() f.toolCatalogToCSV.PerformClick(), Sub(d) AcceptFile(f.SaveFileDialog1, catalog))
            Dim lines = File.ReadAllLines(results)
            Assert.StartsWith("Index" & vbTab & "X" & vbTab & "Y", lines(0))
            ' One header line plus one line per grid row; for example, 30 rows give 31 lines.
            Assert.Equal(f.dgv.Rows.Count + 1, lines.Length)
            Assert.Contains("RAJ2000" & vbTab & "DEJ2000", File.ReadAllLines(catalog)(0))
            ' The header plus at least 20 catalog rows.
            Assert.True(File.ReadAllLines(catalog).Length > 20)
        End Using
    End Sub

    <Fact>
    Public Sub VOTablesAreWrittenToTheChosenFolder()
        Dim folder As String = Path.Combine(TempDir, "votables")
        Directory.CreateDirectory(folder)
        ' Saved as the VOTableDirectory setting before the window opens. The folder dialog is then
        ' only confirmed with OK, so the three files are expected in that folder.
        SaveSetting(Form1.applId, "Settings", "VOTableDirectory", folder)
        Using f = Evaluated("M67 votable")
            WithDialog(Of Form)(Sub() f.ToolExportVTTables.PerformClick(), Sub(d) AcceptFolder(f.FolderBrowserDialog1))
            ' For Each over a String yields its characters, so the loop checks VOTAble_R.xml,
            ' VOTAble_G.xml and VOTAble_B.xml.
            For Each c In "RGB"
                Assert.Contains("<VOTABLE", File.ReadAllText(Path.Combine(folder, "VOTAble_" & c & ".xml")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ExtinctionCorrectedFactorsAreExported()
        Using f = ShowMain()
            ' Extinction correction is on, but its export is off. RGB.txt must first lack the
            ' note; clicking the export item must then rewrite it headed by "# Extinction
            ' corrected".
            f.ExtinctionToolStrip.Checked = True
            f.ExportExtCorrToolStrip.Checked = False
            SetKey(f, "test-key")
            Evaluate(f, WriteRGB("extinction", {1, 1, 1}, Header("M67 extinction")))
            Dim rgb As String = Path.Combine(WorkingDirectory, "RGB.txt")
            Assert.DoesNotContain("Extinction corrected", File.ReadAllText(rgb))
            f.ExportExtCorrToolStrip.PerformClick()
            Assert.Contains("# Extinction corrected", File.ReadAllText(rgb))
            ' The last log line starting with R:G:B must end with the third line of RGB.txt,
            ' formatted with four decimals.
            Dim corrected As String = f.rtb.Lines.Last(Function(l) l.StartsWith("R:G:B"))
            Assert.EndsWith(CDbl(File.ReadAllLines(rgb)(2)).ToString("0.0000"), corrected)
        End Using
    End Sub

    <Fact>
    Public Sub ExitSavesTheSettingsAndRemovesTheWorkingCopies()
        Using f = ShowMain()
            Drop(f.tb0, WriteRGB("exit", {1, 1, 1}, Header("M67 exit"))(0))
            Assert.True(File.Exists(Path.Combine(WorkingDirectory, "exit_R.fit")))
            ' The typed MinMag must be saved on Exit, and the working copy exit_R.fit removed.
            f.tbMinMag.Text = "8.5"
            f.ExitToolStripMenuItem.PerformClick()
            Assert.False(File.Exists(Path.Combine(WorkingDirectory, "exit_R.fit")))
            Assert.Equal("8.5", GetSetting(Form1.applId, "Settings", "MinMag"))
        End Using
        ' Puts MinMag back to 7.0 after the window has closed, so later tests do not start from
        ' 8.5.
        SaveSetting(Form1.applId, "Settings", "MinMag", "7.0")
    End Sub

    <Fact>
    Public Sub TheViewsOpenWithTheRunsData()
        Using f = Evaluated("M67 views")
            ' Each click opens one view: the regression, the red image, the WCS, the catalog, the
            ' detected stars and the star strings. DoEvents lets them appear before OpenForms is
            ' read.
            f.RGRegression.PerformClick()
            f.toolImageR.PerformClick()
            f.toolShowWCS.PerformClick()
            f.toolShowCatalog.PerformClick()
            f.RDetectedStars.PerformClick()
            f.ToolShowStarStrings.PerformClick()
            Application.DoEvents()
            Dim open = Application.OpenForms.Cast(Of Form).ToList
            Assert.Single(open.OfType(Of FormViewRegression))
            Assert.Single(open.OfType(Of FormImage))
            ' One notepad must show the WCS (CRVAL1). Another must show lines of two numbers with
            ' six decimals each.
            Dim notes = open.OfType(Of FormNotepad).Select(Function(n) n.tbText.Text).ToList
            Assert.Contains(notes, Function(t) t.Contains("CRVAL1"))
            Assert.Contains(notes, Function(t) Text.RegularExpressions.Regex.IsMatch(t, "^ *\d+\.\d{6} +\d+\.\d{6}\r?$", Text.RegularExpressions.RegexOptions.Multiline))
            Assert.True(open.OfType(Of FormCatalogView).Single.dgv.Rows.Count > 20)
            Assert.True(open.OfType(Of FormDetectedStars).Single.dgv.Rows.Count > 20)
            ' A click on a star's cell selects its row; a record chosen elsewhere is found in a
            ' catalog grid sorted by another column.
            Dim detected = open.OfType(Of FormDetectedStars).Single.dgv
            ' Making a cell in row 2 current must select that whole row and only it.
            detected.CurrentCell = detected.Rows(2).Cells(1)
            Assert.Equal(1, detected.SelectedRows.Count)
            Dim catalogView = open.OfType(Of FormCatalogView).Single
            ' After sorting by DEJ2000 descending, selectCatalogRecord must find the record by its
            ' ID rather than by its position.
            catalogView.dgv.Sort(catalogView.dgv.Columns("DEJ2000"), System.ComponentModel.ListSortDirection.Descending)
            Dim id = CStr(catalogView.dgv.Rows(7).Cells("ID").Value)
            catalogView.selectCatalogRecord(f, id)
            Assert.Equal(id, CStr(catalogView.dgv.SelectedRows(0).Cells("ID").Value))
            Dim image = open.OfType(Of FormImage).Single
            ' The first star extracted for the image's channel, read from a private field. Its
            ' image coordinates are turned into view coordinates and clicked on the view box's
            ' first child control. The star info grid must then show an X row within one pixel of
            ' X_IMAGE.
            Dim star = CType(GetType(FormImage).GetField("channelExtractedStars", Hidden).GetValue(image), SExtractor.SExtractor.StarExtractor.star())(0)
            image.cbStarInfo.Checked = True
            Dim p = image.vbx.GetViewPoint(New Drawing.Point(CInt(star.X_IMAGE), CInt(star.Y_IMAGE)))
            Raise(image.vbx.Controls(0), "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0))
            Dim info = Application.OpenForms.OfType(Of FormStarInfo).Single.dgv
            Assert.Contains(info.Rows.Cast(Of DataGridViewRow), Function(r) CStr(r.Cells(0).FormattedValue) = "X" AndAlso Math.Abs(Val(r.Cells(1).FormattedValue) - star.X_IMAGE) < 1)
            ' Re-read so the star info window opened by the click is closed as well. The main
            ' window is left to Using.
            open = Application.OpenForms.Cast(Of Form).ToList
            For Each view In open.Where(Function(o) o IsNot f)
                view.Close()
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LatitudeTakesReadableTextOnly()
        Using f = ShowMain()
            f.tbLatitude.Text = "+48 30 00"
            ' Focus loss is raised on the text box inside the tool strip host, which commits the
            ' typed text. "north" adds no "Latitude set" line, and neither does entering the same
            ' valid value again, so exactly one such line remains.
            Raise(f.tbLatitude.Control, "OnLostFocus", EventArgs.Empty)
            Assert.Contains("Latitude set to +48 30 00.0", f.rtb.Text)
            f.tbLatitude.Text = "north"
            Raise(f.tbLatitude.Control, "OnLostFocus", EventArgs.Empty)
            f.tbLatitude.Text = "+48 30 00"
            Raise(f.tbLatitude.Control, "OnLostFocus", EventArgs.Empty)
            Assert.Single(f.rtb.Lines.Where(Function(l) l.StartsWith("Latitude set")))
        End Using
    End Sub

    <Fact>
    Public Sub ExtinctionValuesAreSetAndInvalidTextIsRestored()
        Using f = ShowMain()
            ' "0." is an unfinished number and must stay as typed. "0.15" must set Extinction_R.
            ' "abc" must bring up a message box captioned "old value restored" and put 0.15 back
            ' in the box.
            f.toolRExtinction.Text = "0."
            Assert.Equal("0.", f.toolRExtinction.Text)
            f.toolRExtinction.Text = "0.15"
            Assert.Equal(0.15, f.Extinction_R)
            WithDialog(Of Form)(Sub() f.toolRExtinction.Text = "abc", Sub(m) Assert.Equal("old value restored", m.Text))
            Assert.Equal("0.15", f.toolRExtinction.Text)
            f.toolSetDefaultExtinction.PerformClick()
            ' The defaults are 0.128, 0.202 and 0.294 for red, green and blue.
            Assert.Equal({0.128, 0.202, 0.294}, {f.Extinction_R, f.Extinction_G, f.Extinction_B})
            f.HelpToolStripMenuItem.PerformClick()
            Assert.True(f.pnlHelpExtinction.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ChangedStarDetectorSettingsForceARescan()
        Using f = ShowMain()
            Dim threshold As Double = f.DETECT_THRESH
            WithDialog(Of Dialog2)(Sub() f.StarDetectorSettingsToolStripMenuItem.PerformClick(),
                                   Sub(d)
                                       ' Raising DETECT_THRESH by one through the dialog must
                                       ' change the form's value and log that the change forces a
                                       ' re-scan. The Defaults button then brings it back to 1.5.
                                       d.tbDETECT_THRESH.Text = (threshold + 1).ToString
                                       d.OK_Button.PerformClick()
                                   End Sub)
            Assert.Equal(threshold + 1, f.DETECT_THRESH)
            Assert.Contains("forces re-scan", f.rtb.Text)
            WithDialog(Of Dialog2)(Sub() f.StarDetectorSettingsToolStripMenuItem.PerformClick(),
                                   Sub(d)
                                       d.btnDefaults.PerformClick()
                                       d.OK_Button.PerformClick()
                                   End Sub)
            Assert.Equal(1.5, f.DETECT_THRESH)
        End Using
    End Sub

    <Fact>
    Public Sub ReadMeFindsItsGuides()
        Using f = ShowMain()
            For Each item In {f.EnglishToolStripMenuItem, f.GermanToolStripMenuItem}
                Dim shown As String = Nothing
                ' A timer takes any modal form, keeps its message text and closes it.
                Dim timer As New Timer With {.Interval = 200}
                AddHandler timer.Tick, Sub()
                                           Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(o) o.Modal)
                                           If box Is Nothing Then Return
                                           shown = MessageText(box)
                                           box.Close()
                                       End Sub
                timer.Start()
                item.PerformClick()
                ' The condition never holds, so WaitFor runs to its limit of 1 and gives the timer
                ' time to fire.
                StandIn.WaitFor(Function() False, 1)
                timer.Dispose()
                ' If no box opened, shown stays Nothing and the check passes. Otherwise the box
                ' must not report the guide as not found.
                Assert.True(shown Is Nothing OrElse Not shown.Contains("not found"), shown)
            Next
        End Using
    End Sub

End Class
