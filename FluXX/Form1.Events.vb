' Loads a saved plate solution and object catalog into the main form, runs the calibration
' workflow, and reacts to events from the web plate solver, the catalog download and the
' object-name lookup. The evaluation button builds a six-step Workflow and starts it. The solver
' and catalog-download handlers then continue it with wf.exec() or stop it with wf.abort().
' wcsLoadedFilename and catalogLoadedFilename act as cache keys: loadWCS and loadCatalog reread
' from disk only when the target path differs or the key was reset to empty. A new solution is
' written as a FITS-style header and reloaded through loadWCS, which re-projects the extracted
' stars and then looks for a saved catalog through catalogFilenameCreate.
Imports SExtractor
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Net
Imports System.Text.RegularExpressions

Partial Public Class Form1
    Inherits Form

#Region "Data input in form and file system"
    ''' <summary>
    ''' Returns False only when a file was read but gave no usable solution; every other path
    ''' returns True, including when wcsFilename does not exist or is already loaded. The two
    ''' conditions use non-short-circuit And, so the check is made even when the file is missing.
    ''' Reading happens only if the file exists and either it differs from the loaded one or no wcs
    ''' object is held.
    ''' </summary>
    Private Function loadWCS() As Boolean
        If IO.File.Exists(wcsFilename) And (wcsLoadedFilename <> wcsFilename Or wcs Is Nothing) Then
            wrt("Load " & Path.GetFileName(wcsFilename))
            Try
                wcs = New WCSTransform.WCS(wcsFilename)
            Catch ex As Exception
                wcs = Nothing   ' the previous solution is not this file's
                MsgBox("Error reading " & wcsFilename & vbCrLf & wcsFilename & vbCrLf & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal)
            End Try
            ' On failure the form is put back into "must solve" mode. wcsReUseDenied is cleared so
            ' the next evaluation asks again about reusing a file.
            If wcs Is Nothing Then
                wrt("The WCS found is not valid")
                cbSolve.Checked = True
                wcs = Nothing
                lblWCSStat.Text = ""
                toolShowWCS.Enabled = False
                wcsReUseDenied = False
                Return False
            Else
                If wcs.valid Then
                    tbRa.Text = HoursToHMS(wcs.RightAscension)
                    tbDec.Text = DegreesToDMS(wcs.Declination)
                    wrt("Image center".PadRight(20) & "Ra= " & HoursToHMS(wcs.RightAscension) & ", Dec= " & DegreesToDMS(wcs.Declination))
                    ' The second log line gives the centre in decimal degrees. RightAscension is
                    ' in hours, hence the factor 15.
                    wrt(Space(20) & (wcs.RightAscension * 15).ToString("0.000000") & ", " & wcs.Declination.ToString("0.000000"))
                    wrt("Rotation".PadRight(20) & CDbl(wcs.Rotation).ToString("0.0000") & " deg")
                    wrt("Scale".PadRight(20) & "X= " & wcs.Scales(0).ToString("0.0000").PadLeft(9) & ", Y= " & wcs.Scales(1).ToString("0.0000").PadLeft(9) & " arcsec/pix")
                    ' Width and height of the field in arcmin: pixels times arcsec/pixel divided
                    ' by 60.
                    Dim catWidth As Double = wcs.IMAGEW * wcs.Scales(0) / 60
                    Dim catHeight As Double = wcs.IMAGEH * wcs.Scales(1) / 60
                    ' The catalog search radius is the half-diagonal of the field, rounded to 0.01
                    ' arcmin, plus a 10% margin. For example, a 3000x2000 pixel image at 1.0
                    ' arcsec/pix gives 50 x 33.333 arcmin. The half-diagonal is sqrt(25^2 +
                    ' 16.667^2) = 30.046, which rounds to 30.05; times 1.1 this gives 33.055,
                    ' logged as 33.
                    catalogRadius = Math.Round(Math.Sqrt((catWidth / 2) ^ 2 + (catHeight / 2) ^ 2), 2) * 1.1
                    wrt("Size".PadRight(20) & "W= " & catWidth.ToString("0.0000").PadLeft(9) & ", H= " & catHeight.ToString("0.0000").PadLeft(9) & " arcmin")
                    wrt("Catalog radius".PadRight(20) & catalogRadius.ToString("0") & " arcmin")
                    If wcs.ContainsSIP Then
                        wrt("WCS contains SIP (Simple Imaging Polynomial)")
                    Else
                        wrt("Warning, no SIP stored Integer WCS, this may reduce star matching")
                    End If
                    wrt("[Opt. check 'solve'-checkbox to repeat plate solving]")
                    ' Recording the filename makes later calls skip rereading the same file.
                    wcsLoadedFilename = wcsFilename
                    cbSolve.Checked = False
                    cbBlindSolve.Checked = False
                    lblWCSStat.Text = CStr(lblWCSStat.Tag)
                    toolShowWCS.Enabled = True
                    ' Clearing the catalog key forces loadCatalog to rebuild the catalog against
                    ' this new solution instead of reusing the cached one.
                    catalogLoadedFilename = String.Empty
                    ' Every star already extracted from the three images gets sky coordinates from
                    ' the new solution. XYtoSKY is called with the pixel position, and the result
                    ' is read back from RightAscension (hours, converted to degrees) and
                    ' Declination.
                    For i As Integer = 0 To 2
                        If starCollections(i) IsNot Nothing Then
                            For Each st As SExtractor.SExtractor.StarExtractor.star In starCollections(i)
                                wcs.XYtoSKY(st.X_IMAGE, st.Y_IMAGE)
                                st.setCoordinates(wcs.RightAscension * 15, wcs.Declination)
                            Next
                        End If
                    Next
                Else
                    wcsLoadedFilename = String.Empty
                    wrt("The WCS found is not valid")
                    cbSolve.Checked = True
                    wcs = Nothing
                    lblWCSStat.Text = ""
                    toolShowWCS.Enabled = False
                    wcsReUseDenied = False
                    Return False
                End If
            End If
        Else
            ' Reached when there is no file or the same file is already loaded. Both solve boxes
            ' are cleared in either case.
            cbSolve.Checked = False
            cbBlindSolve.Checked = False
        End If
        ' Runs after a successful load or when nothing needed loading, so a saved catalog for the
        ' current object is looked for in both cases.
        catalogFilenameCreate()
        Return True
    End Function

    ''' <summary>
    ''' Builds the catalog path from the catalog source and object name, then loads that file if it
    ''' exists and reuse is allowed. Nothing happens when ObjectName is empty, so catalogFilename
    ''' keeps its previous value.
    ''' </summary>
    Private Sub catalogFilenameCreate()
        If Not String.IsNullOrEmpty(ObjectName) Then
            ' For example, catalog "APASS" and object "NGC 7000" give "APASS_NGC7000.xml" once
            ' spaces are removed.
            catalogFilename = catalogName & "_" & ObjectName & ".xml"
            catalogFilename = Replace(catalogFilename, " ", "")
            ' Any character not allowed in a file name becomes "%", so object names containing
            ' such characters still give a usable path.
            For Each invalidChar As Char In Path.GetInvalidFileNameChars
                If catalogFilename.Contains(CStr(invalidChar)) Then
                    catalogFilename = Replace(catalogFilename, CStr(invalidChar), "%")
                End If
            Next
            ' workingDirectory is concatenated directly, so it must already end with a directory
            ' separator.
            catalogFilename = workingDirectory & catalogFilename
            ' If an existing file matches the built path apart from whitespace and letter case,
            ' that file's actual name is used instead.
            Dim fn As String = findFile(catalogFilename, workingDirectory)
            If Not String.IsNullOrEmpty(fn) Then
                catalogFilename = fn
            End If
            If File.Exists(catalogFilename) And cbReUseCatalog.Checked Then
                wrt("Saved object catalog found: " & Path.GetFileName(catalogFilename))
                loadCatalog(catalogName, catalogFilename)
            Else
                ' Without a file on disk, or with reuse unchecked, the catalog is marked invalid
                ' so the workflow has to fetch one.
                validCatalog = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reuses the in-memory catalog when it is valid, comes from the same source and was loaded
    ''' from the same path. Otherwise it builds a new PhotometricRGB from the file, limited to the
    ''' current magnitude range and using the current solution.
    ''' </summary>
    Private Sub loadCatalog(catalogName As String, catalogFilename As String)
        If catalog IsNot Nothing AndAlso catalog.valid AndAlso catalog.catalogName = catalogName And catalogLoadedFilename = catalogFilename Then
            ' In the cached case, evaluation is allowed only if a valid solution is present as
            ' well.
            If wcs IsNot Nothing Then btnEvaluation.Enabled = wcs.valid
        Else
            catalog = New PhotometricRGB(catalogFilename, minMag, maxMag, wcs)
            validCatalog = catalog.valid
            If validCatalog Then
                catalogLoadedFilename = catalogFilename
                toolCatalogToCSV.Enabled = True
                toolShowCatalog.Enabled = True
                With catalog
                    ' catRAJ2000 is held in degrees, so it is divided by 15 before hour
                    ' formatting.
                    wrt("Catalog center".PadRight(20) & "Ra= " & HoursToHMS(.catRAJ2000 / 15) & ", Dec= " & DegreesToDMS(.catDEJ2000))
                    wrt(Space(20) & catalog.catRAJ2000.ToString("0.000000") & ", " & catalog.catDEJ2000.ToString("0.000000"))
                    wrt("Catalog radius".PadRight(20) & catalog.radius.ToString & " arcmin")
                    ' The logged magnitude range is labelled with the band used by the selected
                    ' source. Other sources print no range.
                    Select Case catalogName
                        Case SDSS
                            wrt("Catalog gmag".PadRight(20) & minMag.ToString("0.0000") & "..." & maxMag.ToString("0.0000"))
                        Case APASS
                            wrt("Catalog V mag".PadRight(20) & minMag.ToString("0.0000") & "..." & maxMag.ToString("0.0000"))
                    End Select
                End With
            Else
                ' An unusable file clears the reuse box, so the next catalogFilenameCreate marks
                ' the catalog invalid and the workflow downloads it again.
                wrt("The catalog " & Path.GetFileName(catalogName) & ", source " & catalog.catalogName & " can Not be used and will be re-loaded")
                toolCatalogToCSV.Enabled = False
                toolShowCatalog.Enabled = False
                cbReUseCatalog.Checked = False
            End If
        End If
    End Sub
#End Region

#Region "Buttons"
#Region "Solve button"
    ''' <summary>
    ''' Starts a full calibration run. An object name is required because the solution and catalog
    ''' file names are derived from it.
    ''' </summary>
    Private Sub btnSolve_Click(sender As Object, e As EventArgs) Handles btnEvaluation.Click
        If String.IsNullOrEmpty(ObjectName) Then
            MsgBox("Please enter an objectname", vbOKOnly Or vbInformation Or vbSystemModal)
            Exit Sub
        End If
        toolRegressionViews.Enabled = False
        ImageToolStripMenuItem.Enabled = True
        ' A solve is needed when the box is checked or no solution is held. An existing solution
        ' file is offered first. A "No" answer sets wcsReUseDenied, which stops the question on
        ' later clicks until loadWCS fails and clears the flag.
        If (cbSolve.Checked Or wcs Is Nothing) Then
            If File.Exists(wcsFilename) And Not wcsReUseDenied Then
                If MsgBox("WCS available, use this file?" & vbCrLf & wcsFilename, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.SystemModal) = MsgBoxResult.Yes Then
                    loadWCS()
                    wcsReUseDenied = False
                Else
                    wcs = Nothing
                    wcsReUseDenied = True
                End If
            Else
                wcs = Nothing
            End If
        ElseIf wcs IsNot Nothing Then
            toolShowWCS.Enabled = wcs.valid
        End If

        For i As Integer = 0 To checklabels.Count - 1
            checklabels(i).Text = ""
        Next
        toolResultsToCSV.Enabled = False

        '================================================================
        wf = New Workflow
        wf.append(New WorkItem("Collect", AddressOf collectStars, False), False)
        wf.append(New WorkItem("Solve Plate", AddressOf solvePlate, True), False)
        wf.append(New WorkItem("Read Catalog", AddressOf readCatalog, True), False)
        wf.append(New WorkItem("Join Data", AddressOf joinData, False), False)
        wf.append(New WorkItem("Analyse Data", AddressOf analyseData, False), False)
        wf.append(New WorkItem("Display Data", AddressOf displayData, False), False)
        ' Inputs are disabled before the run starts, so files and coordinates cannot change while
        ' steps are executing.
        enableControls(False)
        eraseObjectNameOnNewFile = True
        wrt("New calibration process starting")
        wf.exec()
    End Sub

    ''' <summary>
    ''' Switches the file pickers, the coordinate boxes and both action buttons together and shows a
    ''' wait cursor while disabled. DoEvents lets the change repaint at once.
    ''' </summary>
    Private Sub enableControls(enabling As Boolean)
        For i As Integer = 0 To 2
            fileSelectButtons(i).Enabled = enabling
            fileTextBoxes(i).Enabled = enabling
        Next
        btnEvaluation.Enabled = enabling
        btnSearch.Enabled = enabling
        tbRa.Enabled = enabling
        tbDec.Enabled = enabling
        If enabling Then
            Me.Cursor = Cursors.Default
        Else
            Me.Cursor = Cursors.WaitCursor
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Logs the job status and any fatal or last server response, then aborts the workflow so no
    ''' later step runs without a solution.
    ''' </summary>
    Private Sub astrometry_AstrometryFailed(sender As Object) Handles astrometry.AstrometryFailed
        btnCancel.Enabled = False
        wrt("Astrometry " & astrometry.jobStatus.ToString)
        If astrometry.fatalError Then wrt(astrometry.fatalErrorResponse)
        If Not String.IsNullOrEmpty(astrometry.lastStatusResponse) Then wrt(astrometry.lastStatusResponse)
        wrt("")
        wrt("Astrometry failed")
        Me.Cursor = Cursors.Default
        wf.abort()
    End Sub

    ''' <summary>
    ''' Writes the returned solution as a FITS-style header named after the object, reloads it
    ''' through loadWCS, and resumes the workflow. catalog and wcsLoadedFilename are reset first, so
    ''' both the solution and the catalog are rebuilt rather than taken from cache.
    ''' </summary>
    Private Sub astrometry_AstrometrySolved(sender As Object) Handles astrometry.AstrometrySolved
        btnCancel.Enabled = False
        Me.Cursor = Cursors.Default


        Dim wa As WebAstrometry = CType(sender, WebAstrometry)
        wcsFilename = ObjectName & ".wcs"
        wcsFilename = Replace(wcsFilename, " ", "")
        wcsFilename = workingDirectory & wcsFilename
        If File.Exists(wcsFilename) Then File.Delete(wcsFilename)
        Dim wcsLines As New List(Of String)
        ' The header is read as fixed 80-character cards. The loop stops at the first read shorter
        ' than 80, so any trailing partial card is dropped.
        Using sr As New StringReader(wa.WCS)
            Dim ln(79) As Char
            While sr.Read(ln, 0, 80) = 80
                Dim s As String = New String(ln)
                ' Before the END card, a COMMENT card holding the saved path is inserted. Text
                ' longer than 80 characters continues on further cards, each starting with
                ' "COMMENT ", and the last card is padded to 80.
                If s.Trim = "END" Then
                    Dim comment As String = "COMMENT Filename=" & wcsFilename
                    While comment.Length > 80
                        wcsLines.Add(comment.Substring(0, 80))
                        comment = "COMMENT " & comment.Substring(80)
                    End While
                    If comment.Length > 0 Then
                        wcsLines.Add(comment.PadRight(80))
                    End If
                End If
                wcsLines.Add(s)
            End While
        End Using
        ' Pads the header to whole 2880-byte blocks of 36 cards. For example, END at index 40
        ' gives m = 40 Mod 36 + 1 = 5, and 31 blank cards are added. With 41 cards this makes 72,
        ' two full blocks. Extra trailing cards are then removed down to a multiple of 36. If END
        ' is missing, IndexOf gives -1, -1 Mod 36 is -1 in VB, m becomes 0 and no padding is done.
        Dim m As Integer = wcsLines.IndexOf("END".PadRight(80)) Mod 36 + 1
        If m > 0 Then
            For i As Integer = 0 To 36 - m - 1
                wcsLines.Add(Space(80))
            Next
            While wcsLines.Count Mod 36 > 0
                wcsLines.RemoveAt(wcsLines.Count - 1)
            End While
        End If
        ' Cards are written back to back without line breaks, as the fixed-width header layout
        ' requires.
        Using sw As New StreamWriter(wcsFilename, False)
            For Each s As String In wcsLines
                sw.Write(s)
            Next
        End Using

        wrt("Astrometry completed, solution took " & elapsed().ToString("0.000") & "s")
        wrt("File saved " & wcsFilename)
        wcsLoadedFilename = ""
        catalog = Nothing
        loadWCS()
        wf.exec()
        checkSolveConditions()

    End Sub


    ''' <summary>
    ''' Each JobStatus poll adds only a dot to the log. Login, upload and submission stages get a
    ''' full line. LoginFailed writes nothing in this handler.
    ''' </summary>
    Private Sub astrometry_AstrometryStatus(sender As Object, stat As WebAstrometry.BackgroundSolverProgress) Handles astrometry.AstrometryStatus
        Dim msg As String = "Astrometry status:  " & stat.ToString()
        Select Case stat
            Case WebAstrometry.BackgroundSolverProgress.JobStatus
                rtb.AppendText(".")
            Case WebAstrometry.BackgroundSolverProgress.Login, WebAstrometry.BackgroundSolverProgress.LoginStart
                wrt(msg)
            Case WebAstrometry.BackgroundSolverProgress.LoginFailed
            Case WebAstrometry.BackgroundSolverProgress.Submission
                wrt(msg & ", waiting for the job...")
            Case WebAstrometry.BackgroundSolverProgress.Upload
                wrt(msg)
        End Select
    End Sub

    Private Sub astrometry_AstrometryTrace(sender As Object, trace As String) Handles astrometry.AstrometryTrace
        If toolTrace.Checked Then wrt(trace)
    End Sub
