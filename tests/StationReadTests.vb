' Runs the public functions where they read a station's monthly record or a grid cell of the
' sample data.
Public Class StationReadTests

    ' A station whose wind direction lacks one month (not December) has no annual direction, so
    ' the directions are interpolated instead of keeping the -999 month.
    <Fact>
    Public Sub StationWithOneMissingDirectionMonthTakesInterpolatedDirections()
        Dim dir As String = DataWith("dat2005pwv.mdb", "UPDATE winddirection SET dd3 = -999 WHERE wmonr = 66600")
        Assert.Equal(1, get_meteo("66600", TempFile("dd.epw"), TempFile("dd.txt"), dir, 0, 1))
        For m As Integer = 0 To 12
            Assert.InRange(ddi(m), 0S, 360S)
        Next
    End Sub

    ' The time zone is read from the site's own cell of a 360-value record: (46, 29) is in the
    ' UTC+1 block, its eastern neighbour (46, 30) is not.
    <Fact>
    Public Sub TimeZoneIsTheSitesOwnCell()
        STyp = 0
        get_meteo_m(46.9, 29.5, 500, -99, 0, 1996, 2005, DataDir())
        Assert.Equal(1.0F, IZZone)
    End Sub

End Class
