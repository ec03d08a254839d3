' Holds the settings and per-channel state of a three-channel star photometry workflow, plus the
' workflow steps that scan the images for stars, plate-solve them and fetch a reference catalog.
' collectStars runs taskExtract for channels 0, 1 and 2 in parallel. Each task rescans its file
' only when its write time differs from fileDates, and it maps pixel positions to sky positions
' through the shared wcs. collectStars then checks every result, records file dates and calls
' wf.abort on failure. solvePlate sends the first stars of channel 0 to WebAstrometry, either
' blind or with an RA/Dec hint. readCatalog reuses a catalog file or starts a VizieR download
' centred on the WCS reference point, and steps that finish at once call setAsync(False).
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports FITSIO
Imports SExtractor

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' One entry per channel; a negative value makes taskExtract rescale that channel's fluxes, as
    ''' FITS uses negative BITPIX for floating-point pixels.
    ''' </summary>
    Private bitPix As Integer() = New Integer() {16, 16, 16}

    ''' <summary>
    ''' Chooses the query readCatalog builds; only SDSS and APASS have column lists and constraints
    ''' there.
    ''' </summary>
    Dim catalogName As String = SDSS

    ' Associates a control with a channel
    Dim colorRatios As Double() = {1, 0, 0}
    Dim colUsed As Integer = -1
    Dim corrected As Boolean = False

    Dim dataMax As Double = 1

    Dim eraseObjectNameOnNewFile As Boolean = False

    ' Flags when an input image is changed
    Dim fileDates As Date() = {New Date(), New Date(), New Date()}

    ''' <summary>
    ''' Indexed by channel 0 to 2, matching fileDates, starCollections and checklabels.
    ''' </summary>
    Dim fileNames As String() = {"", "", ""}
    Dim init As Boolean = False
    ''' <summary>
    ''' The upper bound of 2 gives three elements, one per channel; the same holds for the two
    ''' arrays below.
    ''' </summary>
    Dim limitingStars As SExtractor.SExtractor.StarExtractor.star() = New SExtractor.SExtractor.StarExtractor.star(2) {}

    Dim magnitudeErrors As Double() = New Double(2) {}
    Dim magnitudeOffsets As Double() = New Double(2) {}

    ''' <summary>
    ''' maxCatalogStars caps the VizieR row count, and minMag and maxMag form the magnitude range of
    ''' the catalog constraint, for example "gmag=7.0..17.0".
    ''' </summary>
    Dim maxCatalogStars As Integer = 10000
    Dim maxMag As Double = 17.0
    ''' <summary>
    ''' The lower bound on how many channel-0 stars solvePlate sends to the solver.
    ''' </summary>
    Dim maxSolveStars As Integer = 100
    Dim minFlux As Double = 10000
    Dim minMag As Double = 7
    Dim naxis1 As Integer = 0
    Dim naxis2 As Integer = 0
    Dim port As Integer = 9123
    Dim rawFileNames As String() = {"", "", ""}

    Dim radius As Double = 5.0
    ''' <summary>
    ''' Two rows by three columns, so one column per channel.
    ''' </summary>
    Dim results As Double(,) = New Double(1, 2) {}

    Dim solutionStars As New List(Of fStar)

    Dim SearchConstraint As String = String.Empty
    Dim SearchCount As Integer = 100000

    Dim sesameURL As String = "http://cdsweb.u-strasbg.fr/cgi-bin/nph-sesame"

    ' SExtractor

    ' Approximation of WCS is used to find catalog stars and save to the FITS file

    Dim validCatalog As Boolean = True
    ''' <summary>
    ''' Extraction settings exposed as public properties with their starting values; nothing here
    ''' checks their ranges.
    ''' </summary>
    Public Property DETECT_MINAREA As Double = 5.0
    Public Property DETECT_THRESH As Double = 1.5
    Public Property ANALYSIS_THRESH As Double = 1.5
    Public Property ConvolutionFilter As Integer = 5
    Public Property FILTER As Boolean = True
    Public Property FILTER_THRESH As Double = 3.0
    Public Property PHOT_APERTURES As Double = 5.0
    Public Property PHOT_AUTOPARAMS As Double() = New Double() {2.5, 3.5}
    Public Property SATUR_LEVEL As Double = 62000
    Public Property MAG_ZEROPOINT As Double = 25.0
    Public Property SEEING_FWHM As Double = 1.2
    Dim Extinction_R_ As Double = 0.128
    Dim Extinction_G_ As Double = 0.202
    Dim Extinction_B_ As Double = 0.294
    ''' <summary>
    ''' WithEvents lets Handles clauses follow the field, so handlers stay attached when readCatalog
    ''' assigns a new DownloadHelper.
    ''' </summary>
    WithEvents downloadCatalog As DownloadHelper
    WithEvents downloadQuery As DownloadHelper

    Public Sub New()
        InitializeComponent()
        ' Forces '.' as the decimal separator on the UI thread for TryParse and ToString calls;
        ' worker threads set their own culture in taskExtract.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        ' VizieR mirrors keyed by a city name; serverCity starts at the first key enumerated.
        servers = New Dictionary(Of String, String)
        servers.Add("Strasbourg", "http://vizier.u-strasbg.fr/viz-bin/asu-tsv/")
        servers.Add("Tokyo", "http://vizier.nao.ac.jp/vizier/viz-bin/asu-tsv/")
        servers.Add("Victoria", "http://vizier.hia.nrc.ca/vizier/viz-bin/asu-tsv/")
        servers.Add("Cambridge", "http://vizier.ast.cam.ac.uk/vizier/viz-bin/asu-tsv/")
        servers.Add("Pune", "http://vizier.iucaa.in/vizier/viz-bin/asu-tsv/")
        servers.Add("Beijing", "http://vizier.china-vo.org/vizier/viz-bin/asu-tsv/")
        servers.Add("Harvard", "http://vizier.cfa.harvard.edu/vizier/viz-bin/asu-tsv/")
        servers.Add("South Africa", "http://viziersaao.chpc.ac.za/vizier/viz-bin/asu-tsv/")
        serverCity = servers.Keys.First()
        solvers = New Dictionary(Of String, String)
        solvers.Add(AstrometryNet, "http://nova.astrometry.net/")
        solvers.Add(AstrometryNetLocalServer, "http://ip:port/")
        solver = AstrometryNet
    End Sub

#Region "Workflow"

    Private Sub collectStars(ByVal wfe As WorkItem)
        Cursor = Cursors.WaitCursor
        timerStart = Now
        ' Parallel.Invoke returns only after all three tasks finish, and each task writes only its
        ' own index of starCollections.
        Parallel.Invoke(Sub() taskExtract(0), Sub() taskExtract(1), Sub() taskExtract(2))
        ' The first invalid entry of sex reports its error, aborts the workflow and restores the
        ' cursor before any channel is checked.
        For Each samp In sex
            If Not samp.valid Then
                wrt("Error scanning " & samp.Filename + vbNewLine & samp.errText)
                wf.abort()
                Cursor = Cursors.Default
                Return
            End If
        Next
        ' Plate solve this file collects only the channel it names.
        Dim channels As Integer() = If(TypeOf wfe.Parms Is collectControl, {CType(wfe.Parms, collectControl).channel}, {0, 1, 2})
        For Each channel As Integer In channels
            Dim filename As String = fileNames(channel)
            ' An empty list aborts the workflow, but the loop still goes on and reports the
            ' remaining channels.
            If starCollections(channel).Count = 0 Then
                ShowDetectedStarsTool.DropDownItems(channel).Enabled = False
                wrt("No objects found in " & Path.GetFileName(filename) & ", process aborted")
                wf.abort()
            Else
                ShowDetectedStarsTool.DropDownItems(channel).Enabled = True
                wrt(starCollections(channel).Count.ToString & " objects in " & Path.GetFileName(filename))
                checklabels(channel).Text = checklabels(channel).Tag

                Dim fInfo As New FileInfo(filename)
                ' Storing the write time makes taskExtract skip this file on later runs until it
                ' is modified.
                fileDates(channel) = fInfo.LastWriteTime
                If Not (starCollections(channel) Is Nothing OrElse fileChanged(channel)) Then
                    checklabels(channel).Text = checklabels(channel).Tag
                End If

            End If
        Next
        Cursor = Cursors.Default
        ' Export needs all three entries of sex, and And evaluates every test.
        ToolExportVTTables.Enabled = (Not sex(0) Is Nothing) And (Not sex(1) Is Nothing) And (Not sex(2) Is Nothing)
        wrt("All files scanned in " & elapsed().ToString("0.000s"))
    End Sub

    Private Sub taskExtract(ByVal channel As Integer)

        ' Culture is per thread, so thread-pool tasks do not inherit the setting made in the
        ' constructor.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Dim filename As String = fileNames(channel)
        ' fileDates starts at the default Date, so an existing file is always scanned on the first
        ' run; an unchanged file keeps its earlier list.
        If File.Exists(filename) AndAlso New FileInfo(fileNames(channel)).LastWriteTime <> fileDates(channel) Then
            Try

                starCollections(channel) = getObjects(filename, channel)
                ' Fluxes from floating-point images are multiplied by 65535, so 0.02 becomes
                ' 1310.7.
                If bitPix(channel) < 0 Then
                    For Each star In starCollections(channel)
                        star.setFlux(star.FLUX_AUTO * 65535)
                    Next
                End If

                If Not wcs Is Nothing Then
                    For Each star In starCollections(channel)
                        ' The channels share wcs and its output properties, so one conversion and
                        ' its read run at a time.
                        SyncLock wcs
                            wcs.XYtoSKY(star.X_IMAGE, star.Y_IMAGE)
                            ' XYtoSKY gives right ascension in hours, and the factor 15 turns it
                            ' into degrees: 2.5 h becomes 37.5°.
                            star.setCoordinates(wcs.RightAscension * 15, wcs.Declination)
                        End SyncLock
                    Next
                End If

            Catch ex As Exception
                ' No stale or partial list stays: the empty one stops the workflow, and the file
                ' date is not stored, so the next run scans it again.
                starCollections(channel) = New List(Of SExtractor.SExtractor.StarExtractor.star)
                MsgBox("Error scanning file " & filename & vbCrLf & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.SystemModal)
            End Try
        End If
    End Sub

    Private Sub solvePlate(ByVal wfe As WorkItem)
        timerStart = Now
        If solver = AstrometryNet Or solver = AstrometryNetLocalServer Then
            Dim solverUrl As String = solvers(solver)
            If cbBlindSolve.Checked Then

                wrt("Blind solve started")

                Dim solvedStars As New List(Of SExtractor.SExtractor.StarExtractor.star)
                ' At least maxSolveStars stars, or 1.5 times the square root of the count: 10000
                ' stars give 150, while 400 stars give max(100, 30) = 100.
                Dim solveFluxCount As Integer = Math.Max(maxSolveStars, CInt(Math.Sqrt(starCollections(0).Count) * 1.5))
                For i As Integer = 0 To Math.Min(starCollections(0).Count, solveFluxCount) - 1
                    solvedStars.Add(starCollections(0)(i))
                Next

                ' While the solve runs, Enter triggers Cancel.
                AcceptButton = btnCancel

                ' Both choices build the same blind request; only the URL taken from solvers
                ' differs.
                If solver = AstrometryNetLocalServer Then
                    astrometry = New WebAstrometry(solvedStars, naxis1, naxis2)
                Else
                    astrometry = New WebAstrometry(solvedStars, naxis1, naxis2)
                End If

                ToolShowStarStrings.Enabled = True
                astrometry.APIKey = APIKey
                Cursor = Cursors.WaitCursor
                btnCancel.Enabled = True

                ' The work item stays asynchronous here, since this method never calls
                ' setAsync(False) on this path.
                astrometry.Solve(solverUrl)


            ElseIf wcs Is Nothing Or cbSolve.Checked Then
                ' The hinted solve runs when no WCS exists or a re-solve is ticked, and it needs
                ' both coordinates.
                If String.IsNullOrEmpty(tbRa.Text) Or String.IsNullOrEmpty(tbDec.Text) Then
                    MsgBox("The RightAscension and Declination must be specified or use blind solving", MsgBoxStyle.Information + MsgBoxStyle.SystemModal)
                    wf.abort()
                Else
                    Dim solvedStars As New List(Of SExtractor.SExtractor.StarExtractor.star)
                    Dim solveFluxCount As Integer = Math.Max(maxSolveStars, CInt(Math.Sqrt(starCollections(0).Count) * 1.5))
                    For i As Integer = 0 To Math.Min(starCollections(0).Count, solveFluxCount) - 1
                        solvedStars.Add(starCollections(0)(i))
                    Next
                    wrt("Solver started with " & solvedStars.Count.ToString & " stars")

                    ' Right ascension is read as hours and declination as degrees, the forms
                    ' WebAstrometry receives.
                    Dim solvedRa As Double = Utilities.HMSToHours(tbRa.Text)
                    Dim solvedDec As Double = Utilities.DMSToDegrees(tbDec.Text)

                    Dim solvedRadius As Double
                    ' Text that does not parse resets the radius to 5.0, and the field keeps the
                    ' value for later runs.
                    If Double.TryParse(tbRadius.Text, solvedRadius) Then
                        radius = solvedRadius
                    Else
                        radius = 5.0
                    End If
                    ToolShowStarStrings.Enabled = True
                    AcceptButton = btnCancel
                    astrometry = New WebAstrometry(solvedStars, solvedRa, solvedDec, radius, naxis1, naxis2)
                    astrometry.APIKey = APIKey
                    Cursor = Cursors.WaitCursor
                    btnCancel.Enabled = True
                    astrometry.Solve(solverUrl)
                End If
            Else
                ' A WCS already exists and no re-solve was asked for, so the step completes at
                ' once.
                wfe.setAsync(False)
            End If


        ElseIf solver = AstrometryNetLocalServer Then

        End If
    End Sub

    ''' <summary>
    ''' Begins reading the Vizier catalog
    ''' </summary>
    Private Sub readCatalog(ByVal wfe As WorkItem)

        ' First check if catalog file exists
        If File.Exists(catalogFilename) Then
            ' With reuse ticked, the file is loaded without asking; if loadCatalog leaves
            ' validCatalog False, execution falls through to a fresh download.
            If cbReUseCatalog.Checked Then
                loadCatalog(catalogName, catalogFilename)
                If validCatalog Then
                    wfe.setAsync(False)
                    Return
                End If
            Else
                ' Ask if catalog should be re-used
                If validCatalog AndAlso
                MsgBox("Catalog " & Path.GetFileNameWithoutExtension(catalogFilename) & " found, re-use?",
                MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.SystemModal) =
                MsgBoxResult.Yes Then
                    ' The question is asked only while validCatalog is still True from earlier, so
                    ' after a failed load the catalog is downloaded without prompting.
                    loadCatalog(catalogName, catalogFilename)
                    If validCatalog Then
                        wfe.setAsync(False)
                        Return
                    End If
                End If
            End If
        End If

        ' The query is centred on the WCS reference point, so nothing can be fetched without one.
        If wcs Is Nothing Then
            MsgBox("The WCS is not ready, solve the image or re-load a saved file [Search]",
            MsgBoxStyle.Information + MsgBoxStyle.SystemModal)
            wf.abort()
            Return
        Else

            timerStart = Now
            downloadCatalog = New DownloadHelper()
            ' A zero radius ends the step without a download, and the workflow is not aborted.
            If catalogRadius = 0 Then
                wrt("Error, the catalog radius has not been set, check WCS file")
                wfe.setAsync(False)
            Else
                wrt("Position " & wcs.CRVAL1.ToString("0.000000") & ", " & wcs.CRVAL2.ToString("0.000000") & ", " & catalogRadius.ToString("0.0000") & " arc min.")
                wrt("Read " & catalogName & " from " & serverURL)

                Dim catalogSearch As String = String.Empty
                If catalogName = SDSS Then
                    ' With the default limits this gives "gmag=7.0..17.0,Q=3".
                    Dim constraint As String = "gmag=" & minMag.ToString("0.0") & ".." & maxMag.ToString("0.0") & ",Q=3"
                    Dim columns As New List(Of String)
                    columns.Add("RAJ2000")
                    columns.Add("DEJ2000")
                    columns.Add("gmag")
                    columns.Add("rmag")
                    columns.Add("cl")
                    catalogSearch = CatalogQueryHelper.QueryVizierURL(serverURL, catalogName, wcs.CRVAL1, wcs.CRVAL2, catalogRadius, columns, constraint, maxCatalogStars)
                ElseIf catalogName = APASS Then
                    Dim constraint As String = "Vmag=" & minMag.ToString("0.0") & ".." & maxMag.ToString("0.0")
                    Dim columns As New List(Of String)
                    columns.Add("RAJ2000")
                    columns.Add("DEJ2000")
                    columns.Add("Bmag")
                    columns.Add("Vmag")
                    columns.Add("g'mag")
                    columns.Add("r'mag")
                    columns.Add("i'mag")
                    columns.Add("nobs")
                    catalogSearch = CatalogQueryHelper.QueryVizierURL(serverURL, catalogName, wcs.CRVAL1, wcs.CRVAL2, catalogRadius, columns, constraint, maxCatalogStars)
                End If
                ' Only SDSS and APASS get a query built above.
                wrt("Catalog " & catalogSearch)
                ' Unlike the reuse and zero-radius paths, the step stays asynchronous after the
                ' download starts.
                downloadCatalog.DownloadString(catalogSearch)
            End If


        End If

    End Sub

#End Region

End Class
