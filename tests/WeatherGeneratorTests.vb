Public Class WeatherGeneratorTests

    Private Shared ReadOnly Jan0 As Short() = {0, 31, 59, 90, 120, 151, 181, 212, 243, 273, 304, 334, 365}

    Private Shared Function DataPath() As String
        Dim d As New System.IO.DirectoryInfo(AppContext.BaseDirectory)
        While Not System.IO.File.Exists(System.IO.Path.Combine(d.FullName, "data", "dat2005pwv.mdb"))
            d = d.Parent
        End While
        Return System.IO.Path.Combine(d.FullName, "data") & "/"
    End Function

    Private Shared Function MonthMean(a(,) As Single, m As Integer) As Double
        Dim s As Double = 0
        For i = Jan0(m) To Jan0(m + 1) - 1
            For h = 0 To 23
                s += a(i, h)
            Next
        Next
        Return s / ((Jan0(m + 1) - Jan0(m)) * 24)
    End Function

    ''' <summary>A site at 47°N 8°E and a year of daily clearness with persistence, set by hand.</summary>
    Private Shared Sub Prepare()
        latitude = 47 : longitude = 8 : altitude = 500 : latrad = latitude * DGTORD : lonrad = longitude * DGTORD
        IZZone = 1 : IZRS = 0 : timesys = 0 : yearx = 2005 : RandomSeed = 1 : NotPossFlag = 0
        DayNrofMonth() : SetYear(yearx) : SetLocation() : SetMeteo()
        Dim t As Single() = {0, 1, 5, 9, 13, 17, 19, 18, 15, 10, 5, 1}
        Rnd(-1) : Randomize(7)
        Dim k As Single = 0
        For m = 0 To 11
            tti(m) = t(m) : tdi(m) = t(m) - 4 : rhi(m) = rhcalc(tdi(m), tti(m))
            ffi(m) = 3 : ddi(m) = 250 : rri(m) = 90 : rdi(m) = 12
        Next
        For i = 0 To 364
            k = 0.6 * k + 0.8 * Gauss() : ktdy(i) = Math.Min(Math.Max(0.5 + 0.2 * k, 0.05), 0.95)
            For h = 0 To 23 : bew(i, h) = 8 * (1 - ktdy(i)) : wet(i, h) = 0 : Next
        Next
    End Sub

    <Fact>
    Public Sub ClearDaysAreWarmerInSummerColderInWinterAndRainFallsOnCloudyDays()
        Prepare()
        TaGenDay3()
        Dim c(11) As Double
        For Each m In {0, 6}
            Dim n = Jan0(m + 1) - Jan0(m), mk As Double = 0, mt As Double = 0
            For i = Jan0(m) To Jan0(m + 1) - 1 : mk += ktdy(i) / n : mt += taday(i) / n : Next
            Assert.InRange(mt, tti(m) - 0.1, tti(m) + 0.1)
            For i = Jan0(m) To Jan0(m + 1) - 1 : c(m) += (ktdy(i) - mk) * (taday(i) - mt) : Next
        Next
        Assert.True(c(6) > 0 And c(0) < 0)
        rainmaker()
        Dim wetk, dryk As Double, nw, nd As Integer
        For i = 0 To 364
            If rr_dy(i) >= 1 Then wetk += ktdy(i) : nw += 1 Else dryk += ktdy(i) : nd += 1
        Next
        Assert.InRange(nw, 12 * 12 - 12, 12 * 12 + 12)
        Assert.True(wetk / nw < dryk / nd - 0.1)
    End Sub

    <Fact>
    Public Sub MissingMonthlyValuesStopTheGenerators()
        Prepare()
        tti(4) = -999
        TaGenDay2()
        Assert.Equal(-1S, NotPossFlag)
        Prepare()
        rri(2) = -999
        rainmaker()
        Assert.Equal(-1S, NotPossFlag)
        Prepare()
        ffi(0) = -999
        WindGen()
        Assert.Equal(-1S, NotPossFlag)
        NotPossFlag = 0
    End Sub

End Class
