Imports FITSIO

''' <summary>Synthetic FITS frames: Gaussian stars on a noisy background.</summary>
Friend Module TestFrames

    Friend ReadOnly TempDir As String = Path.Combine(Path.GetTempPath(), "fluxxtests")

    ''' <summary>Writes a 32-bit float frame with stars (x, y 0-based, total flux) and returns its path.</summary>
    Function WriteFrame(name As String, width As Integer, height As Integer, stars As IEnumerable(Of Double()),
                        Optional header As Dictionary(Of String, Object) = Nothing, Optional saturated As Boolean = False) As String
        Const sigma As Double = 1.5
        Directory.CreateDirectory(TempDir)
        Dim file As String = Path.Combine(TempDir, name)
        Dim rnd As New Random(42)
        Dim data(width * height - 1) As Single
        For i As Integer = 0 To data.Length - 1
            data(i) = CSng(1000 + 10 * (rnd.NextDouble + rnd.NextDouble + rnd.NextDouble - 1.5))
        Next
        ' One saturated pixel, as in real frames: every frame is normalised by the same maximum.
        If saturated Then data(0) = 65535
        For Each s In stars
            Dim amp As Double = s(2) / (2 * Math.PI * sigma * sigma)
            For y As Integer = Math.Max(0, CInt(s(1)) - 8) To Math.Min(height - 1, CInt(s(1)) + 8)
                For x As Integer = Math.Max(0, CInt(s(0)) - 8) To Math.Min(width - 1, CInt(s(0)) + 8)
                    data(y * width + x) += CSng(amp * Math.Exp(-((x - s(0)) ^ 2 + (y - s(1)) ^ 2) / (2 * sigma * sigma)))
                Next
            Next
        Next
        Dim fit As New FITSImage(BitpixNums.BITPIX_FLOAT, width, height)
        If header IsNot Nothing Then
            For Each kv In header
                fit.SetFITSValue(kv.Key, kv.Value)
            Next
        End If
        fit.SaveDirect(file, data, True)
        Return file
    End Function
End Module

''' <summary>Catalog stars (data/catalog.tsv, real Tycho-2 positions) projected into a frame.</summary>
Friend Module Field
    Friend Const CentreRa As Double = 132.825, CentreDec As Double = 11.8, Scale As Double = 20.0, Width As Integer = 400, Height As Integer = 300

    ''' <summary>x, y (0-based pixels, north up, east left), gmag and rmag of each catalog star inside the frame.</summary>
    Function Stars() As List(Of Double())
        Dim res As New List(Of Double())
        Dim r As Double = Math.PI / 180
        For Each line In IO.File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "catalog.tsv")).Skip(1)
            Dim f = line.Split(vbTab(0)).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray
            Dim da As Double = (f(0) - CentreRa) * r, d As Double = f(1) * r, d0 As Double = CentreDec * r
            Dim den As Double = Math.Sin(d) * Math.Sin(d0) + Math.Cos(d) * Math.Cos(d0) * Math.Cos(da)
            Dim xi As Double = Math.Cos(d) * Math.Sin(da) / den / r * 3600 / Scale
            Dim eta As Double = (Math.Sin(d) * Math.Cos(d0) - Math.Cos(d) * Math.Sin(d0) * Math.Cos(da)) / den / r * 3600 / Scale
            Dim x As Double = Width / 2 - xi, y As Double = Height / 2 + eta
            If x > 10 AndAlso x < Width - 10 AndAlso y > 10 AndAlso y < Height - 10 AndAlso f(5) = 3 Then res.Add({x, y, f(2), f(3)})
        Next
        Return res
    End Function

    ''' <summary>
    ''' Writes the red, green and blue frames of the field: each star's flux follows its catalog
    ''' colour (B, V, R from g and r) times the channel's response.
    ''' </summary>
    Function WriteRGB(prefix As String, responses As Double(), Optional header As Dictionary(Of String, Object) = Nothing) As String()
        Dim s = Stars()
        Dim mags As Func(Of Double(), Double)() = {
            Function(st) st(3) - 0.1837 * (st(2) - st(3)) - 0.0971 + 21.61,
            Function(st) st(2) - 0.5784 * (st(2) - st(3)) - 0.0038 + 21.12,
            Function(st) st(2) + 0.313 * (st(2) - st(3)) + 0.2271 + 20.45}
        Return Enumerable.Range(0, 3).Select(Function(c) WriteFrame(prefix & "_" & "RGB"(c) & ".fit", Width, Height,
            s.Select(Function(st) New Double() {st(0), st(1), responses(c) * 10 ^ (-0.4 * (mags(c)(st) - 44))}), header, True)).ToArray
    End Function
End Module
