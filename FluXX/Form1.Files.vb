' Lets the user pick the red, green and blue channel images by dialog, drag-and-drop or click, and
' turns each one into a FITS file the rest of the form can process. XISF files and some FITS files
' are rewritten as float FITS copies in a working folder. The code also loads settings and the
' recent-solutions table at startup and saves settings on close. It reacts to workflow events,
' matches extracted stars to catalog records, exports RGB factors and starts an object-name
' lookup. The three channels share index 0, 1 and 2 across fileTextBoxes, checklabels, fileNames,
' rawFileNames, bitPix, starCollections and sex, and Form1_Load must build these arrays and
' workingDirectory before storeFilename can run. A chosen file flows through storeFilename, which
' calls retrieveCenterCoordinates to read the header and checkSolveConditions to update the solve
' state.
Imports System.Globalization
Imports System.Threading
Imports ViewBox
Imports FITSIO
Imports System.Text
Imports ImageData
Imports System.Reflection

Imports System.IO.Directory
Imports SExtractor
Imports FluXX.WCSTransform
Imports FluXX.GaiaCatalog

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes the three factors from one row of results to RGB.txt in the working directory, one
    ''' per line, followed by comment lines that start with "#".
    ''' </summary>
    Private Sub writeRGBtxt(corrected As Boolean)
        Dim filename As String = workingDirectory & "RGB.txt"
        Dim k As Integer = 0
        ' Row 1 holds the corrected factors and is used only when the caller asks for them and
        ' both menu options are checked; in every other case row 0 is written.
        If ExportExtCorrToolStrip.Checked And ExtinctionToolStrip.Checked And corrected Then k = 1
        Dim sb As New StringBuilder
        For i As Integer = 0 To 2
            ' If any factor in the chosen row is exactly zero, the method returns without writing
            ' or logging, so an older RGB.txt stays as it was.
            If results(k, i) = 0 Then Return
        Next
        sb.AppendLine(results(k, 0).ToString)
        sb.AppendLine(results(k, 1).ToString)
        sb.AppendLine(results(k, 2).ToString)
        ' The marker line appears only for row 1, so whoever reads the file can tell corrected
        ' factors from plain ones.
        If k = 1 Then sb.AppendLine("# Extinction corrected")
        sb.AppendLine("# Object name " & ObjectName)
        ' WriteAllText replaces any existing RGB.txt.
        IO.File.WriteAllText(filename, sb.ToString)
        wrt("RGB factors exported to " & filename)
    End Sub


    ''' <summary>
    ''' On an abort the controls are re-enabled with no log message; errorExit below also logs the
    ''' error text of the last processed item.
    ''' </summary>
    Private Sub wf_aborted(sender As Workflow, lastprocessed As WorkItem) Handles wf.aborted
        enableControls(True)
    End Sub

    Private Sub wf_errorExit(sender As Workflow, lastprocessed As WorkItem) Handles wf.errorExit
        wrt("Error " & lastprocessed.ErrorMessage)
        enableControls(True)
    End Sub

    ''' <summary>
    ''' Logs each work item's name as the workflow schedules it.
    ''' </summary>
    Private Sub wf_onSchedule(sender As Workflow, current As WorkItem) Handles wf.onSchedule
        wrt(current.Name)
    End Sub

    ''' <summary>
    ''' A suspension leaves the controls in their current state.
    ''' </summary>
    Private Sub wf_suspended(sender As Workflow, lastProcessed As WorkItem) Handles wf.suspended
    End Sub

    ''' <summary>
    ''' On a normal end the log shows "Ready", the controls are re-enabled and focus moves to the
    ''' log box.
    ''' </summary>
    Private Sub wf_terminated(sender As Workflow, lastProcessed As WorkItem) Handles wf.terminated
        wrt("Ready")
        enableControls(True)
        rtb.Select()
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Delete all .fit files from the working directory
        Dim a() As String = IO.Directory.GetFiles(workingDirectory, "*.fit")
        ' Removes every .fit file in the working folder, including the converted and normalized
        ' copies that storeFilename writes there, not only those from this session.
        For Each s As String In a
            ' A file that cannot be deleted, for example one still open, is skipped so the other
            ' files and the settings below are still handled.
            Try
                IO.File.Delete(s)
            Catch ex As Exception

            End Try
        Next

        ' Each key saved here matches a key read back in Form1_Load, so a new setting needs a
        ' saveReg and a getReg call with the same name; Trace, APIkey and Catalog are read at load
        ' but not saved here.
        saveReg("MinMag", minMag)
        saveReg("MaxMag", maxMag)
        saveReg("MinFlux", minFlux)
        saveReg("Nobs", nobs)
        saveReg("Radius", radius)
        saveReg("Port", port)
        saveReg("Solver", solver)
        saveReg("Server", serverCity)
        saveReg("SDSSStars", cbSDSSStarsOnly.Checked)
        saveReg("RecentDirectory", recentDirectory)
        saveReg("Latitude", latitude)
        saveReg("Extinction", ExtinctionToolStrip.Checked)
        saveReg("Extinction_R", Extinction_R)
        saveReg("Extinction_G", Extinction_G)
        saveReg("Extinction_B", Extinction_B)
        saveReg("DETECT_MINAREA", DETECT_MINAREA)
        saveReg("DETECT_THRESH", DETECT_THRESH)
        saveReg("ANALYSIS_THRESH", ANALYSIS_THRESH)
        saveReg("ConvolutionFilter", ConvolutionFilter)
        saveReg("FILTER", FILTER)
        saveReg("FILTER_THRESH", FILTER_THRESH)
        saveReg("PHOT_APERTURES", PHOT_APERTURES)
        ' The two elements of PHOT_AUTOPARAMS are stored under separate keys with the suffixes 0
        ' and 1.
        saveReg("PHOT_AUTOPARAMS0", PHOT_AUTOPARAMS(0))
        saveReg("PHOT_AUTOPARAMS1", PHOT_AUTOPARAMS(1))
        saveReg("SATUR_LEVEL", SATUR_LEVEL)
        saveReg("MAG_ZEROPOINT", MAG_ZEROPOINT)
        saveReg("SEEING_FWHM", SEEING_FWHM)
        saveReg("VOTableDirectory", VOTableDirectory)
    End Sub

    ''' <summary>
    ''' Restores the saved settings, prepares the working folder, fills the server and catalog
    ''' lists, wires the channel text boxes, loads the recent-solutions table and creates one star
    ''' extractor per channel.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim n As String

        ' The Documents folder is the first-run default for both the VOTable folder and the recent
        ' folder.
        Dim return_buffer As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        programDir = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        VOTableDirectory = return_buffer

        Trace = getRegBool("Trace", False)
        APIKey = getRegString("APIkey", "")

        catalogName = getRegString("Catalog", SDSS)
        ' Where a field is passed as its own default, as in the extinction and extractor settings
        ' below, its initial value is used when no saved value exists.
        minMag = getRegDouble("MinMag", "7.0")
        maxMag = getRegDouble("MaxMag", "17.0")
        minFlux = getRegDouble("MinFlux", "10000")
        nobs = getRegInteger("Nobs", "2")
        port = getRegInteger("Port", "8080")
        radius = getRegDouble("Radius", "5.0")
        cbSDSSStarsOnly.Checked = getRegBool("SDSSStars", True)
        solver = getRegString("Solver", solver)
        serverCity = getRegString("Server", serverCity)
        recentDirectory = getRegString("RecentDirectory", return_buffer)
        latitude = getRegDouble("Latitude", 0)
        'By default, extinction IS applied
        ExtinctionToolStrip.Checked = getRegBool("Extinction", True.ToString)
        Extinction_R = getRegDouble("Extinction_R", Extinction_R_)
        Extinction_G = getRegDouble("Extinction_G", Extinction_G_)
        Extinction_B = getRegDouble("Extinction_B", Extinction_B_)

        DETECT_MINAREA = getRegDouble("DETECT_MINAREA", DETECT_MINAREA)
        DETECT_THRESH = getRegDouble("DETECT_THRESH", DETECT_THRESH)
        ANALYSIS_THRESH = getRegDouble("ANALYSIS_THRESH", ANALYSIS_THRESH)
        ConvolutionFilter = getRegInteger("ConvolutionFilter", ConvolutionFilter)
        FILTER = getRegBool("FILTER", FILTER)
        FILTER_THRESH = getRegDouble("FILTER_THRESH", FILTER_THRESH)
        PHOT_APERTURES = getRegDouble("PHOT_APERTURES", PHOT_APERTURES)
        PHOT_AUTOPARAMS(0) = getRegDouble("PHOT_AUTOPARAMS0", PHOT_AUTOPARAMS(0))
        PHOT_AUTOPARAMS(1) = getRegDouble("PHOT_AUTOPARAMS1", PHOT_AUTOPARAMS(1))
        SATUR_LEVEL = getRegDouble("SATUR_LEVEL", SATUR_LEVEL)
        MAG_ZEROPOINT = getRegDouble("MAG_ZEROPOINT", MAG_ZEROPOINT)
        SEEING_FWHM = getRegDouble("SEEING_FWHM", SEEING_FWHM)
        VOTableDirectory = getRegString("VOTableDirectory", VOTableDirectory)

        ' Working directory
        workingDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
        ' Adding a trailing backslash lets file names be appended directly, e.g. workingDirectory
        ' & "RGB.txt".
        If Not workingDirectory.EndsWith("\") Then
            workingDirectory &= "\"
        End If
        workingDirectory &= "FluXX\"
        ' Exists and CreateDirectory come from the imported System.IO.Directory module.
        If Not Exists(workingDirectory) Then
            CreateDirectory(workingDirectory)
        End If
        Text &= ", " & Application.ProductVersion

        n = Application.ProductName & " " & Application.ProductVersion & ", Build " & IO.File.GetLastWriteTime(System.Reflection.Assembly.GetExecutingAssembly().Location).ToString
        wrt(n)
        wrt("Working directory: " & workingDirectory)

        ' The local server's URL holds the literal texts "ip" and "port", and Replace swaps every
        ' occurrence of each for the localhost address and the saved port number.
        If solvers.Keys.Contains(AstrometryNetLocalServer) Then
            Dim url As String = solvers(AstrometryNetLocalServer)
            url = Replace(url, "ip", WebAstrometry.GetIPAddress("localhost"))
            url = Replace(url, "port", port.ToString)
            solvers(AstrometryNetLocalServer) = url
        End If
        ToolAstrometryServer.Items.AddRange(solvers.Keys.ToArray)
        ToolAstrometryServer.SelectedItem = solver
        ' This is only a warning in the log; loading continues.
        If String.IsNullOrEmpty(APIKey) And solver = AstrometryNet Then
            wrt("The APIkey must be set before calling Astrometry.Net")
        End If

        ToolServer.Items.AddRange(servers.Keys.ToArray)
        ToolServer.SelectedItem = serverCity

        ' One slot per channel, indexes 0 to 2.
        ReDim starCollections(2)

        ' ASD COLLECTIONS
        checklabels = {lbl0, lbl1, lbl2}
        ' These arrays follow the channel order red, green, blue, matching fileNames,
        ' rawFileNames, bitPix and sex.
        fileTextBoxes = {tb0, tb1, tb2}
        fileSelectButtons = {btn1, btn2, btn3}

        ' TEXTBOXES DRAGDROP
        For i As Integer = 0 To 2
            ' All three boxes share the same handlers, which find their channel through
            ' textBoxIndex.
            AddHandler fileTextBoxes(i).DragDrop, AddressOf tb_DragDrop
            AddHandler fileTextBoxes(i).DragEnter, AddressOf tb_DragEnter
            AddHandler fileTextBoxes(i).DoubleClick, AddressOf tbFilename_DoubleClick
            AddHandler fileTextBoxes(i).KeyPress, AddressOf tbFilename_KeyPress
            AddHandler fileTextBoxes(i).MouseDown, AddressOf tbFilename_MouseDown
        Next

        ' Catalogs
        numNobs.Value = nobs
        tbMinMag.Text = minMag.ToString("0.0")
        tbMaxMag.Text = maxMag.ToString("0.0")
        ' A negative saved flux is replaced with the default of 10000.
        If (minFlux < 0) Then minFlux = 10000
        tbMinFlux.Text = minFlux.ToString
        tbRadius.Text = radius.ToString
        cmbCatalogs.Items.Add(APASS)
        cmbCatalogs.Items.Add(SDSS)
        ' Setting SelectedItem can raise the combo box's selection-change event, so init is
        ' already True when any handler for it runs.
        init = True
        cmbCatalogs.SelectedItem = catalogName

        ' MENU
        For Each ctrl As Control In MenuStrip1.Controls
            ctrl.Visible = True
        Next

        ' Images 0, 1 and 2 mark the red, green and blue items, and images 3 and 4 mark the two
        ' regression items.
        toolImageR.Image = ImageList2.Images(0)
        toolImageG.Image = ImageList2.Images(1)
        toolImageB.Image = ImageList2.Images(2)
        RGRegression.Image = ImageList2.Images(3)
        RBRegression.Image = ImageList2.Images(4)
        RDetectedStars.Image = ImageList2.Images(0)
        GDetectedStars.Image = ImageList2.Images(1)
        BDetectedStars.Image = ImageList2.Images(2)
        toolRExtinction.Image = ImageList2.Images(0)
        toolGExtinction.Image = ImageList2.Images(1)
        toolBExtinction.Image = ImageList2.Images(2)

        tbLatitude.Text = Utilities.DegreesToDMS(latitude, " ", " ", "")

        ' The saved folder becomes the dialog's starting folder only if it still exists.
        If IO.Directory.Exists(recentDirectory) Then OpenFileDialog1.InitialDirectory = recentDirectory

        recentSolutionsFilename = workingDirectory & "recent.dat"
        ' Object is the primary key, so the table holds at most one solution row per object name.
        recentSolutions = New DataTable("Solutions")
        With recentSolutions
            .Columns.Add("Object")
            .Columns.Add("Date", GetType(Date))
            .Columns.Add("filenameR")
            .Columns.Add("filenameG")
            .Columns.Add("filenameB")
            .Columns.Add("Catalog")
            .Columns.Add("R", GetType(Double))
            .Columns.Add("G", GetType(Double))
            .Columns.Add("B", GetType(Double))
            .Columns.Add("MinFlux", GetType(Double))
            .Columns.Add("MaxMag", GetType(Double))
            .Columns.Add("MinMag", GetType(Double))
            .Columns.Add("WCS")
            .Columns.Add("WCSFilename")
            .Columns.Add("Nobs")
            .Columns.Add("Stars", GetType(Boolean))
            .PrimaryKey = {.Columns("Object")}
        End With
        If IO.File.Exists(recentSolutionsFilename) Then
            Try
                ' If the saved file cannot be parsed, the rows are cleared and the table starts
                ' empty but keeps the schema defined above.
                recentSolutions.ReadXml(recentSolutionsFilename)
            Catch ex As Exception
                recentSolutions.Rows.Clear()
            End Try
        End If
        recentSolutionsView = New DataView(recentSolutions)
        updateDropDownList()
        ' Each channel gets its own extractor with a distinct name, and getObjects picks one by
        ' channel index.
        sex = {New SExtractor.SExtractor.StarExtractor("FluXXR"),
            New SExtractor.SExtractor.StarExtractor("FluXXG"),
            New SExtractor.SExtractor.StarExtractor("FluXXB")}
    End Sub


    ''' <summary>
    ''' Rebuilds the recent-solutions menu with the newest entries first; an empty view just
    ''' disables the menu and leaves its old items in place.
    ''' </summary>
    Private Sub updateDropDownList()
        If recentSolutionsView.Count = 0 Then
            RecentSolutionsToolStrip.Enabled = False
            Return
        End If

        RecentSolutionsToolStrip.DropDownItems.Clear()
        ' Sorting changes only the order of the view, not of the underlying table.
        recentSolutionsView.Sort = "Date DESC"
        For Each rowView As DataRowView In recentSolutionsView
            RecentSolutionsToolStrip.DropDownItems.Add(rowView("Object"))
        Next
        RecentSolutionsToolStrip.Enabled = True
    End Sub

    ''' <summary>
    ''' Compares references against the three channel boxes and returns -1 for any other box.
    ''' </summary>
    Private Function textBoxIndex(tb As TextBox) As Integer
        For i = 0 To fileTextBoxes.Length - 1
            If fileTextBoxes(i) Is tb Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Only the first dropped file is used; the box shows the bare name while storeFilename gets
    ''' the full path.
    ''' </summary>
    Private Sub tb_DragDrop(sender As Object, e As DragEventArgs)
        Dim i As Integer
        Dim a() As String

        i = textBoxIndex(sender)
        a = e.Data.GetData(DataFormats.FileDrop)
        ' The name is shown before validation because storeFilename puts the previous file's name
        ' back if the new file is rejected.
        DirectCast(sender, TextBox).Text = IO.Path.GetFileName(a(0))
        storeFilename(a(0), i)
    End Sub

    ''' <summary>
    ''' Only file drops get the Copy effect; other data keeps the default effect, so the drop is
    ''' refused.
    ''' </summary>
    Private Sub tb_DragEnter(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub btn1_Click(sender As System.Object, e As System.EventArgs) Handles btn1.Click
        fDialog(tb0, "Red")
    End Sub

    Private Sub btn2_Click(sender As System.Object, e As System.EventArgs) Handles btn2.Click
        fDialog(tb1, "Green")
    End Sub

    Private Sub btn3_Click(sender As System.Object, e As System.EventArgs) Handles btn3.Click
        fDialog(tb2, "Blue")
    End Sub

    ''' <summary>
    ''' The dialog suggests "[Red]", "[Green]" or "[Blue]" as the file name and opens in the recent
    ''' folder; on OK the full path goes to storeFilename, and a cancel leaves the channel
    ''' unchanged.
    ''' </summary>
    Private Sub fDialog(tb As TextBox, channel As String)
        Dim filename As String = String.Empty

        With OpenFileDialog1
            .InitialDirectory = recentDirectory
            .FileName = "[" & channel & "]"
            .Title = "Select the " & channel & " channel"
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                filename = .FileName
                Dim i As Integer = textBoxIndex(tb)
                If Not String.IsNullOrEmpty(filename) Then
                    tb.Text = IO.Path.GetFileName(filename)
                    storeFilename(filename, i)
                End If
            End If
        End With
        ' Lets the form repaint after the dialog closes, before any slow work starts.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Gives x minus y in degrees, wrapped into the range from -180 up to but not including 180,
    ''' e.g. x=350, y=10: delta is 340, Floor(520/360)=1, so the result is -20; x=10, y=350: delta
    ''' is -340, Floor(-160/360)=-1, so the result is 20; a delta of exactly 180 becomes -180.
    ''' </summary>
    Public Shared Function arcdiff(x As Double, y As Double) As Double
        Dim delta As Double = x - y
        If (delta >= -180 And delta < 180) Then
            ' returns the actual arc difference
            Return delta
        Else
            ' returns the difference normalized to the range -180..180
            Return delta - (Math.Floor((delta + 180) / 360) * 360)
        End If
    End Function

    ''' <summary>
    ''' Copies the current settings onto that channel's extractor on every call, so changes made in
    ''' Settings take effect at the next extraction, then returns the extractor's star list; channel
    ''' must be 0, 1 or 2.
    ''' </summary>
    Private Function getObjects(filename As String, channel As Integer) As List(Of SExtractor.SExtractor.StarExtractor.star)
        Dim s As SExtractor.SExtractor.StarExtractor

        ' set parameters. These could be set only once
        ' but
        ' in this context it is done before calling the getObjects function
        ' because they could change in the Settings
        ' and also
        ' multi thread could be implemented and several StarExtractor
        ' instances could be generated for R, G and B channels
        s = sex(channel)
        ' these are settings that should be before SExtractor();
        ' here MISC channel is available
        s.DETECT_MINAREA = DETECT_MINAREA
        s.DETECT_THRESH = DETECT_THRESH
        s.ANALYSIS_THRESH = ANALYSIS_THRESH
        s.ConvolutionFilter = ConvolutionFilter
        s.FILTER = FILTER
        s.FILTER_THRESH = FILTER_THRESH

        s.PHOT_APERTURES = PHOT_APERTURES
        s.PHOT_AUTOPARAMS = PHOT_AUTOPARAMS
        s.SATUR_LEVEL = SATUR_LEVEL
        s.MAG_ZEROPOINT = MAG_ZEROPOINT
        s.SEEING_FWHM = SEEING_FWHM
        getObjects = s.getObjects(filename)

    End Function

    ''' <summary>
    ''' Scans every catalog record for the one nearest the star, using the larger of the x and y
    ''' differences as distance, and copies its data into the star only if that distance is within
    ''' the star's fluxRadius. For example, a star at (100,100) and a record at (103,98) are 3
    ''' apart, so the match is kept when fluxRadius is 3 or more.
    ''' </summary>
    Private Sub mergeWithCatalog(s As fStar)
        Dim objectDistance As Double = Double.MaxValue
        Dim oldDist As Double

        With catalog
            ' The scan leaves the catalog at its end, which is why the best record is selected
            ' again after the loop.
            .RecordIndex = 0
            Dim minIndex As Integer = -1
            While Not .EOT
                Dim x As Double = .X
                Dim y As Double = .Y

                oldDist = Math.Max(Math.Abs(s.x - x), Math.Abs(s.y - y)) ' compute the distance between the found star and the catalog star

                ' A strict comparison means that of two equally near records the first one wins;
                ' records already marked Used are still candidates.
                If oldDist < objectDistance Then
                    objectDistance = oldDist
                    minIndex = catalog.RecordIndex
                End If
                .moveToNext()
            End While
            ' With an empty catalog minIndex stays -1 and the star is left unchanged.
            If minIndex > -1 And objectDistance <= s.fluxRadius Then ' radius of the aperture
                catalog.RecordIndex = minIndex
                s.ra = .RAJ2000
                s.dec = .DEJ2000
                s.Rmag = .Rmag
                s.Gmag = .Gmag
                s.Bmag = .Bmag
                s.catRflux = .Rflux
                s.catGflux = .Gflux
                s.catBflux = .Bflux
                s.ID = catalog.ID
                s.catalogApplied = True
                catalog.Used = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' A double-click reopens the file dialog for that box's channel.
    ''' </summary>
    Private Sub tbFilename_DoubleClick(sender As Object, e As System.EventArgs)
        Dim a() As String = {"Red", "Green", "Blue"}
        Dim i As Integer = textBoxIndex(sender)
        fDialog(sender, a(i))
    End Sub

    ''' <summary>
    ''' Swallowing every key makes the boxes read-only from the keyboard, so file names arrive only
    ''' by dialog, drop or double-click.
    ''' </summary>
    Private Sub tbFilename_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A left click opens the dialog only when the box is empty; a right click shows the context
    ''' menu only on the red box and only once it has a file, with the channel index stored in
    ''' toolSolveFile's Tag.
    ''' </summary>
    Private Sub tbFilename_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Dim a() As String = {"Red", "Green", "Blue"}
        Dim i As Integer = textBoxIndex(sender)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If String.IsNullOrEmpty(DirectCast(sender, TextBox).Text) Then fDialog(sender, a(i))
        ElseIf e.Button = Windows.Forms.MouseButtons.Right And i = 0 Then
            If Not String.IsNullOrEmpty(DirectCast(sender, TextBox).Text) Then
                toolSolveFile.Tag = i
                ContextMenuStrip1.Show(MousePosition)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks a chosen file and prepares a working copy for the channel at index. XISF files are
    ''' converted into FITS files in the working folder. Float FITS files are copied there only if
    ''' they need normalizing, and 32-bit integer FITS files are copied there as float. Other FITS
    ''' files are used where they are. fileNames ends up holding the file to process and
    ''' rawFileNames the original path; a rejected file brings back the previous name and state.
    ''' </summary>
    Private Sub storeFilename(filename As String, index As Integer)
        Dim s As String

        If IO.File.Exists(filename) Then
            ' store directory as recent
            recentDirectory = IO.Path.GetDirectoryName(filename)
            ' The check ignores case, so ".XISF" also counts.
            If IO.Path.GetExtension(filename).StartsWith(".xisf", True, CultureInfo.InvariantCulture) Then
                ' Convert xisf file to FITS
                Me.Cursor = Cursors.WaitCursor
                ' Sources with the same base name map to the same .fit path, and the older copy is
                ' deleted before saving.
                s = workingDirectory & IO.Path.GetFileNameWithoutExtension(filename) & ".fit"
                Dim x As New XISFReader
                x.read(filename)
                ' A missing buffer means the read failed.
                If x.buffer Is Nothing Then
                    wrt("XISF file read error")
                    ' The channel keeps its previous file, raw name and text alike.
                    fileTextBoxes(index).Text = IO.Path.GetFileName(rawFileNames(index))
                    Me.Cursor = Cursors.Default
                    Return
                Else
                    If IO.File.Exists(s) Then IO.File.Delete(s)
                    x.convertToFITS(s, True)
                    x.Dispose()
                    fileNames(index) = s
                    wrt("File " & IO.Path.GetFileName(filename) & " converted to " & s)

                    fileTextBoxes(index).Text = IO.Path.GetFileName(filename)
                    checklabels(index).Text = ""
                    ' The first file that carries a WCS sets wcs; later files leave it alone while
                    ' it is set.
                    If x.header.ContainsWCS Then
                        ' Get WCS from file, if available and valid
                        If wcs Is Nothing Then
                            wcs = New WCS(x.header)
                            tbRa.Text = Utilities.HoursToHMS(wcs.RightAscension, " ", " ", String.Empty, 3)
                            tbDec.Text = Utilities.DegreesToDMS(wcs.Declination, " ", " ", String.Empty, 3)
                        End If
                    ElseIf x.header.ContainsTarget() Then
                        ' The header contains known target, estimate initial values
                        tbRa.Text = x.header.getString("OBJCTRA")
                        tbDec.Text = x.header.getString("OBJCTDEC")
                    End If
                    If x.header.Exists("OBJECT") Then tbObject.Text = x.header.getString("OBJECT").Trim
                    ' BITPIX is read back from the converted FITS file, not from the XISF source.
                    Dim f As New FITSHeader(fileNames(index))
                    f.read()
                    bitPix(index) = f.BITPIX
                    f.Close()
                End If
                Me.Cursor = Cursors.Default
            Else
                Dim f As New FITSHeader(filename)
                Try
                    ' Close still runs after a failed read, and f.Valid then decides whether the
                    ' file is accepted.
                    f.read()
                Catch ex As Exception
                    wrt(ex.Message & ": " & IO.Path.GetFileName(filename))
                End Try
                f.Close()

                ' If the header cannot be read or is not valid, the channel keeps its previous file:
                ' neither fileNames(index) nor rawFileNames(index) is assigned, and the box shows it.
                If f.Valid Then
                    ' In FITS a negative BITPIX means floating-point pixels.
                    If f.BITPIX < 0 Then
                        ' ok
                        Dim ff As New FITSImage(filename, True)
                        ' Only when the image reports Normalized is a -32 copy written to the
                        ' working folder; otherwise the original file is used.
                        If ff.Normalized Then
                            s = workingDirectory & IO.Path.GetFileNameWithoutExtension(filename) & ".fit"
                            If IO.File.Exists(s) Then IO.File.Delete(s)
                            ff.BITPIX = -32
                            ff.Save(s, True)
                            ff.Dispose()
                            fileNames(index) = s
                            wrt("File " & IO.Path.GetFileName(filename) & " normalized and saved as " & s)
                        Else
                            ff.Dispose()
                            fileNames(index) = filename
                            checklabels(index).Text = ""
                            wrt("File read OK: " & IO.Path.GetFileName(filename))
                        End If
                    ElseIf f.BITPIX = 32 Then
                        ' convert to float, no need to normalize...
                        Dim ff As New FITSImage(filename, True)
                        ff.BITPIX = -32
                        s = workingDirectory & IO.Path.GetFileName(filename)
                        If IO.File.Exists(s) Then IO.File.Delete(s)
                        ff.Save(s, True)
                        ff.Dispose()
                        fileNames(index) = s
                        wrt("File " & IO.Path.GetFileName(filename) & " converted and normalized to float, saved as " & s)
                    Else
                        'ok
                        fileNames(index) = filename
                        checklabels(index).Text = ""
                        wrt("File read OK: " & IO.Path.GetFileName(filename))
                    End If
                    Me.Cursor = Cursors.Default

                    ' The solve state is refreshed here and again at the end of the method.
                    checkSolveConditions()

                    fileTextBoxes(index).Text = IO.Path.GetFileName(filename)

                Else
                    ' The box shows the previous file again, and the early return skips the steps
                    ' below.
                    fileTextBoxes(index).Text = IO.Path.GetFileName(rawFileNames(index))
                    Return
                End If 'f.Valid
            End If
        Else
            ' file not existing
            fileNames(index) = String.Empty
            ' A path that no longer exists clears the channel and disables its image menu entry,
            ' while rawFileNames keeps its old value.
            ImageToolStripMenuItem.DropDownItems(index).Enabled = False
        End If

        ' at this stage, if the file has an acceptable format, fileNames contains the correct filename
        ' in the working directory for further use
        ' The original fileanames has to be stored too in order to enable correct FITS header
        ' retrieve, e.g. in case of XISF file format
        If Not String.IsNullOrEmpty(fileNames(index)) Then
            ' The original path is kept so header data can be read from it later, for example when
            ' fileNames points to a converted XISF copy.
            rawFileNames(index) = filename
            ' gets the center coordinates from the header
            retrieveCenterCoordinates(index)
            ' reset the date
            fileDates(index) = Nothing
            ' erases the objectName
            If eraseObjectNameOnNewFile Then
                ' The flag works once: the first accepted file after it is set clears the object
                ' name, coordinates and any WCS solution.
                eraseObjectNameOnNewFile = False
                tbObject.Text = String.Empty
                tbRa.Text = String.Empty
                tbDec.Text = String.Empty
                lblWCSStat.Text = " "
                wcsFilename = String.Empty
                wcs = Nothing
            End If
            ImageToolStripMenuItem.DropDownItems(index).Enabled = True
        End If

        ' Cached stars are dropped only when fileChanged reports that this channel's file changed.
        If starCollections(index) IsNot Nothing Then
            If fileChanged(index) Then
                starCollections(index) = Nothing
            End If
        End If

        ' When all the three files are there and the object name is void,
        ' the cursor is moved for the user to fill it

        If Not String.IsNullOrEmpty(fileNames(0)) And Not String.IsNullOrEmpty(fileNames(1)) And
            Not String.IsNullOrEmpty(fileNames(2)) And String.IsNullOrEmpty(tbObject.Text) Then
            ' With all three channels filled and no object name, focus moves to the object box.
            tbObject.Select()
        End If

        checkSolveConditions()
    End Sub

    ''' <summary>
    ''' Reads the header of the processed file rather than the raw one, sets the image size and the
    ''' channel's BITPIX, and fills in the coordinates and object name. The frame keeps an 8-pixel
    ''' margin, e.g. 1000×800 gives a rectangle at (8,8) of size 984×784. naxis1 and naxis2 are
    ''' shared, so the last channel read sets them.
    ''' </summary>
    Private Sub retrieveCenterCoordinates(index As Integer)
        Dim filename As String = fileNames(index)
        Dim f As FITSHeader

        f = New FITSHeader(filename)
        f.read()
        naxis1 = f.getInteger("NAXIS1")
        naxis2 = f.getInteger("NAXIS2")
        usableFrame = New Drawing.Rectangle(8, 8, naxis1 - 16, naxis2 - 16)

        bitPix(index) = f.BITPIX
        ' set the center coordinates
        ' This code is supposed to set the center coordinates on the first active channel
        If f.ContainsWCS Then
            ' Get WCS from file, if available and valid
            If wcs Is Nothing Then
                wcs = New WCS(f)
                tbRa.Text = Utilities.HoursToHMS(wcs.RightAscension, " ", " ", String.Empty, 3)
                tbDec.Text = Utilities.DegreesToDMS(wcs.Declination, " ", " ", String.Empty, 3)
            End If
        ElseIf f.ContainsTarget() Then
            ' The header contains known target, estimate initial values
            tbRa.Text = f.getString("OBJCTRA")
            tbDec.Text = f.getString("OBJCTDEC")
        End If
        If f.Exists("OBJECT") Then tbObject.Text = f.getString("OBJECT").Trim
        f.Close()
        f = Nothing
    End Sub

    ''' <summary>
    ''' True only when all three channels have the same BITPIX.
    ''' </summary>
    Private Function sameBitPix() As Boolean
        Return bitPix(0) = bitPix(1) And bitPix(0) = bitPix(2)
    End Function

    ''' <summary>
    ''' If a WCS file exists for the object, the user can reuse it, which loads it and skips the
    ''' lookup. After a No, the next click goes straight to the lookup and clears the flag, so the
    ''' question comes back on the click after that. Otherwise any current solution is discarded and
    ''' an object-name lookup is started.
    ''' </summary>
    Private Sub btnSearch_Click(sender As System.Object, e As System.EventArgs) Handles btnSearch.Click
        If IO.File.Exists(wcsFilename) And Not wcsReUseDenied Then
            If MsgBox("WCS available, use this file?" & vbCrLf & wcsFilename, MsgBoxStyle.SystemModal Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                wcs = Nothing
                loadWCS()
                wcsReUseDenied = False
                Return
            Else
                ' If not, set the solve checkbox
                cbSolve.Checked = True
                wcsReUseDenied = True
            End If
        Else
            cbSolve.Checked = True
            wcsReUseDenied = False
        End If
        wcs = Nothing ' reset the wcs solution file, e.g. if there already was one
        toolShowWCS.Enabled = False
        lblWCSStat.Text = ""
        wcsLoadedFilename = String.Empty
        cbSolve.Checked = True
        wrt("Search " + ObjectName)
        timerStart = Now
        ' Trailing slashes are trimmed before the query path is added, and only spaces are
        ' encoded, e.g. "M 31" is sent as "M%2031".
        Dim url As String = sesameURL.Trim("/"c) & "/-oIfx?" & ObjectName.Replace(" ", "%20")
        downloadQuery = New DownloadHelper()
        downloadQuery.DownloadString(url)

    End Sub

    ''' <summary>
    ''' Each change rebuilds the WCS file name from the object name with its spaces removed, e.g. "M
    ''' 31" becomes "M31.wcs" in the working folder, unless findFile returns another path. The
    ''' Search button follows the blind-solve box and becomes the Enter-key button. An empty name
    ''' disables Search but keeps the previous wcsFilename.
    ''' </summary>
    Private Sub tbObject_TextChanged(sender As Object, e As EventArgs) Handles tbObject.TextChanged
        ObjectName = tbObject.Text.Trim

        If String.IsNullOrEmpty(ObjectName) Then
            btnSearch.Enabled = False
        Else
            wcsFilename = ObjectName & ".wcs"
            wcsFilename = Replace(wcsFilename, " ", "")
            wcsFilename = workingDirectory & wcsFilename
            Dim a As String = findFile(wcsFilename, workingDirectory)
            If Not String.IsNullOrEmpty(a) Then wcsFilename = a
            btnSearch.Enabled = Not cbBlindSolve.Checked
            cbSolve.Checked = True
            AcceptButton = btnSearch
        End If
        checkSolveConditions()
    End Sub

End Class
