''' <summary>
''' Checks the weather generator against the monthly values it starts from, through hourly arrays
''' such as ta, ff, dd, ppt and rh. Some tests run get_meteo_ll or get_meteo_m at an interpolated
''' site from the sample data; others set a site and a year of clearness by hand in Prepare and then
''' call single generators such as TaGenDay3, rainmaker or WindGen. All state lives in shared module
''' variables, so each test first sets STyp or calls Prepare, and later calls read what earlier ones
''' left.
''' </summary>
Public Class WeatherGeneratorTests

    ''' <summary>
    ''' Day index of each month's first day in a 365-day year, with 365 last, so Jan0(m + 1) -
    ''' Jan0(m) is the month's length, e.g. February 59 - 31 = 28.
    ''' </summary>
    Private Shared ReadOnly Jan0 As Short() = {0, 31, 59, 90, 120, 151, 181, 212, 243, 273, 304, 334, 365}

    ''' <summary>get_meteo_ll at an interpolated site (STyp 0), files under the temp folder.</summary>
    Private Shared Function Year(lat As Single, lon As Single, type As Integer, name As String) As Integer
        STyp = 0
        ' The path has no extension; the .epw and .txt endings are added below, and the tests read
        ' them back as GetTempPath() & name.
        Dim f = System.IO.Path.Combine(System.IO.Path.GetTempPath(), name)
        Return get_meteo_ll(lat, lon, -999, f & ".epw", f & ".txt", DataDir(), type, 1)
    End Function

    ''' <summary>
    ''' Averages every hour of the month's days, e.g. January divides the sum by 31 * 24 = 744.
    ''' </summary>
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
        ' Rnd(-1) followed by Randomize with a fixed number makes VB's Rnd sequence repeat on
        ' every run.
        Rnd(-1) : Randomize(7)
        Dim k As Single = 0
        For m = 0 To 11
            ' The dew point sits 4 degrees below the temperature, and rhi is derived from the two.
            tti(m) = t(m) : tdi(m) = t(m) - 4 : rhi(m) = rhcalc(tdi(m), tti(m))
            ffi(m) = 3 : ddi(m) = 250 : rri(m) = 90 : rdi(m) = 12
        Next
        For i = 0 To 364
            ' k keeps 0.6 of the previous day plus 0.8 times a Gauss draw, so days persist; k = 1
            ' gives a clearness of 0.7, which is then clamped to 0.05..0.95. Cloud cover in
            ' eighths follows as 8 * (1 - 0.7) = 2.4.
            k = 0.6 * k + 0.8 * Gauss() : ktdy(i) = Math.Min(Math.Max(0.5 + 0.2 * k, 0.05), 0.95)
            For h = 0 To 23 : bew(i, h) = 8 * (1 - ktdy(i)) : wet(i, h) = 0 : Next
        Next
    End Sub

    Private Shared Function DayCount(m As Integer) As Integer
        Dim n = 0
        For i = Jan0(m) To Jan0(m + 1) - 1
            ' A day counts as a rain day from 1 of rain upward.
            If rr_dy(i) >= 1 Then n += 1
        Next
        Return n
    End Function

    <Fact>
    Public Sub SwissYearKeepsTheMonthlyValuesAndWritesTheFiles()
        Assert.Equal(1, Year(46.9, 8.1, 1, "wg_ch"))
        For m = 0 To 11
            Assert.InRange(MonthMean(ta, m), tti(m) - 0.1, tti(m) + 0.1)
            Assert.InRange(MonthMean(ff, m), ffi(m) * 0.97, ffi(m) * 1.03)
            ' The mean times the hours in the month gives the monthly sum, which must be within 2%
            ' of rri.
            Assert.InRange(MonthMean(ppt, m) * (Jan0(m + 1) - Jan0(m)) * 24, rri(m) * 0.98, rri(m) * 1.02)
            ' rdi is capped at the month's length, and one day either side is allowed.
            Assert.InRange(DayCount(m), Math.Min(rdi(m), Jan0(m + 1) - Jan0(m)) - 1, Math.Min(rdi(m), Jan0(m + 1) - Jan0(m)) + 1)
            Dim x As Double = 0, y As Double = 0
            For i = Jan0(m) To Jan0(m + 1) - 1
                For h = 0 To 23
                    ' Calm hours have direction 0, and they are the only hours that do.
                    Assert.True(ff(i, h) >= 0 And dd(i, h) >= 0 And dd(i, h) <= 360 And (dd(i, h) = 0) = (ff(i, h) = 0))
                    Assert.True((wet(i, h) = 1) = (ppt(i, h) > 0) And (wet(i, h) = 0 Or bew(i, h) >= 7))
                    If dd(i, h) > 0 Then x += Math.Cos(dd(i, h) * DGTORD) : y += Math.Sin(dd(i, h) * DGTORD)
                Next
            Next
            ' The length of the summed unit vectors over all hours, calm ones included in the
            ' count, stays above 0.3 only when one direction prevails.
            Assert.True(Math.Sqrt(x * x + y * y) / ((Jan0(m + 1) - Jan0(m)) * 24) > 0.3)
        Next
        ' July: the daily maximum in the afternoon, the minimum near sunrise (about 4 h clock time)
        Dim aft = 0, morn = 0
        For i = Jan0(6) To Jan0(7) - 1
            Dim hx = 0, hn = 0
            For h = 0 To 23
                ' Both indexes start at hour 0, and the strict comparisons keep the earliest hour
                ' on ties.
                If ta(i, h) > ta(i, hx) Then hx = h
                If ta(i, h) < ta(i, hn) Then hn = h
            Next
            If hx >= 12 And hx <= 15 Then aft += 1
            If hn >= 2 And hn <= 6 Then morn += 1
        Next
        Assert.True(aft >= 28 And morn >= 25)
        Dim lines = System.IO.File.ReadAllLines(System.IO.Path.GetTempPath() & "wg_ch.epw")
        ' Eight header lines, then 365 * 24 hourly lines.
        Assert.Equal(8 + 8760, lines.Length)
        ' 1 July is day index 181 and hour index 13; the file labels that hour 14.
        Dim f = lines(8 + 24 * 181 + 13).Split(","c)
        Assert.Equal({"2005", "07", "01", "14"}, f.Take(4).ToArray())
        Assert.Equal(ta(181, 13), CSng(f(6)), 1)
        Assert.Equal(rh(181, 13), CSng(f(8)), 0)
        Assert.Equal(ird(181, 13), CSng(f(12)), 0)
        Dim b = System.IO.File.ReadAllLines(System.IO.Path.GetTempPath() & "wg_ch.txt")
        Assert.Equal(12, b.Length)
        ' Line index 6 is July.
        Assert.StartsWith(Format(tamaxdm(6), "0.0") & " " & Format(tamindm(6), "0.0") & " " & Format(maxti(6), "0.0") & " " & Format(minti(6), "0.0") & " ", b(6))
    End Sub

    <Fact>
    Public Sub UsSiteHumidityPressureAndLongWave()
        STyp = 0
        Dim o = get_meteo_m(40.3F, -99.6F, 800, -6, 0, 1996, 2005, DataDir())
        Assert.Equal(0.0F, o.fd(0, 14))
        ' Pressure of the standard atmosphere at 800 m, about 921 hPa, which every month and every
        ' hour must match.
        Dim p As Single = 1013.25 * (1 - 0.0065 * 800 / 288.15) ^ 5.255
        For m = 0 To 11
            Assert.InRange(MonthMean(rh, m), rhi(m) - 3, rhi(m) + 3)
            Assert.Equal(p, o.fd(5, m), 1)
            Assert.Equal(-irumon(m), o.fd(12, m))
            Assert.InRange(o.fd(13, m), 150, o.fd(12, m))
            Assert.InRange(o.fd(0, m), 0, 8)
        Next
        Dim wrh As Double, nw As Integer
        For i = 0 To 364
            For h = 0 To 23
                Assert.True(tatp(i, h) <= ta(i, h) And rh(i, h) >= 0 And rh(i, h) <= 100 And prs(i, h) = p)
                Assert.InRange(ird(i, h), 150, 500)
                Assert.True(iru(i, h) < 0)
                If wet(i, h) = 1 Then wrh += rh(i, h) : nw += 1
            Next
        Next
        Assert.True(nw > 0 And wrh / nw > 90)
        ' the dew point changes little within a day, so rh is lowest when ta is highest
        Dim opp = 0
        For i = 0 To 364
            Dim hx = 0
            For h = 0 To 23
                If ta(i, h) > ta(i, hx) Then hx = h
            Next
            ' Hour index 4 stands for the early morning.
            If rh(i, hx) <= rh(i, 4) Then opp += 1
        Next
        Assert.True(opp > 300)
    End Sub

    <Fact>
    Public Sub TaGenDay2AndTaGenDay3GiveOtherDaysWithTheSameMonthlyMeans()
        Dim days(2)() As Single
        For k = 0 To 2
            ' k = 0, 1 and 2 give types 0, 1 and 1, so the last two runs must give the same days,
            ' while type 0 differs by more than 0.5 degrees on over 100 days.
            Assert.Equal(1, Year(46.9, 8.1, Math.Min(k, 1), "wg_t"))
            For m = 0 To 11
                Assert.InRange(MonthMean(ta, m), tti(m) - 0.1, tti(m) + 0.1)
            Next
            days(k) = taday.Take(365).ToArray()
        Next
        Assert.Equal(days(1), days(2))
        Assert.True(Enumerable.Range(0, 365).Count(Function(i) Math.Abs(days(0)(i) - days(1)(i)) > 0.5) > 100)
    End Sub

    <Fact>
    Public Sub NoStationForTheDirectionNoDirectionPrevails()
        ' At this site no station gives a direction, so ddi holds -999.
        Assert.Equal(1, Year(-30.5, 24.5, 1, "wg_f"))
        Assert.Equal(-999S, ddi(0))
        Dim x, y As Double, n As Integer
        For i = 0 To 364
            For h = 0 To 23
                If dd(i, h) > 0 Then x += Math.Cos(dd(i, h) * DGTORD) : y += Math.Sin(dd(i, h) * DGTORD) : n += 1
            Next
        Next
        ' Over 4000 hours with a direction, the resultant per hour stays below 0.2.
        Assert.True(n > 4000 And Math.Sqrt(x * x + y * y) / n < 0.2)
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
            ' Sum of the products of deviations of clearness and temperature, whose sign tells the
            ' sign of their covariance.
            For i = Jan0(m) To Jan0(m + 1) - 1 : c(m) += (ktdy(i) - mk) * (taday(i) - mt) : Next
        Next
        Assert.True(c(6) > 0 And c(0) < 0)
        rainmaker()
        Dim wetk, dryk As Double, nw, nd As Integer
        For i = 0 To 364
            If rr_dy(i) >= 1 Then wetk += ktdy(i) : nw += 1 Else dryk += ktdy(i) : nd += 1
        Next
        ' 12 months of rdi = 12 give about 144 rain days, with 12 either way.
        Assert.InRange(nw, 12 * 12 - 12, 12 * 12 + 12)
        Assert.True(wetk / nw < dryk / nd - 0.1)
    End Sub

    <Fact>
    Public Sub MissingMonthlyValuesStopTheGenerators()
        Prepare()
        ' Prepare resets NotPossFlag to 0 before each case, so each -1 comes from the generator
        ' called just after.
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
        ' Resets the shared flag so that later tests start from 0.
        NotPossFlag = 0
    End Sub

End Class
