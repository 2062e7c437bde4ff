' Failures of the public functions that come with a message other than a number.
Public Class PublicErrorTests

    <Fact>
    Public Sub NonNumericFailuresGiveTheGenericCode()
        ' A failure inside the calculation is no status 0: the zonal temperature file is missing.
        Dim dir As String = DataWith("stn2005v.mdb")
        IO.File.Delete(dir & "zonalmean_high_tt.txt")
        STyp = 0
        Assert.Equal(-1.0F, get_meteo_m(-30.5, 24.5, -999, -99, 0, 2000, 2005, dir).fd(0, 14))
        ' A station id that is no number, and output files in a folder that does not exist.
        Assert.Equal(-1, get_meteo("abc", TempFile("x.epw"), TempFile("x.txt"), DataDir(), 0, 1))
        Dim missing As String = IO.Path.Combine(IO.Path.GetTempPath(), "telravik_missing", "x")
        STyp = 0
        Assert.Equal(-1, get_meteo_ll(46.9, 8.1, -999, missing & ".epw", missing & ".txt", DataDir(), 0, 1))
    End Sub

End Class
