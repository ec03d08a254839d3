Imports FITSIO

''' <summary>Synthetic FITS frames: Gaussian stars on a noisy background.</summary>
Friend Module TestFrames

    Friend ReadOnly TempDir As String = Path.Combine(Path.GetTempPath(), "fluxxtests")

    ''' <summary>Writes a 32-bit float frame with stars (x, y 0-based, total flux) and returns its path.</summary>
    Function WriteFrame(name As String, width As Integer, height As Integer, stars As IEnumerable(Of Double()),
                        Optional header As Dictionary(Of String, Object) = Nothing, Optional sigma As Double = 1.5) As String
        Directory.CreateDirectory(TempDir)
        Dim file As String = Path.Combine(TempDir, name)
        Dim rnd As New Random(42)
        Dim data(width * height - 1) As Single
        For i As Integer = 0 To data.Length - 1
            data(i) = CSng(1000 + 10 * (rnd.NextDouble + rnd.NextDouble + rnd.NextDouble - 1.5))
        Next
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
