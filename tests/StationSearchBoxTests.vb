' The station search boxes of the interpolation routines, run through get_meteo_m on the sample data.
Public Class StationSearchBoxTests

    <Fact>
    Public Sub WiderStepsWidenTheLongitudeBand()
        ' At 48.5N 30E only the 2000 km step (20/cos of longitude) reaches Stuttgart and Strasbourg.
        STyp = 0
        get_meteo_m(48.5, 30, 500, 2, 0, 1980, 1990, DataDir())
        Assert.Equal(New Short() {2, 2, 2, 2, 2}, {NStatTdFlag, NStatFFFlag, NStatRRFlag, NStatSDFlag, NStatRDFlag})
        Assert.NotEqual(-999S, ddi(12))
        ' At 48.5N 40E only the 3000 km step (30/cos) reaches them and Freiburg.
        STyp = 0
        get_meteo_m(48.5, 40, 500, 2, 0, 1980, 1990, DataDir())
        Assert.Equal(New Short() {3, 3, 3, 3, 3}, {NStatTdFlag, NStatFFFlag, NStatRRFlag, NStatSDFlag, NStatRDFlag})
        Assert.NotEqual(-999S, ddi(12))
    End Sub

    <Fact>
    Public Sub BoxWestOfMinus180WrapsAcrossTheAntimeridian()
        ' The European stations moved to 176..180E are found from a site at 179.5W.
        Dim tables() As String = {"radiation", "temperature_6190", "dewpoint_6190", "windspeed_6190",
            "winddirection", "precipitation_6190", "rainydays", "sunshine"}
        Dim dir As String = DataWith("dat2005pwv.mdb",
            Array.ConvertAll(tables, Function(t) "UPDATE " & t & " SET lon = lon + 170 WHERE lon > 0"))
        STyp = 0
        get_meteo_m(47, -179.5, 500, 12, 0, 1980, 1990, dir)
        Assert.Equal(New Short() {6, 6, 6, 6, 6, 6, 6},
            {NStatGhFlag, NStatTaFlag, NStatTdFlag, NStatFFFlag, NStatRRFlag, NStatSDFlag, NStatRDFlag})
        Assert.NotEqual(-999S, ddi(12))
    End Sub

End Class
