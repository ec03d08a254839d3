Imports SExtractor.SExtractor

Public Class StarExtractorTests

    ''' <summary>
    ''' Each row is x, y (0-based) and total flux, as WriteFrame takes them. The fourth star at x =
    ''' 1 touches the left edge of the 200×160 frame.
    ''' </summary>
    Private Shared ReadOnly stars As Double()() = {
        New Double() {40.0, 30.0, 60000}, New Double() {100.3, 70.6, 30000}, New Double() {150.0, 120.0, 15000},
        New Double() {1.0, 100.0, 60000}}

    <Fact>
    Public Sub GetObjectsFindsEachStarBrightestFirstAndGetStarsDropsTheFlagged()
        Dim file As String = WriteFrame("stars 1.fit", 200, 160, stars)
        Dim sx As New StarExtractor("fluxxtest")
        ' getObjects keeps every detection, the edge star included. Index starts at 0 and
        ' FLUX_AUTO falls down the list.
        Dim objects = sx.getObjects(file)
        Assert.True(sx.valid, sx.errText)
        Assert.Equal(4, objects.Count)
        Assert.Equal(0, objects(0).Index)
        Assert.True(objects(0).FLUX_AUTO >= objects(1).FLUX_AUTO)
        For Each s In stars.Take(3)
            ' Each of the three inner stars must be found within 0.3 pixel of its synthetic
            ' centre.
            Assert.Contains(objects, Function(o) Math.Abs(o.X_IMAGE - s(0)) < 0.3 AndAlso Math.Abs(o.Y_IMAGE - s(1)) < 0.3)
        Next
        ' The star on the left edge is flagged as truncated.
        Dim clean = sx.getStars(file)
        Assert.Equal(3, clean.Count)
        Assert.DoesNotContain(clean, Function(o) o.X_IMAGE < 5)
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeReadLeavesItInvalidWithTheExtractorsError()
        Dim file As String = Path.Combine(Path.GetTempPath(), "not a frame.fit")
        ' Plain text is no FITS frame, so the extraction fails. getObjects then gives an empty
        ' list, valid is False and errText is set.
        IO.File.WriteAllText(file, "no FITS here")
        Dim sx As New StarExtractor("fluxxtest")
        Assert.Empty(sx.getObjects(file))
        Assert.False(sx.valid)
        Assert.False(String.IsNullOrEmpty(sx.errText))
    End Sub

    <Fact>
    Public Sub AChangedSettingReachesTheConfigurationFile()
        Dim sx As New StarExtractor("fluxxtest")
        ' The setting lands in fluxxtest.sex in the temp directory, the file named like the
        ' constructor argument.
        sx.DETECT_THRESH = 7.5
        ' A comma culture writes the same file.
        UnderCulture("de-DE", Sub() sx.getObjects(WriteFrame("stars 1.fit", 200, 160, stars)))
        Assert.Contains("DETECT_THRESH   7.5", IO.File.ReadAllText(Path.Combine(Path.GetTempPath(), "fluxxtest.sex")))
    End Sub

End Class