#End Region

    ''' <summary>
    ''' Appends one line to the log and scrolls to it. DoEvents also processes pending input, so
    ''' other event handlers may run inside any call to wrt.
    ''' </summary>
    Private Sub wrt(txt As String)
        rtb.AppendText(txt & vbCrLf)
        rtb.ScrollToCaret()
        rtb.Refresh()
        Application.DoEvents()
    End Sub

#End Region


#Region "events"
    Private Sub tbRa_TextChanged(sender As Object, e As EventArgs) Handles tbRa.TextChanged
        checkSolveConditions()
    End Sub

    Private Sub tbDec_TextChanged(sender As Object, e As EventArgs) Handles tbDec.TextChanged
        checkSolveConditions()
    End Sub

    Private Sub tbMaxMag_TextChanged(sender As Object, e As EventArgs) Handles tbMaxMag.TextChanged
        ' These handlers act only once init is set. If the text does not parse, TryParse sets the
        ' field to 0.
        If init Then Double.TryParse(tbMaxMag.Text, maxMag)
    End Sub

    Private Sub tbMinMag_TextChanged(sender As Object, e As EventArgs) Handles tbMinMag.TextChanged
        If init Then Double.TryParse(tbMinMag.Text, minMag)
    End Sub

    Private Sub tbMinFlux_TextChanged(sender As Object, e As EventArgs) Handles tbMinFlux.TextChanged
        If init Then Double.TryParse(tbMinFlux.Text, minFlux)
    End Sub

    ''' <summary>
    ''' Blind solving takes no position, so the coordinate, radius, search and solve-box controls
    ''' are disabled while it is checked.
    ''' </summary>
    Private Sub cbBlindSolve_CheckedChanged(sender As Object, e As EventArgs) Handles cbBlindSolve.CheckedChanged
        tbRa.Enabled = Not cbBlindSolve.Checked
        tbDec.Enabled = Not cbBlindSolve.Checked
        cbSolve.Enabled = Not cbBlindSolve.Checked
        tbRadius.Enabled = Not cbBlindSolve.Checked
        btnSearch.Enabled = Not cbBlindSolve.Checked
        checkSolveConditions()
    End Sub


    Private Sub cbSolve_CheckedChanged(sender As Object, e As EventArgs) Handles cbSolve.CheckedChanged

    End Sub

    Private Sub checkWCSexist()

    End Sub


    ''' <summary>
    ''' Evaluation needs all three image files on disk and images with the same bit depth. It also
    ''' needs an object name for a blind solve, or both coordinates otherwise. Non-short-circuit And
    ''' means every check, including sameBitPix, always runs.
    ''' </summary>
    Private Sub checkSolveConditions()
        Dim enabeling_ As Boolean = File.Exists(fileNames(0)) And File.Exists(fileNames(1)) And File.Exists(fileNames(2))
        If cbBlindSolve.Checked Then
            enabeling_ = enabeling_ And Not String.IsNullOrEmpty(tbObject.Text) And sameBitPix()
        Else
            enabeling_ = enabeling_ And Not String.IsNullOrEmpty(tbRa.Text) And Not String.IsNullOrEmpty(tbDec.Text) And sameBitPix()
        End If
        btnEvaluation.Enabled = enabeling_
    End Sub

    Private Sub numNobs_ValueChanged(sender As Object, e As EventArgs) Handles numNobs.ValueChanged
        If init Then nobs = Convert.ToInt32(numNobs.Value)
    End Sub

#End Region

#Region "application events"
    ''' <summary>
    ''' Header cells have index -1 and are skipped. Ra values are stored in degrees and shown either
    ''' in hour notation (value / 15) or as decimal degrees to eight places, depending on
    ''' cbFormatFlag.
    ''' </summary>
    Private Sub dgv_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgv.CellFormatting
        If e.ColumnIndex > -1 And e.RowIndex > -1 Then
            Select Case dgv.Columns(e.ColumnIndex).Name
                Case "Ra"
                    If cbFormatFlag.Checked Then
                        e.Value = HoursToHMS(CDbl(e.Value / 15))
                    Else
                        e.Value = (CDbl(e.Value).ToString("0.00000000"))
                    End If
                    e.FormattingApplied = True
                Case "Dec"
                    If cbFormatFlag.Checked Then
                        e.Value = DegreesToDMS(CDbl(e.Value))
                    Else
                        e.Value = (CDbl(e.Value).ToString("0.00000000"))
                    End If
                    e.FormattingApplied = True
            End Select
        End If
    End Sub

    Private Sub cbFormatFlag_CheckedChanged(sender As Object, e As EventArgs) Handles cbFormatFlag.CheckedChanged
        ' Refreshing the grid makes CellFormatting run again with the new setting.
        dgv.Refresh()
    End Sub

    ''' <summary>
    ''' A missing file counts as changed. Otherwise the file counts as changed when its last write
    ''' time differs from the time stored in fileDates for that slot.
    ''' </summary>
    Private Function fileChanged(i As Integer) As Boolean
        If File.Exists(fileNames(i)) Then
            Dim fi As New FileInfo(fileNames(i))
            Return fi.LastWriteTime <> fileDates(i)
        Else
            Return True
        End If
    End Function

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click

    End Sub

    Private Sub AstrometryKeyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AstrometryKeyToolStripMenuItem.Click
        With New Dialog1
            .APIkey = APIKey
            If .ShowDialog = DialogResult.OK Then
                APIKey = .APIkey
                ' An empty key is kept in memory but is neither saved nor announced.
                If Not String.IsNullOrEmpty(APIKey) Then
                    saveReg("APIkey", APIKey)
                    wrt("The APIkey has been set")
                End If
            End If
            .Dispose()
        End With
    End Sub
