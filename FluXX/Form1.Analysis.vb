' Performs the photometric color calibration for three channel frames. joinData pairs red, green
' and blue detections by pixel position and merges each triplet with catalog photometry. It fills
' solutionStars, the results grid and the per-channel magnitude offsets. analyseData then fits
' image flux ratios against catalog flux ratios to get the G and B color ratios relative to R, and
' finds the faintest star per channel. displayData normalizes and optionally extinction-corrects
' those ratios, reports limiting magnitudes and stores the run in the recent solutions table. The
' three steps must run in that order because each reads the shared fields the previous one filled,
' and any step can stop the workflow through wf.abort.
Imports System.IO
Imports FITSIO
Imports ImageData
Imports SExtractor
Imports SExtractor.SExtractor
Imports SExtractor.SExtractor.StarExtractor
Imports ViewBox
Imports NetServ.Net.Json
Imports System.Math
Imports Regression
Imports System.Data.OleDb

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    Private Sub joinData(ByVal wfe As WorkItem)

        ' Without a loaded catalog no join is possible, so the workflow is aborted before any
        ' state is touched.
        If Not validCatalog Then
            wrt("The catalog is not avaialble")
            wf.abort()
            Exit Sub
        End If
        ' The filter is cleared first so the loop visits every record. Every Used flag is reset so
        ' the "Used = False" filter below starts from the full catalog on each run.
        catalog.RecordIndex = 0
        catalog.RowFilter = ""
        While Not catalog.EOT
            catalog.Used = False
            catalog.moveToNext()
        End While
        solutionStars.Clear()
        ' The grid is detached before the old table is disposed, so it never binds to a disposed
        ' table.
        dgv.DataSource = Nothing
        If Not resultTable Is Nothing Then
            resultTable.Dispose()
            resultTable = Nothing
        End If
        resultTable = New DataTable("Results")
        With resultTable
            .Columns.Add("Index", GetType(Integer))
            .Columns.Add("X", GetType(Double))
            .Columns.Add("Y", GetType(Double))
            .Columns.Add("Ra", GetType(Double))
            .Columns.Add("Dec", GetType(Double))
            With .Columns
                .Add(channels.R.ToString, GetType(Double))
                .Add(channels.G.ToString, GetType(Double))
                .Add(channels.B.ToString, GetType(Double))
            End With
            .Columns.Add("Rflux", GetType(Double))
            .Columns.Add("Gflux", GetType(Double))
            .Columns.Add("Bflux", GetType(Double))
            ' Index numbers rows 1, 2, 3… in insertion order; it is never set explicitly when rows
            ' are added.
            .Columns("Index").AutoIncrement = True
            .Columns("Index").AutoIncrementStep = 1
            .Columns("Index").AutoIncrementSeed = 1
        End With

        ' Magnitude limits are formatted with InvariantCulture so the DataView expression always
        ' uses '.' as decimal separator; e.g. maxMag 14.5 and minMag 10 give "gmag <= 14.5 And
        ' gmag >= 10".
        Dim query As String = "Used = False"
        If catalogName = SDSS Then
            query += " AND (gmag <= " + maxMag.ToString(Globalization.CultureInfo.InvariantCulture) + " And gmag >= " + minMag.ToString(Globalization.CultureInfo.InvariantCulture) + ")"
            If cbSDSSStarsOnly.Checked Then
                query += " And (cl = 6 OR cl = 3)"
            End If
        ElseIf catalogName = APASS Then
            query += " AND  (Vmag <= " + maxMag.ToString(Globalization.CultureInfo.InvariantCulture) + " And Vmag >= " + minMag.ToString(Globalization.CultureInfo.InvariantCulture) + ") And nobs>=" + nobs.ToString

        End If
        catalog.RowFilter = query
        ' An empty selection leaves nothing to match, so the workflow is aborted here.
        If catalog.ViewCount = 0 Then
            wrt("The catalog selection didn't return any records, check constraints")
            wf.abort()
            Exit Sub
        End If
        wrt(catalog.ViewCount.ToString + " Catalog records selected from " + catalog.TableCount.ToString + " total")
        '
        ' by selecting only star within the min. flux, the rest of the data cannot by used in the solution
        '
        Dim RedStars As New List(Of star)
        Dim GreenStars As New List(Of star)
        Dim BlueStars As New List(Of star)
        ' starCollections 0, 1 and 2 are treated as R, G and B. Only stars with FLUX_AUTO at or
        ' above minFlux and no extraction FLAGS take part in the join.
        For Each s As star In starCollections(0)
            If s.FLUX_AUTO < minFlux Or s.FLAGS > 0 Then Continue For
            RedStars.Add(s)
        Next
        For Each s As star In starCollections(1)
            If s.FLUX_AUTO < minFlux Or s.FLAGS > 0 Then Continue For
            GreenStars.Add(s)
        Next
        For Each s As star In starCollections(2)
            If s.FLUX_AUTO < minFlux Or s.FLAGS > 0 Then Continue For
            BlueStars.Add(s)
        Next
        wrt("R:" + RedStars.Count.ToString.PadLeft(6) + " stars fit to min. flux")
        wrt("G:" + GreenStars.Count.ToString.PadLeft(6) + " stars fit to min. flux")
        wrt("B:" + BlueStars.Count.ToString.PadLeft(6) + " stars fit to min. flux")
        ' Write the good stars to an output file for furhter analysis if requested
        Dim GoodStars As StreamWriter = Nothing
        Dim BadStars As StreamWriter = Nothing
        ' Trace output is tab separated; both writers exist only when Trace is set, which is why
        ' every Close is guarded by the same test.
        If Trace Then
            GoodStars = New StreamWriter(workingDirectory + "TRACE_GoodStars.csv", False)
            GoodStars.WriteLine("Bflux" + vbTab + "Bmag" + vbTab + "Gflux" + vbTab + "Gmag" + vbTab + "Rflux" + vbTab + "Rmag" + vbTab + "catRflux" + vbTab + "catGflux" + vbTab + "catBflux" + vbTab + "ra" + vbTab + "dec" + vbTab + "X" + vbTab + "Y")
            BadStars = New StreamWriter(workingDirectory + "TRACE_BadStars.csv", False)
            BadStars.WriteLine("ra" + vbTab + "dec" + vbTab + "X" + vbTab + "Y")
        End If
        ' The counts are taken now because the green and blue lists shrink during matching, and
        ' the percentage report needs the original sizes.
        Dim rMinFlux As Integer = RedStars.Count
        Dim gMinFlux As Integer = GreenStars.Count
        Dim bMinFlux As Integer = BlueStars.Count
        '       store the magnitude offsets to calculate the average from
        ' Join the frames
        Dim RgMagOffset As New List(Of Double)
        Dim RbMagOffset As New List(Of Double)
        Dim BgMagOffset As New List(Of Double)
        ' count the location fits per instrumental filter
        Dim locationFit1 As Integer = 0
        Dim locationFit2 As Integer = 0
        ' set the search radius at 1 plate scale. The GSC 1.2 catalog has an uncertaintly of 0.7"
        Dim searchRadius As Integer = Min(wcs.Scales(0), wcs.Scales(1))
        ' check the contributing CCD frames contain the catalog star 
        For index As Integer = 0 To RedStars.Count - 1
            Dim s As New fStar
            s.x = RedStars(index).X_IMAGE
            s.y = RedStars(index).Y_IMAGE
            ' xStar keeps the source detections in channel order 0 = R, 1 = G, 2 = B.
            s.xStar(0) = RedStars(index)
            If Not usableFrame.Contains(Round(s.x), Round(s.y)) Then Continue For
            s.Rflux = RedStars(index).FLUX_AUTO
            Dim apertureRadius As Double = RedStars(index).FLUX_RADIUS
            Dim indexGreenStar As Integer = indexOfMinXYDist(s, GreenStars)

            If indexGreenStar > -1 Then
                ' locationFit1 counts red–green matches, and locationFit2 counts matches that also
                ' found blue. locationFit2 can only grow inside the green branch, so it never
                ' exceeds locationFit1.
                locationFit1 += 1
                s.Gflux = GreenStars(indexGreenStar).FLUX_AUTO
                s.xStar(1) = GreenStars(indexGreenStar)
                Dim indexBlueStar As Integer = indexOfMinXYDist(s, BlueStars)
                If indexBlueStar > -1 Then
                    locationFit2 += 1
                    s.Bflux = BlueStars(indexBlueStar).FLUX_AUTO
                    s.xStar(2) = BlueStars(indexBlueStar)
                    s.fluxRadius = RedStars(index).FLUX_RADIUS
                    s.joined = True
                    mergeWithCatalog(s)
                    ' Only stars that mergeWithCatalog marks with catalogApplied enter the
                    ' solution, the offset lists and the result table. The others are only traced.
                    If s.catalogApplied Then
                        solutionStars.Add(s)
                        ' Each offset is catalog magnitude minus instrumental MAG_AUTO. The three
                        ' lists feed magnitudeOffsets 0, 1 and 2 after the loop.
                        RgMagOffset.Add(s.Rmag - RedStars(index).MAG_AUTO)
                        RbMagOffset.Add(s.Gmag - GreenStars(indexGreenStar).MAG_AUTO)
                        BgMagOffset.Add(s.Bmag - BlueStars(indexBlueStar).MAG_AUTO)
                        With resultTable
                            Dim row As DataRow = .NewRow()
                            With s
                                row("X") = .x
                                row("Y") = .y
                                row("Ra") = .ra
                                row("Dec") = .dec
                                row(channels.R.ToString) = .Rmag
                                row(channels.G.ToString) = .Gmag
                                row(channels.B.ToString) = .Bmag
                                row("Rflux") = .Rflux
                                row("Gflux") = .Gflux
                                row("Bflux") = .Bflux

                            End With
                            .Rows.Add(row)
                        End With

                        If Trace Then

                            GoodStars.WriteLine(s.Bflux.ToString + vbTab + s.Bmag.ToString + vbTab + s.Gflux.ToString + vbTab + s.Gmag.ToString + vbTab + s.Rflux.ToString + vbTab + s.Rmag.ToString + vbTab + s.catRflux.ToString + vbTab + s.catGflux.ToString + vbTab + s.catBflux.ToString + vbTab + s.ra.ToString + vbTab + s.dec.ToString + vbTab + s.x.ToString + vbTab + s.y.ToString)

                        End If
                    Else
                        If Trace Then
                            BadStars.WriteLine(s.ra.ToString + vbTab + s.dec.ToString + vbTab + s.x.ToString + vbTab + s.y.ToString)

                        End If
                    End If
                    ' remove the matched stars as they are used
                    GreenStars.RemoveAt(indexGreenStar)
                    BlueStars.RemoveAt(indexBlueStar)
                End If
            End If

        Next
        With dgv
            ' The grid columns are built only on the first run. With AutoGenerateColumns off, the
            ' magnitude columns are bound through DataPropertyName to the columns named after the
            ' channel values.
            If .ColumnCount = 0 Then
                .AutoGenerateColumns = False
                .Columns.Add("Index", "Index")
                .Columns.Add("X", "X")
                .Columns.Add("Y", "Y")
                .Columns.Add("Ra", "RightAscension")
                .Columns.Add("Dec", "Declination")
                .Columns.Add("Rmag", "Rmag")
                .Columns.Add("Gmag", "Gmag")
                .Columns.Add("Bmag", "Bmag")
                .Columns.Add("Rflux", "Rflux")
                .Columns.Add("Gflux", "Gflux")
                .Columns.Add("Bflux", "Bflux")
                .Columns("Index").DataPropertyName = "Index"
                .Columns("X").DataPropertyName = "X"
                .Columns("Y").DataPropertyName = "Y"
                .Columns("Ra").DataPropertyName = "Ra"
                .Columns("Dec").DataPropertyName = "Dec"
                .Columns("Rmag").DataPropertyName = channels.R.ToString
                .Columns("Gmag").DataPropertyName = channels.G.ToString
                .Columns("Bmag").DataPropertyName = channels.B.ToString
                .Columns("Rflux").DataPropertyName = "Rflux"
                .Columns("Gflux").DataPropertyName = "Gflux"
                .Columns("Bflux").DataPropertyName = "Bflux"
                .Columns("X").DefaultCellStyle.Format = "0.0000"
                .Columns("Y").DefaultCellStyle.Format = "0.0000"
                .Columns("Rmag").DefaultCellStyle.Format = "0.0000"
                .Columns("Gmag").DefaultCellStyle.Format = "0.0000"
                .Columns("Bmag").DefaultCellStyle.Format = "0.0000"
                .Columns("Rflux").DefaultCellStyle.Format = "0.00"
                .Columns("Gflux").DefaultCellStyle.Format = "0.00"
                .Columns("Bflux").DefaultCellStyle.Format = "0.00"

            End If
        End With
        ' Binding through a new DataView lets the grid sort and filter without changing
        ' resultTable itself.
        dgv.DataSource = New DataView(resultTable)
        ' Fewer than three solution stars only flags the work item with ErrorCode 1. Execution
        ' continues, and only zero stars stops the run below.
        If solutionStars.Count < 3 Then
            wfe.ErrorCode = 1
            wfe.ErrorMessage = "No star positions found, are all frames registered?"
        Else
            Dim minGoodPositions As Integer = {locationFit1, locationFit2}.Min
            ' The smaller location count is compared with the smallest filtered channel count;
            ' e.g. 80 full matches against R 250, G 200 and B 220 stars gives 80 / 200 * 100 =
            ' 40%. Reaching this branch means at least three triplets matched, so none of the
            ' counts is zero.
            Dim fitPercentage As Double = minGoodPositions / {rMinFlux, gMinFlux, bMinFlux}.Min * 100
            wrt("Star location matches " + minGoodPositions.ToString("0").PadLeft(5) + " = " + fitPercentage.ToString("0.00").PadLeft(5) + "% of minimum flux matches")
            If {locationFit1, locationFit2}.Min > 0 Then
                ' The share of position matches that also matched the catalog is reported here;
                ' e.g. 15 solution stars out of 100 location matches gives 15%. Under 20% with
                ' fewer than 100 stars, the WCS warning is printed.
                Dim positionMatch As Double = solutionStars.Count / {locationFit1, locationFit2}.Min * 100
                wrt("Star position matches " + solutionStars.Count.ToString("0").PadLeft(5) + " = " + positionMatch.ToString("0.00").PadLeft(5) + "% of location matches")
                If positionMatch < 20 And solutionStars.Count < 100 Then
                    wrt("*** The WCS seems to be off center ***")
                End If
            End If
        End If

        ' is the linear fit possible
        If solutionStars.Count = 0 Then
            ' With no stars no average exists, so the run is aborted and the trace files are
            ' closed before leaving.
            MsgBox("No stars detected, solution aborted")
            wf.abort()
            If Trace Then
                GoodStars.Close()
                BadStars.Close()
            End If
            Exit Sub
        End If

        ' Each channel offset is a clipped mean from getOffsetAverage, which also writes that
        ' channel's scatter into magnitudeErrors through its ByRef argument. The lists are
        ' non-empty here because solutionStars has at least one star.
        magnitudeOffsets(0) = getOffsetAverage(RgMagOffset, magnitudeErrors(0))
        magnitudeOffsets(1) = getOffsetAverage(RbMagOffset, magnitudeErrors(1))
        magnitudeOffsets(2) = getOffsetAverage(BgMagOffset, magnitudeErrors(2))

        If Trace Then
            GoodStars.Close()
            BadStars.Close()
        End If

    End Sub

    ''' <summary>
    ''' Scans coll in order and returns the first star whose pixel distance to s lies within that
    ''' star's own FLUX_RADIUS; it is not necessarily the nearest one. The squared distance is
    ''' stored in s.dist, and -1 means no star qualified. The separate x and y tests reject most
    ''' candidates before the squared distance is computed.
    ''' </summary>
    Private Function indexOfMinXYDist(ByVal s As fStar, ByVal coll As List(Of star)) As Integer
        indexOfMinXYDist = -1
        For index As Integer = 0 To coll.Count - 1
            Dim rStar As star = coll(index)
            Dim xDist As Double = Abs(s.x - rStar.X_IMAGE)
            If xDist > rStar.FLUX_RADIUS Then Continue For
            Dim yDist As Double = Abs(s.y - rStar.Y_IMAGE)
            If yDist > rStar.FLUX_RADIUS Then Continue For
            ' we now have a LP candidate
            Dim rr As Double = xDist ^ 2 + yDist ^ 2
            If rr <= rStar.FLUX_RADIUS ^ 2 Then
                indexOfMinXYDist = index
                s.dist = rr
                Exit For

            End If
        Next
    End Function

    Private Sub analyseData(ByVal wfe As WorkItem)
        ' calculate the flux quotes
        For Each s As fStar In solutionStars
            Dim RGimg As Double = s.Rflux / s.Gflux
            Dim RGcat As Double = s.catRflux / s.catGflux
            s.quotesImg(0) = RGimg
            s.quotesCat(0) = RGcat
            s.quotesAccept(0) = True
            Dim RBimg As Double = s.Rflux / s.Bflux
            Dim RBcat As Double = s.catRflux / s.catBflux
            s.quotesImg(1) = RBimg
            s.quotesCat(1) = RBcat
            s.quotesAccept(1) = True
        Next
        Dim b As Double
        Dim c As Double
        Dim RG_StandardDev As Double
        Dim iterations As Integer
        Dim regError As Double
        Dim count As Integer
        ' regress fits catalog ratio = b + c * image ratio with outlier rejection and returns the
        ' coefficients and statistics through its ByRef arguments.
        regress(0, solutionStars, b, c, iterations, RG_StandardDev, regError, count)
        ' Solving 1 = b + c * x gives the image ratio at which the catalog ratio is 1; e.g. b =
        ' 0.1 and c = 0.6 give (1 − 0.1) / 0.6 = 1.5.
        colorRatios(1) = (1 - b) / c
        ' Only points still accepted after the last rejection pass are handed to
        ' regressionAnalysis together with the final fit values.
        Dim accPositions As New List(Of Double())
        ' collect the out of error band
        For starIndex As Integer = 0 To solutionStars.Count - 1
            If solutionStars(starIndex).quotesAccept(0) Then
                accPositions.Add(New Double() {solutionStars(starIndex).quotesImg(0), solutionStars(starIndex).quotesCat(0)})
            End If
        Next
        r2gRegressAnylysis = New regressionAnalysis(b, c, accPositions, iterations, regError, RG_StandardDev)
        wrt("R:G iterations " + iterations.ToString.PadLeft(2) + ", err = " + regError.ToString("0.0000") + ", " + count.ToString + " stars")

        ' The same output variables are reused for the R:B fit, so r2gRegressAnylysis must be
        ' built before this call overwrites them.
        regress(1, solutionStars, b, c, iterations, RG_StandardDev, regError, count)
        colorRatios(2) = (1 - b) / c
        Dim accBPositions As New List(Of Double())
        ' collect the out of error band
        For starIndex As Integer = 0 To solutionStars.Count - 1
            If solutionStars(starIndex).quotesAccept(1) Then
                accBPositions.Add(New Double() {solutionStars(starIndex).quotesImg(1), solutionStars(starIndex).quotesCat(1)})
            End If
        Next
        r2bRegressAnylysis = New regressionAnalysis(b, c, accBPositions, iterations, regError, RG_StandardDev)
        wrt("R:B iterations " + iterations.ToString.PadLeft(2) + ", err = " + regError.ToString("0.0000") + ", " + count.ToString + " stars")


        ' Test for a valid solution
        If colorRatios(1) = 0 Or colorRatios(2) = 0 Then
            wrt("There is no solution, check the frames")
            wf.abort()
            Exit Sub
        End If
        If Double.IsInfinity(colorRatios(1)) Or Double.IsInfinity(colorRatios(2)) Then
            wrt("There is no solution, check the frames")
            wf.abort()
            Exit Sub
        End If
        If Double.IsNaN(colorRatios(1)) Or Double.IsNaN(colorRatios(2)) Then
            wrt("There is no solution, check the frames")
            wf.abort()
            Exit Sub
        End If
        ' get the lowest mag in the used range
        ReDim limitingStars(2)
        limitingStars(0) = getLimit(starCollections(0).ToArray)
        limitingStars(1) = getLimit(starCollections(1).ToArray)
        limitingStars(2) = getLimit(starCollections(2).ToArray)


    End Sub

    ''' <summary>
    ''' Iterative least-squares fit with 1-sigma clipping on quotes index `index`. Each pass fits
    ''' the accepted points, takes the RMS residual as stdDev and rejects points whose residual
    ''' exceeds it. The loop ends when a pass rejects nothing, when c changes by at most 1% relative
    ''' to the previous pass, when fewer than 10 points went into the pass, or at the ninth fit.
    ''' </summary>
    Private Sub regress(ByVal index As Integer, ByRef sColl As List(Of fStar), ByRef b As Double, ByRef c As Double, ByRef iter As Integer, ByRef stdDev As Double, ByRef regError As Double, ByRef count As Integer)

        ' initialize values
        b = 0
        c = 0
        regError = 0
        iter = 1
        ' p holds the previous slope and starts at 1; e.g. a first slope of 0.95 gives regError
        ' 0.05, so another pass runs with p = 0.95.
        Dim p As Double = 1
        Do
            Dim dataX As New List(Of Double)
            Dim dataY As New List(Of Double)
            For xs As Integer = 0 To sColl.Count - 1
                If sColl(xs).quotesAccept(index) Then
                    dataX.Add(sColl(xs).quotesImg(index))
                    dataY.Add(sColl(xs).quotesCat(index))
                End If
            Next
            Dim x_Values() As Double = dataX.ToArray
            Dim y_values() As Double = dataY.ToArray
            ' number of stars contributing to the regression
            count = x_Values.Count
            Regression.Regression.LinearRegression(x_Values, y_values, b, c)
            Dim d As Double = 0
            For i As Integer = 0 To x_Values.Count - 1
                d += (y_values(i) - (b + c * x_Values(i))) ^ 2
            Next
            ' This is the population RMS of the residuals, dividing by N rather than N − 1.
            stdDev = Sqrt(d / x_Values.Count)
            ' remove the outliers
            Dim accepted As Integer = 0
            For xs As Integer = 0 To sColl.Count - 1
                If sColl(xs).quotesAccept(index) Then
                    ' A point exactly one stdDev from the line is kept; rejected points stay
                    ' rejected for every later pass.
                    If Abs(sColl(xs).quotesCat(index) - (b + c * sColl(xs).quotesImg(index))) > stdDev Then
                        sColl(xs).quotesAccept(index) = False
                    Else
                        accepted += 1
                    End If
                End If
            Next
            'the iteration is complete when no stars are rejected
            If accepted = count Then
                ' the iteration is complete when no stars are rejected
                Exit Do
            Else
                regError = Abs(c - p) / p
                If regError <= 0.01 Then Exit Do
                p = c
                ' Are there stars left in the regression
                If count < 10 Then Exit Do
            End If
            ' iter starts at 1 and the loop stops when it reaches 10, so at most nine fits run.
            iter += 1
            If iter = 10 Then Exit Do
        Loop


    End Sub
    ''' <summary>
    ''' True when value lies in the closed interval [mean − sigma, mean + sigma]; the bounds
    ''' themselves count as in range.
    ''' </summary>
    Private Function inRange(ByVal value As Double, ByVal mean As Double, ByVal sigma As Double)
        If value < mean - sigma Then
            Return False
        ElseIf value > mean + sigma Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Scales each red flux by 10^(0.4 * (rmag − xmag)) and divides by the other channel's flux;
    ''' e.g. rmag − xmag = 1 multiplies rflux by about 2.512. All four arrays are indexed by rflux's
    ''' length, so they must be at least that long.
    ''' </summary>
    Private Function relationsToRed(ByVal rflux() As Double, ByVal rmag() As Double, ByVal xflux() As Double, ByVal xmag() As Double) As Double()
        ' reduce the input arrays to that of the red flux
        ' flux needs to be corrected for aperture differences
        Dim fluxRatios(0 To rflux.Length - 1) As Double
        For i = 0 To rflux.Length - 1
            ' correct for aperture radius
            Dim fluxRatio As Double = rflux(i) * 10 ^ ((rmag(i) - xmag(i)) * 0.4)
            ' calculate the required color correction ratio 
            fluxRatios(i) = fluxRatio / xflux(i)
        Next
        Return fluxRatios
    End Function
    ''' <summary>
    ''' Two rounds keep only values within one population standard deviation of the current mean.
    ''' The final mean becomes the result, and the spread of the kept values is written to magErr.
    ''' Average fails on an empty sequence, so callers must pass at least one value.
    ''' </summary>
    Private Function getOffsetAverage(ByVal offsetCollection As List(Of Double), ByRef magErr As Double) As Double
        Dim dataArray() As Double = offsetCollection.ToArray
        Dim iterated As New List(Of Double)
        For iter As Integer = 0 To 1
            iterated.Clear()
            Dim deviation As Double = stdDev(dataArray)
            getOffsetAverage = dataArray.Average
            For Each d As Double In dataArray
                If Abs(d - getOffsetAverage) <= deviation Then iterated.Add(d)
            Next
            dataArray = iterated.ToArray
        Next
        getOffsetAverage = dataArray.Average
        magErr = stdDev(dataArray)

    End Function
    ''' <summary>
    ''' Population standard deviation, dividing by the element count; a single value gives 0.
    ''' </summary>
    Private Function stdDev(ByVal a As Double()) As Double
        Dim t As Double = a.Average
        Dim total As Double = a.Select(Function(x) (x - t) ^ 2).Sum
        Return Sqrt(total / a.Length)
    End Function
    ''' <summary>
    ''' The 99.0 magnitude is skipped. If the array is empty or every star has 99.0, the function
    ''' returns Nothing.
    ''' </summary>
    Private Function getLimit(ByVal extractedStars() As star) As star
        ' returns the star with the highest mag value within the mag range
        Dim maxMag As Double = Double.MinValue
        getLimit = Nothing
        For Each s As star In extractedStars
            If Not (s.MAG_AUTO = 99.0R) Then
                If s.MAG_AUTO > maxMag Then
                    maxMag = s.MAG_AUTO
                    getLimit = s
                End If
            End If
        Next
    End Function
    Private Sub displayData(ByVal wfe As WorkItem)

        ' systematically output the results and errors, (add the std. dev afterwards)
        Dim highestValue As Double = Aggregate temp In colorRatios Into Max(temp)
        ' All three ratios are divided by the largest, so the strongest channel becomes 1; e.g.
        ' {1.0, 1.5, 0.75} becomes {0.6667, 1.0, 0.5}.
        Dim Rnormalized As Double = colorRatios(0) / highestValue
        Dim Gnormalized As Double = colorRatios(1) / highestValue
        Dim Bnormalized As Double = colorRatios(2) / highestValue

        wrt("")
        wrt("***Color ratios***")
        wrt("")
        wrt("R:G:B = " + Rnormalized.ToString("0.0000").PadLeft(8) + Gnormalized.ToString("0.0000").PadLeft(8) + Bnormalized.ToString("0.0000").PadLeft(8))
        results(0, channels.R) = Rnormalized
        results(0, channels.G) = Gnormalized
        results(0, channels.B) = Bnormalized
        ' Row 1 of results holds the extinction-corrected ratios and stays zero unless the
        ' correction below succeeds; corrected records whether it did.
        results(1, channels.R) = 0
        results(1, channels.G) = 0
        results(1, channels.B) = 0
        corrected = False

        If ExtinctionToolStrip.Checked Then
            ' the result needs to be corrected for extinction from atm. absorbtion
            Dim zDistance As Double = 90 - latitude + wcs.CRVAL2
            If zDistance > 90 Then zDistance = 180 - zDistance
            ' center of the object must be reasonbly below zenith to use the formulas
            If zDistance < 1 Then
                wrt("Object is below the horizon, correct the Latitude and re-do evaluation")
            Else
                ' set the filter transmission levels to unity. This removes all filter effects leaving 
                ' just the extinction correction effects
                Dim zFactors() As Double = {1, 1, 1}
                ' With all filter levels passed as 1, FilterRatioAtZenith returns extinction
                ' factors only. These are scaled by their maximum and then renormalized so the
                ' largest corrected channel is again 1.
                FilterRatioAtZenith(zDistance, Extinction_R, Extinction_G, Extinction_B, 1, 1, 1, zFactors(0), zFactors(1), zFactors(2))
                Dim Rix As Double = Rnormalized * zFactors(0) / zFactors.Max
                Dim Gix As Double = Gnormalized * zFactors(1) / zFactors.Max
                Dim Bix As Double = Bnormalized * zFactors(2) / zFactors.Max
                Dim Norm As Double = {Rix, Gix, Bix}.Max
                Rix /= Norm
                Gix /= Norm
                Bix /= Norm
                wrt("Corrected for atmospheric extinction at Latitude " + Utilities.DegreesToDMS(latitude, " ", " ", ""))
                wrt("Approximated object height " + Utilities.DegreesToDMS(zDistance, " ", " ", ""))
                wrt("R:G:B = " + Rix.ToString("0.0000").PadLeft(8) + Gix.ToString("0.0000").PadLeft(8) + Bix.ToString("0.0000").PadLeft(8))
                results(1, channels.R) = Rix
                results(1, channels.G) = Gix
                results(1, channels.B) = Bix
                corrected = True
            End If
        End If
        ' The exported text boxes show the corrected ratios only when both menu options are
        ' checked and the correction actually ran; otherwise they show the plain normalized
        ' ratios.
        If ExportExtCorrToolStrip.Checked And ExtinctionToolStrip.Checked And corrected Then
            tbR.Text = results(1, channels.R).ToString("0.0000")
            tbG.Text = results(1, channels.G).ToString("0.0000")
            tbB.Text = results(1, channels.B).ToString("0.0000")
        Else
            tbR.Text = results(0, channels.R).ToString("0.0000")
            tbG.Text = results(0, channels.G).ToString("0.0000")
            tbB.Text = results(0, channels.B).ToString("0.0000")
        End If
        wrt("")
        wrt("***Limited magnitudes***")
        ' output the limiting stars
        For c As Integer = 0 To 2
            ' XYtoSKY converts the limiting star's pixel position and leaves the result in
            ' wcs.RightAscension, Declination, X and Y, which the next lines read. Right ascension
            ' is in hours, hence the factor 15 to get degrees.
            wcs.XYtoSKY(limitingStars(c).X_IMAGE, limitingStars(c).Y_IMAGE)
            wrt("")
            wrt("Channel  " + "RGB"(c) + ", limit " + limitingStars(c).mag(magnitudeOffsets(c)).ToString("0.0000") + " mag, mag error " + magnitudeErrors(c).ToString("0.0000"))
            wrt("Object   " + Utilities.HoursToHMS(wcs.RightAscension, " ", " ", String.Empty, 3) + ", " + Utilities.DegreesToDMS(wcs.Declination, " ", " ", String.Empty, 3))
            wrt("         " + (wcs.RightAscension * 15).ToString("0.000000") + ", " + wcs.Declination.ToString("0.000000"))
            wrt("         X=" + wcs.X.ToString("0.0000") + ", Y=" + wcs.Y.ToString("0.0000"))
        Next
        wrt("")
        rtb.ScrollToCaret()

        If catalogName = SDSS Then
            With dgv.Columns
                .Item("Rmag").ToolTipText = "this magnitude is a translation from SDSS ugriz -> UBVRcIc"
                .Item("Gmag").ToolTipText = "this magnitude is a translation from SDSS ugriz -> UBVRcIc"
                .Item("Bmag").ToolTipText = "this magnitude is a translation from SDSS ugriz -> UBVRcIc"
            End With
        ElseIf catalogName = APASS Then
            With dgv.Columns
                .Item("Rmag").ToolTipText = "this magnitude is a translation from g'r' -> R"
                .Item("Gmag").ToolTipText = ""
                .Item("Bmag").ToolTipText = ""
            End With

        End If
        For Each t As ToolStripDropDownItem In toolViews.DropDownItems
            t.Enabled = True
        Next
        toolResultsToCSV.Enabled = True
        If astrometry Is Nothing Then ToolShowStarStrings.Enabled = False
        ' Saving is best effort: any exception while writing the text file or the XML is only
        ' logged, and the shown results stay in place.
        Try
            writeRGBtxt(corrected)
            With recentSolutionsView
                ' Find needs the view sorted on the key it searches, so the sort is set to Object
                ' before the lookup. An existing entry for the object is updated and a new one is
                ' added otherwise.
                .Sort = "Object"
                Dim index As Integer = .Find(ObjectName)
                Dim row As DataRow
                If index = -1 Then
                    row = recentSolutions.NewRow
                    row("Object") = ObjectName
                    recentSolutions.Rows.Add(row)
                Else
                    row = .Item(index).Row
                End If
                row("Date") = Now
                row("filenameR") = rawFileNames(0)
                row("filenameG") = rawFileNames(1)
                row("filenameB") = rawFileNames(2)
                row("R") = Rnormalized
                row("G") = Gnormalized
                row("B") = Bnormalized
                row("Catalog") = catalog.catalogName
                row("MinFlux") = minFlux
                row("MaxMag") = maxMag
                row("MinMag") = minMag
                row("WCS") = File.ReadAllText(wcsFilename)
                row("WCSFilename") = Path.GetFileName(wcsFilename)
                row("Nobs") = nobs
                row("Stars") = cbSDSSStarsOnly.Checked
                ' After re-sorting newest first, item 50 is the 51st entry; one entry is deleted
                ' per run, so the list cannot grow beyond 50 through this path.
                .Sort = "Date DESC"
                If .Count > 50 Then .Item(50).Delete()
            End With
            ' AcceptChanges removes the deleted row before writing, and WriteSchema stores the
            ' column types so the file can be reloaded with the same layout.
            recentSolutions.AcceptChanges()
            recentSolutions.WriteXml(recentSolutionsFilename, System.Data.XmlWriteMode.WriteSchema)

            updateDropDownList()
        Catch ex As Exception
            wrt("Results not saved: " & ex.Message)
        End Try
    End Sub

End Class
