Imports System.Windows.Forms
Imports FITSIO
Imports FluXX
Imports FluXX.WCSTransform

''' <summary>The rules the jobs rest on: the WCS transforms and the workflow's steps, errors and aborts.</summary>
Public Class RulesTests

    ''' <summary>
    ''' Builds a minimal TAN header. The reference pixel 200.5, 150.5 sits at RA 132.825°, Dec
    ''' 11.8°. The diagonal CD matrix gives 20 arcseconds per pixel, and its negative CD1_1 makes RA
    ''' grow towards smaller x. Each card is a name/value pair added with an empty comment.
    ''' </summary>
    Private Shared Function TanHeader() As FITSHeader
        Dim h As New FITSHeader
        For Each card In New Object()() {
            New Object() {"SIMPLE", True}, New Object() {"BITPIX", 8}, New Object() {"NAXIS", 0},
            New Object() {"CTYPE1", "RA---TAN"}, New Object() {"CTYPE2", "DEC--TAN"},
            New Object() {"CRVAL1", 132.825}, New Object() {"CRVAL2", 11.8}, New Object() {"CRPIX1", 200.5}, New Object() {"CRPIX2", 150.5},
            New Object() {"CD1_1", -20 / 3600.0}, New Object() {"CD1_2", 0.0}, New Object() {"CD2_1", 0.0}, New Object() {"CD2_2", 20 / 3600.0},
            New Object() {"IMAGEW", 400}, New Object() {"IMAGEH", 300}}
            h.Add(CStr(card(0)), card(1), "")
        Next
        Return h
    End Function

    <Fact>
    Public Sub WcsMapsPixelsToTheSkyAndBack()
        Dim wcs As New WCS(TanHeader())
        Assert.True(wcs.valid)
        wcs.XYtoSKY(200.5, 150.5)
        ' RightAscension comes back in hours, so it is multiplied by 15 to compare with CRVAL1 in
        ' degrees. At the reference pixel the result must equal CRVAL1 and CRVAL2.
        Assert.Equal(132.825, wcs.RightAscension * 15, 6)
        Assert.Equal(11.8, wcs.Declination, 6)
        ' 90 pixels of 20" to the left (east) and 45 up (north).
        wcs.XYtoSKY(110.5, 195.5)
        Dim ra As Double = wcs.RightAscension, dec As Double = wcs.Declination
        ' 90 pixels × 20" is 0.5° on the tangent plane. At Dec 11.8° that is 0.5 / cos(11.8°) ≈
        ' 0.511° of RA. 45 pixels × 20" adds 0.25° to give Dec 12.05. Only two decimals are
        ' checked because the projection is not exactly linear this far out.
        Assert.Equal(132.825 + 0.5 / Math.Cos(11.8 * Math.PI / 180), ra * 15, 2)
        Assert.Equal(12.05, dec, 2)
        ' The RA is fed back in hours as returned, and the pixel must come back to six decimals,
        ' so SKYtoXY undoes XYtoSKY.
        wcs.SKYtoXY(ra, dec)
        Assert.Equal(110.5, wcs.X, 6)
        Assert.Equal(195.5, wcs.Y, 6)
        ' Scales(0) is 20, the size of CD1_1 expressed in arcseconds.
        Assert.Equal(20.0, wcs.Scales(0), 6)
    End Sub

    <Fact>
    Public Sub WcsWithoutAProjectionRefusesToTransform()
        ' With only SIMPLE there are no CTYPE, CRVAL or CD cards, so valid stays False and a
        ' transform throws instead of giving a position.
        Dim h As New FITSHeader
        h.Add("SIMPLE", True, "")
        Dim wcs As New WCS(h)
        Assert.False(wcs.valid)
        Assert.ThrowsAny(Of Exception)(Sub() wcs.XYtoSKY(1, 1))
    End Sub

    <Fact>
    Public Sub AWorkflowStopsAtAnErrorWaitsForAnAsyncStepAndAborts()
        ' The log records step calls and event handlers in order, so each assertion checks both
        ' which steps ran and which event ended the run.
        Dim log As New List(Of String)
        Dim wf As New Workflow
        AddHandler wf.errorExit, Sub(w, i) log.Add("error " & i.Name)
        AddHandler wf.terminated, Sub(w, i) log.Add("done")
        AddHandler wf.aborted, Sub(w, i) log.Add("aborted")
        wf.append(New WorkItem("a", Sub(i) log.Add("a"), False))
        ' A nonzero ErrorCode set by a step stops the run: errorExit gets that item, and neither c
        ' nor terminated follow.
        wf.append(New WorkItem("b", Sub(i) i.ErrorCode = 1, False))
        wf.append(New WorkItem("c", Sub(i) log.Add("c"), False))
        wf.exec()
        Assert.Equal({"a", "error b"}, log)

        log.Clear()
        wf = New Workflow
        AddHandler wf.terminated, Sub(w, i) log.Add("done")
        AddHandler wf.aborted, Sub(w, i) log.Add("aborted")
        ' The True flag makes solve asynchronous: exec runs it and returns without starting read.
        wf.append(New WorkItem("solve", Sub(i) log.Add("solve"), True))
        wf.append(New WorkItem("read", Sub(i) log.Add("read"), False))
        wf.exec()
        Assert.Equal({"solve"}, log)
        ' The flow must be waiting on the asynchronous step, shown either by scheduled or by the
        ' current item's onSchedule flag.
        Assert.True(wf.scheduled(Sub(i) log.Add("solve")) OrElse wf.current.onSchedule)
        ' A second exec resumes with read and then raises terminated. WaitFor pumps the message
        ' loop for up to 5 seconds until done is logged.
        wf.exec()
        Assert.True(StandIn.WaitFor(Function() log.Contains("done"), 5))
        Assert.Equal({"solve", "read", "done"}, log)

        log.Clear()
        ' The same Workflow is reused after terminating, so these appended items form a new run.
        wf.append(New WorkItem("solve", Sub(i) log.Add("solve"), True))
        wf.append(New WorkItem("read", Sub(i) log.Add("read"), False))
        wf.exec()
        ' Aborting while solve is pending raises aborted, read never runs, and the queue is left
        ' empty.
        wf.abort()
        Assert.Equal({"solve", "aborted"}, log)
        Assert.False(wf.hasItems)
    End Sub

End Class