#End Region
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' The remote job is cancelled only while the workflow still has the solve step scheduled.
        ' AndAlso prevents a call on a missing solver.
        If wf.scheduled(AddressOf solvePlate) AndAlso astrometry IsNot Nothing Then
            astrometry.abort()
        End If
    End Sub

    ''' <summary>
    ''' Compares two names ignoring all whitespace and letter case. For example, "NGC 7000" and
    ''' "ngc7000" are equal.
    ''' </summary>
    Private Function equalNames(a As String, b As String) As Boolean
        Dim a_ As String = Regex.Replace(a, "\s", "")
        Dim b_ As String = Regex.Replace(b, "\s", "")
        Return String.Equals(a_, b_, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Searches only the top level of workingDir, only among files with the same extension, and
    ''' compares full paths with equalNames. Returns the first match or an empty string. A missing
    ''' directory makes Directory.GetFiles throw.
    ''' </summary>
    Private Function findFile(filename As String, workingDir As String) As String
        Dim e As String = Path.GetExtension(filename)
        Dim dircontent() As String = Directory.GetFiles(workingDir, "*" & e)
        For Each fn As String In dircontent
            If equalNames(filename, fn) Then
                Return fn
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Observation count applies only to APASS and the stars-only option only to SDSS. The catalog
    ''' path is rebuilt for the new source, and the registry is written only when the selection
    ''' actually changed.
    ''' </summary>
    Private Sub cmbCatalogs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCatalogs.SelectedIndexChanged
        If init Then
            Dim last As String = catalogName
            catalogName = CStr(cmbCatalogs.SelectedItem)
            numNobs.Enabled = catalogName = APASS
            cbSDSSStarsOnly.Enabled = catalogName = SDSS
            catalogFilenameCreate()
            If last <> catalogName Then saveReg("Catalog", catalogName)
        End If
    End Sub

    Private Sub cmbCatalogs_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbCatalogs.SelectedValueChanged

    End Sub

    Private Sub downloadCatalog_DownloadCancelled(sender As Object, e As DownloadStringCompletedEventArgs) Handles downloadCatalog.DownloadCancelled
        ' A transport error is reported in preference to the cancelled flag.
        If e.Error IsNot Nothing Then
            wrt(vbCrLf & "Web service error: " & e.Error.Message)
        ElseIf e.Cancelled Then
            wrt(vbCrLf & "Web service error: download cancelled")
        End If
    End Sub

    Private Sub downloadCatalog_DownloadFileCompleted(sender As Object, Filename As String) Handles downloadCatalog.DownloadFileCompleted

    End Sub

    Private Sub downloadCatalog_DownloadProgress(sender As Object, e As DownloadProgressChangedEventArgs) Handles downloadCatalog.DownloadProgress
        rtb.AppendText(".")
    End Sub

    ''' <summary>
    ''' Converts the downloaded text to a table and builds a catalog from it. When that catalog is
    ''' valid it is saved to catalogFilename. Any exception or an empty result aborts the workflow;
    ''' otherwise the workflow continues.
    ''' </summary>
    Private Sub downloadCatalog_DownloadStringCompleted(sender As Object, result As String) Handles downloadCatalog.DownloadStringCompleted
        Dim abnormal As Boolean = False
        Try
            wrt(vbCrLf & "Catalog download took " & elapsed().ToString("0.000") & "s")
            Dim catalogData As DataTable = CatalogConverter.catalogStringToDatatable(result, ObjectName)
            If catalogData.Rows.Count = 0 Then
                wrt("The query didn't return any object, please try another catalog")
                abnormal = True
            Else
                catalog = New PhotometricRGB(catalogData, minMag, maxMag, wcs, "1")
                If catalog.valid Then
                    catalog.Save(catalogFilename)
                    cbReUseCatalog.Checked = True
                End If
                ' The in-memory copy is dropped so that loadCatalog cannot take its cache path and
                ' reads the catalog back from the saved file. If the built catalog was not valid
                ' nothing was saved, and loadCatalog still reads whatever is at catalogFilename.
                catalog = Nothing
                loadCatalog(catalogName, catalogFilename)
                If Trace Then
                    Try
                        ' With tracing on, the raw response text is also written to the working
                        ' directory.
                        Using sw As New StreamWriter(workingDirectory & "Catalog_.csv", False)
                            sw.Write(result)
                        End Using
                    Catch ex As Exception
                        MsgBox("Error writing TRACE_Catalog.csv: " & ex.Message)
                    End Try
                End If
            End If
            catalogData.Dispose()
        Catch ex As Exception
            abnormal = True
            wrt("WebCatalogService abnormal end")
            wrt(ex.Message)
        End Try
        If abnormal Then
            wf.abort()
        Else
            wf.exec()
        End If
    End Sub


    ''' <summary>
    ''' A Nothing result means the name lookup returned nothing. A resolved name replaces
    ''' ObjectName, sets the solution path with the same pattern used when a solution is saved,
    ''' fills in the coordinates and requests a fresh solve.
    ''' </summary>
    Private Sub downloadQuery_DownloadStringCompleted(sender As Object, result As String) Handles downloadQuery.DownloadStringCompleted
        If result Is Nothing Then
            wrt("SesameObject not found: " & ObjectName)
        Else
            Dim Object_Name As String = String.Empty
            Dim Ra, Dec As Double
            Dim ObjectAliasNames As New List(Of String)
            sesameResponse(result, Object_Name, Ra, Dec, ObjectAliasNames)
            If Not String.IsNullOrEmpty(Object_Name) Then
                ObjectName = Object_Name
                wrt("Sesame resolved objectName " & ObjectName & ", response " & elapsed().ToString("0.000") & "s")
                wcsFilename = ObjectName & ".wcs"
                wcsFilename = Replace(wcsFilename, " ", "")
                wcsFilename = workingDirectory & wcsFilename
                cbSolve.Checked = True
                tbObject.Text = Object_Name
                ' The service gives RA in degrees, so it is divided by 15 for hour notation.
                tbRa.Text = HoursToHMS(Ra / 15)
                tbDec.Text = DegreesToDMS(Dec)
            Else
                ' With no resolved name, only the text of the first INFO element is logged as the
                ' reason.
                Dim byteArray As Byte() = Encoding.ASCII.GetBytes(result)
                Dim lastNodeType As String = ""
                Using memoryStream As New MemoryStream(byteArray)
                    Using objxmlTextReader As XmlReader = XmlReader.Create(memoryStream)
                        Do While (objxmlTextReader.Read())
                            Select Case objxmlTextReader.NodeType
                                Case XmlNodeType.Element
                                    lastNodeType = objxmlTextReader.Name
                                Case XmlNodeType.Text
                                    If lastNodeType = "INFO" Then
                                        wrt(objxmlTextReader.Value)
                                        Exit Do
                                    End If
                            End Select
                        Loop
                    End Using
                End Using
            End If
        End If
    End Sub


    ''' <summary>
    ''' Fills the ByRef outputs from XML text nodes according to the last element opened. A repeated
    ''' name or coordinate element overwrites the earlier value, while aliases accumulate. Numbers
    ''' are parsed with invariant culture. Parse and XML exceptions are swallowed, so values filled
    ''' before the error remain and the rest keep their input values. Encoding.ASCII turns non-ASCII
    ''' characters into "?".
    ''' </summary>
    Private Sub sesameResponse(ByVal response As String, ByRef oname As String, ByRef ra As Double, ByRef dec As Double, ByRef aliasnames As List(Of String))

        Try
            Dim byteArray As Byte() = Encoding.ASCII.GetBytes(response)
            Dim lastNodeType As String = ""
            Using memoryStream As New MemoryStream(byteArray)
                Using objxmlTextReader As XmlReader = XmlReader.Create(memoryStream)
                    Do While (objxmlTextReader.Read())
                        Select Case objxmlTextReader.NodeType
                            Case XmlNodeType.Element
                                lastNodeType = objxmlTextReader.Name
                            Case XmlNodeType.Text
                                If lastNodeType = "oname" Then
                                    oname = objxmlTextReader.Value
                                ElseIf lastNodeType = "jradeg" Then
                                    ra = Double.Parse(objxmlTextReader.Value, Globalization.CultureInfo.InvariantCulture)
                                ElseIf lastNodeType = "jdedeg" Then
                                    dec = Double.Parse(objxmlTextReader.Value, Globalization.CultureInfo.InvariantCulture)
                                ElseIf lastNodeType = "alias" Then
                                    aliasnames.Add(objxmlTextReader.Value)
                                End If
                        End Select
                    Loop
                End Using
            End Using
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Writes the grid's DataView as tab-separated text: a header of column names, then one line
    ''' per row in the view's current sort and filter order, with values formatted by ToString.
    ''' </summary>
    Private Sub toolResultsToCSV_Click(sender As Object, e As EventArgs) Handles toolResultsToCSV.Click
        Dim CSVfilename As String = String.Empty
        With SaveFileDialog1
            .Title = "Save results"
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                CSVfilename = .FileName
            Else
                Exit Sub
            End If
        End With

        Dim dv As DataView = CType(dgv.DataSource, DataView)
        If File.Exists(CSVfilename) Then File.Delete(CSVfilename)
        Using sw As New StreamWriter(CSVfilename, False)
            Dim row As List(Of String) = New List(Of String)
            For Each dc As DataColumn In dv.Table.Columns
                row.Add(dc.ColumnName)
            Next
            Dim s As String = Join(row.ToArray, vbTab)
            sw.WriteLine(s)
            For Each drv As DataRowView In dv
                row.Clear()
                For i As Integer = 0 To dv.Table.Columns.Count - 1
                    row.Add(drv(i).ToString)
                Next
                s = Join(row.ToArray, vbTab)
                sw.WriteLine(s)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes every catalog row as tab-separated text. The RowFilter is cleared first, so any
    ''' filter set earlier is lost. The catalog's own cursor is then stepped from record 0 until
    ''' EOT.
    ''' </summary>
    Private Sub toolCatalogToCSV_Click(sender As Object, e As EventArgs) Handles toolCatalogToCSV.Click
        Dim CSVfilename As String = String.Empty
        With SaveFileDialog1
            .Title = "Save catalog " & catalogFilename
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                CSVfilename = .FileName
            Else
                Exit Sub
            End If
        End With

        Using sw As New StreamWriter(CSVfilename, False)
            Dim row As List(Of String) = New List(Of String)
            For Each dc As DataColumn In catalog.Table.Columns
                row.Add(dc.ColumnName)
            Next
            Dim s As String = Join(row.ToArray, vbTab)
            sw.WriteLine(s)
            catalog.RowFilter = String.Empty
            catalog.RecordIndex = 0
            While Not catalog.EOT
                row.Clear()
                For i As Integer = 0 To catalog.Table.Columns.Count - 1
                    row.Add(catalog.Table.Rows(catalog.RecordIndex)(i).ToString)
                Next
                s = Join(row.ToArray, vbTab)
                sw.WriteLine(s)
                catalog.moveToNext()
            End While
        End Using
    End Sub

End Class
