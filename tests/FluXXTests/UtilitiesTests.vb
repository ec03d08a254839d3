Imports FluXX

Public Class UtilitiesTests

    <Fact>
    Public Sub FormatsHoursAndSignedDegrees()
        ' 8 + 51/60 + 23/3600 hours is 08h51m23s. The arguments are the separator after hours, the
        ' separator after minutes, the suffix after seconds and the number of second decimals.
        Assert.Equal("08 51 23.000", Utilities.HoursToHMS(8 + 51 / 60 + 23 / 3600, " ", " ", String.Empty, 3))
        ' 11.814° is 11° 48' 50.4". The sign is written even when the value is positive.
        Assert.Equal("+11 48 50.400", Utilities.DegreesToDMS(11.814, " ", " ", "", 3))
        ' The defaults are spaces and one decimal. A negative value under one degree keeps its
        ' minus sign before the 00.
        Assert.Equal("-00 30 00.0", Utilities.DegreesToDMS(-0.5))
        Assert.Equal("08h51m23.0s", Utilities.HoursToHMS(8 + 51 / 60 + 23 / 3600, "h", "m", "s", 1))
    End Sub

    <Fact>
    Public Sub RoundsSecondsIntoTheNextMinuteAndDegree()
        ' 11.99999° is 11° 59' 59.964". That rounds to 60.0 seconds, which must carry into minutes
        ' and degrees instead of printing 59 60.0.
        Assert.Equal("+12 00 00.0", Utilities.DegreesToDMS(11.99999))
        Assert.Equal("05 00 00.000", Utilities.HoursToHMS(4 + 59 / 60 + 59.9999 / 3600, " ", " ", String.Empty, 3))
    End Sub

    <Fact>
    Public Sub ReadsWhatItWritesAndHeaderText()
        Assert.Equal(8.856389, Utilities.HMSToHours(Utilities.HoursToHMS(8.856389, " ", " ", String.Empty, 3)), 6)
        Assert.Equal(-11.814, Utilities.DMSToDegrees(Utilities.DegreesToDMS(-11.814)), 4)
        ' Colons are read as field separators as well as spaces.
        Assert.Equal(8 + 51 / 60 + 23 / 3600, Utilities.HMSToHours("08:51:23"), 9)
        Assert.Equal(11 + 48 / 60 + 50.4 / 3600, Utilities.DMSToDegrees("+11 48 50.4"), 9)
        Assert.Equal(-0.5, Utilities.DMSToDegrees("-00 30 00"), 9)
    End Sub

    <Fact>
    Public Sub ThrowsOnTextItCannotRead()
        Assert.ThrowsAny(Of Exception)(Function() Utilities.DMSToDegrees("north"))
        ' Two fields are too few for an hour value, so parsing throws.
        Assert.ThrowsAny(Of Exception)(Function() Utilities.HMSToHours("08 51"))
    End Sub

End Class
