' Station rows with a null altitude in the tables the interpolations search.
Public Class StationRowTests

    ' Each interpolated series of get_meteo_m at a Swiss site (1961-1990 tables) with its
    ' station-count flag.
    Private Shared Function Series(datapath As String) As String()
        STyp = 0
        get_meteo_m(46.9, 8.1, 860, 1, 0, 1980, 1990, datapath)
        Return {"Gh " & NStatGhFlag & ": " & String.Join(" ", ghi), "Ta " & NStatTaFlag & ": " & String.Join(" ", tti),
            "Td " & NStatTdFlag & ": " & String.Join(" ", tdi), "FF " & NStatFFFlag & ": " & String.Join(" ", ffi),
            "DD: " & String.Join(" ", ddi), "RR " & NStatRRFlag & ": " & String.Join(" ", rri),
            "SD " & NStatSDFlag & ": " & String.Join(" ", sdi), "RD " & NStatRDFlag & ": " & String.Join(" ", rdi)}
    End Function

    ' A station row with a null altitude is skipped, neither taken as a candidate nor as the site.
    <Fact>
    Public Sub NullAltitudeRowIsSkippedLikeAStationOutOfReach()
        Dim tables() As String = {"radiation", "temperature_6190", "dewpoint_6190", "windspeed_6190", "winddirection",
            "precipitation_6190", "rainydays", "sunshine"}
        ' Milano comes first in each search, Freiburg right after Konstanz (in reach for radiation);
        ' both are out of reach, so nulling their altitude must change nothing.
        Dim nulls As String = DataWith("dat2005pwv.mdb",
            tables.Select(Function(t) "UPDATE " & t & " SET alt = NULL WHERE wmonr IN (160800, 108030)").ToArray())
        Assert.Equal(Series(DataDir()), Series(nulls))
    End Sub

End Class
