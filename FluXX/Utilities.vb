''' <summary>
''' Sexagesimal text for right ascension (hours) and declination (degrees), both ways.
''' </summary>
Public Module Utilities

    ''' <summary>Hours as "hh mm ss.s", e.g. HoursToHMS(8.856389, " ", " ", "", 3) gives "08 51 23.000".</summary>
    Public Function HoursToHMS(hours As Double, Optional sep1 As String = " ", Optional sep2 As String = " ",
                               Optional suffix As String = "", Optional decimals As Integer = 1) As String
        Return If(hours < 0, "-", "") & Sexagesimal(hours, sep1, sep2, suffix, decimals)
    End Function

    ''' <summary>Signed degrees as "+dd mm ss.s", e.g. DegreesToDMS(11.814, " ", " ", "", 3) gives "+11 48 50.400".</summary>
    Public Function DegreesToDMS(degrees As Double, Optional sep1 As String = " ", Optional sep2 As String = " ",
                                 Optional suffix As String = "", Optional decimals As Integer = 1) As String
        Return If(degrees < 0, "-", "+") & Sexagesimal(degrees, sep1, sep2, suffix, decimals)
    End Function

    ''' <summary>Reads "hh mm ss.s" or "hh:mm:ss" as hours; throws on text it cannot read.</summary>
    Public Function HMSToHours(text As String) As Double
        Return WCSTransform.WCS.SexagesimalToDouble(text)
    End Function

    ''' <summary>Reads "+dd mm ss.s" or "dd:mm:ss" as degrees; throws on text it cannot read.</summary>
    Public Function DMSToDegrees(text As String) As Double
        Return WCSTransform.WCS.SexagesimalToDouble(text)
    End Function

    ' The absolute value with its seconds rounded to decimals, carried into minutes and units.
    Private Function Sexagesimal(value As Double, sep1 As String, sep2 As String, suffix As String, decimals As Integer) As String
        Dim scale As Double = 10 ^ decimals
        Dim ticks As Double = Math.Round(Math.Abs(value) * 3600 * scale)
        Dim units As Double = Math.Floor(ticks / (3600 * scale))
        Dim minutes As Double = Math.Floor((ticks - units * 3600 * scale) / (60 * scale))
        Dim seconds As Double = (ticks - (units * 3600 + minutes * 60) * scale) / scale
        Dim secondsFormat As String = "00" & If(decimals > 0, "." & New String("0"c, decimals), "")
        Return units.ToString("00") & sep1 & minutes.ToString("00") & sep2 &
            seconds.ToString(secondsFormat, Globalization.CultureInfo.InvariantCulture) & suffix
    End Function
End Module
