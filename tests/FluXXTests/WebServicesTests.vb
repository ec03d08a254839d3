Imports FITSIO
Imports FluXX

<Collection("stand-in")>
Public Class WebServicesTests

    ''' <summary>
    ''' Installs a Windows Forms synchronization context on the test thread before the solver is
    ''' created. WaitFor below pumps this thread's message loop while the answer is awaited.
    ''' </summary>
    Private Shared Function Solve(file As String, key As String) As WebAstrometry
        Threading.SynchronizationContext.SetSynchronizationContext(New Windows.Forms.WindowsFormsSynchronizationContext)
        Dim astrometry As New WebAstrometry(file)
        Dim finished As Boolean = False
        ' Either event ends the wait, so a failed solve also returns, and callers check solved
        ' themselves.
        AddHandler astrometry.AstrometrySolved, Sub(s) finished = True
        AddHandler astrometry.AstrometryFailed, Sub(s) finished = True
        astrometry.APIKey = key
        Assert.True(astrometry.Solve("http://nova.astrometry.net/"))
        ' A second solve waits until the first has ended.
        WithDialog(Of Windows.Forms.Form)(Sub() Assert.False(astrometry.Solve("http://nova.astrometry.net/")),
                                          Sub(m) Assert.Equal("Solver is busy", MessageText(m)))
        ' Allows up to 180 seconds for the whole upload and solve.
        Assert.True(StandIn.WaitFor(Function() finished, 180), "no answer from the solver")
        Return astrometry
    End Function

    <Fact>
    Public Sub SolvesAFrameWithItsCentreAndBlind()
        ' Only the red frame (index 0) of each set is solved. The centred frame carries OBJCTRA 08
        ' 51 18 (× 15 = 132.825°) and OBJCTDEC +11 48 00 (11.8°), the field centre. The blind
        ' frame carries no position.
        Dim centred As String = WriteRGB("centred", {1, 1, 1}, New Dictionary(Of String, Object) From {
            {"OBJCTRA", "08 51 18.000"}, {"OBJCTDEC", "+11 48 00.00"}})(0)
        For Each file In {centred, WriteRGB("blind", {1, 1, 1})(0)}
            Dim astrometry = Solve(file, "test-key")
            Assert.True(astrometry.solved, astrometry.fatalErrorResponse & astrometry.Trace.ToString)
            ' The file is sent without its size, so the list's extent stands for the frame: a few pixels off centre.
            Assert.InRange(astrometry.RightAscension * 15, CentreRa - 0.1, CentreRa + 0.1)
            Assert.InRange(astrometry.Declination, CentreDec - 0.1, CentreDec + 0.1)
            ' The returned WCS file is read as a FITS header and turned into a transform. Its
            ' scale must lie within 2% of the frame's 20" per pixel.
            Dim h As New FITSHeader(astrometry.WCS)
            h.read()
            Dim wcs As New WCSTransform.WCS(h)
            Assert.InRange(wcs.Scales(0), Scale * 0.98, Scale * 1.02)
        Next
    End Sub

    <Fact>
    Public Sub AnEmptyKeyFailsAtLogin()
        ' With an empty key, Solve still returns once AstrometryFailed fires, and loginResponse
        ' explains why.
        Dim astrometry = Solve(WriteRGB("nokey", {1, 1, 1})(0), "")
        Assert.False(astrometry.solved)
        Assert.Equal("Astrometry API key empty, login failed", astrometry.loginResponse)
    End Sub

    <Fact>
    Public Sub TheCatalogQueryReturnsOnlyRowsInsideTheConeAndConstraints()
        ' The radius of 60 is in arcminutes, since the rows are checked below to lie within 1°.
        ' The constraint keeps gmag between 7 and 17 and Q at 3, with at most 1000 rows.
        Dim url As String = CatalogQueryHelper.QueryVizierURL("http://vizier.u-strasbg.fr/viz-bin/asu-tsv/", "SDSS-DR9", CentreRa, CentreDec, 60,
            New List(Of String) From {"RAJ2000", "DEJ2000", "gmag", "rmag", "cl"}, "gmag=7.0..17.0,Q=3", 1000)
        Dim result As String = Nothing
        Using download As New DownloadHelper
            AddHandler download.DownloadStringCompleted, Sub(s, r) result = r
            download.DownloadString(url)
            ' DownloadStringCompleted fills result. WaitFor pumps messages for up to 20 seconds
            ' until it arrives.
            Assert.True(StandIn.WaitFor(Function() result IsNot Nothing, 20))
        End Using
        Dim table As DataTable = CatalogConverter.catalogStringToDatatable(result, "M 67")
        ' The cone radius travels with the table as the Radius extended property.
        Assert.Equal(60.0, CDbl(table.ExtendedProperties("Radius")))
        ' A column line it cannot read fails the conversion instead of giving a shorter table.
        Assert.ThrowsAny(Of Exception)(Function() CatalogConverter.catalogStringToDatatable("#Column" & vbTab & "gmag" & vbLf & result, "M 67"))
        Assert.InRange(table.Rows.Count, 10, 66)
        For Each row As DataRow In table.Rows
            ' The RA difference is multiplied by cos(Dec) to give a true angular separation, which
            ' must stay within the 1° cone.
            Dim dra As Double = (CDbl(row("RAJ2000")) - CentreRa) * Math.Cos(CentreDec * Math.PI / 180)
            Assert.True(Math.Sqrt(dra ^ 2 + (CDbl(row("DEJ2000")) - CentreDec) ^ 2) <= 1.0)
            Assert.InRange(CDbl(row("gmag")), 7.0, 17.0)
            Assert.NotEqual(132.9, CDbl(row("RAJ2000")))
        Next
    End Sub

    <Fact>
    Public Sub SearchFillsRaAndDecOrShowsTheServicesInfo()
        ' Search resolves the typed name, fills RA and Dec in the default HoursToHMS and
        ' DegreesToDMS formats, and replaces the name with the resolved form: ngc2682 becomes NGC
        ' 2682.
        Using f = ShowMain()
            f.tbObject.Text = "ngc2682"
            f.btnSearch.PerformClick()
            Assert.True(StandIn.WaitFor(Function() f.tbRa.Text <> "", 20))
            Assert.Equal(Utilities.HoursToHMS(CentreRa / 15), f.tbRa.Text)
            Assert.Equal(Utilities.DegreesToDMS(CentreDec), f.tbDec.Text)
            Assert.Equal("NGC 2682", f.tbObject.Text)
            ' An unknown name leaves tbRa alone and puts the service's Nothing found message in
            ' rtb.
            f.tbObject.Text = "no such object"
            f.btnSearch.PerformClick()
            Assert.True(StandIn.WaitFor(Function() f.rtb.Text.Contains("Nothing found"), 20))
        End Using
    End Sub

End Class
