' The year column of the interpolated monthly values, and the mean wind direction.
Public Class InterpolatedYearTests

    <Fact>
    Public Sub YearIsMissingWhenAMonthIsMissing()
        ' No station has May; two radiation stations are moved to 70 N and lack June.
        Dim dir As String = DataWith("dat2005pwv.mdb",
            "UPDATE temperature_6190 SET tt5 = -999", "UPDATE dewpoint_6190 SET td5 = -999",
            "UPDATE windspeed_6190 SET ff5 = -999", "UPDATE winddirection SET dd5 = -999",
            "UPDATE precipitation_6190 SET rr5 = -999", "UPDATE rainydays SET rd5 = -999",
            "UPDATE sunshine SET sd5 = -999",
            "UPDATE radiation SET lat = 70, lon = 25, gh6 = -999 WHERE wmonr = 66600",
            "UPDATE radiation SET lat = 70.5, lon = 25.5, gh6 = -999 WHERE wmonr = 66500")
        ' Several stations near the site, then Luzern's own place (one station, its months kept).
        For Each site As Single() In {New Single() {46.9, 8.1, 860}, New Single() {47.04, 8.3, 454}}
            STyp = 0
            Dim table = get_meteo_m(site(0), site(1), site(2), 1, 0, 1980, 1990, dir)
            Assert.Equal(-999.0F, table.fd(7, 4))
            Assert.NotEqual(-999.0F, table.fd(7, 5))
            For Each row As Integer In {2, 3, 5, 6}                 ' DD, FF, RR, Ta of the year
                Assert.Equal(-999.0F, table.fd(row, 14))
            Next row
            Assert.Equal({-999.0F, -999S, -999S}, {tdi(12), rdi(12), sdi(12)})
        Next site
        ' Radiation at 70 N: from two stations, then from the one at the site, whose months stay.
        For Each site As Single() In {New Single() {70.2, 25.3, 556}, New Single() {70, 25, 556}}
            STyp = 0
            get_meteo_m(site(0), site(1), site(2), 1, 0, 1980, 1990, dir)
            Assert.Equal(-999.0F, ghi(5))
            Assert.Equal(-999.0F, ghi(12))
        Next site
    End Sub

    <Fact>
    Public Sub WindDirectionIsAveragedAcrossNorth()
        ' Stations west of the site blow from 350 degrees in January, the others from 10.
        Dim dir As String = DataWith("dat2005pwv.mdb",
            "UPDATE winddirection SET dd1 = CASE WHEN lon < 8.1 THEN 350 ELSE 10 END")
        STyp = 0
        Dim table = get_meteo_m(46.9, 8.1, 860, 1, 0, 1980, 1990, dir)
        Assert.True(table.fd(1, 0) <= 10 Or table.fd(1, 0) >= 350, CStr(table.fd(1, 0)))
    End Sub

End Class
