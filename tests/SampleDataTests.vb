' Runs the public functions on the sample data directory data/ and checks the monthly values that
' the interpolation leaves in the module globals (README, "Sample data (data/)").
Public Class SampleDataTests

    ''' <summary>
    ''' get_meteo_m starts from the station type the previous call left in STyp, so each site
    ''' starts from 0 (an interpolated site).
    ''' </summary>
    Private Shared Function MonthlyTable(lat As Single, lon As Single, alt As Single, tzone As Single) As quavato_class1.f15_14s
        STyp = 0
        Return get_meteo_m(lat, lon, alt, tzone, 0, 1996, 2005, DataDir())
    End Function

    Private Shared Sub AssertMonths(values As Array, low As Single, high As Single)
        For m As Integer = 0 To 11
            Assert.InRange(CSng(values.GetValue(m)), low, high)
        Next
    End Sub

    Private Shared Sub AssertAllQuantities(withDirection As Boolean)
        AssertMonths(ghi, 5, 400)
        AssertMonths(tti, -30, 35)
        AssertMonths(tdi, -35, 25)
        AssertMonths(rhi, 20, 100)
        AssertMonths(ffi, 0.5, 15)
        AssertMonths(rri, 1, 400)
        AssertMonths(rdi, 1, 25)
        AssertMonths(sdi, 10, 400)
        If withDirection Then AssertMonths(ddi, 0, 360)
        For m As Integer = 0 To 11
            Assert.Equal(mathfunc.rhcalc(tdi(m), tti(m)), rhi(m))
        Next
    End Sub

    <Fact>
    Public Sub SwissSiteTakesTerrainTimeZoneSwissRegionAndStations()
        Dim table = MonthlyTable(46.9, 8.1, -999, -99)
        Assert.Equal(0.0F, table.fd(0, 14))
        ' Terrain cell (46, 8): 100 * 8 + 10 * 6; time-zone cell in the European block: UTC+1.
        Assert.Equal(860.0F, altitude)
        Assert.Equal(1.0F, IZZone)
        ' SRegRast region 6 (second row, second column of the 4 x 4 blocks) is sub-region 5.
        Assert.Equal(5S, MNReg)
        AssertAllQuantities(True)
        Assert.True(tti(6) > tti(0) + 15 And ghi(6) > 4 * ghi(0))
        Assert.Equal(tti(6), table.fd(7, 6))
    End Sub

    <Fact>
    Public Sub UsSiteTakesKliZoRegionAndStationsBlendedWithSatellite()
        MonthlyTable(40.3, -99.6, 700, -6)
        Assert.Equal(-6.0F, IZZone)
        ' KliZo cell (40, -100): zone III (centre 40.5), longitude quarter 1.
        Assert.Equal(301S, MNReg)
        AssertAllQuantities(True)
        ' The nearest radiation station is more than 133 away: 98 minus the stations used.
        Assert.InRange(NStatGhFlag, 92S, 97S)
        Assert.InRange(NStatTaFlag, 3S, 6S)
    End Sub

    <Fact>
    Public Sub FarSouthernSiteTakesSatelliteAndZonalMeansShiftedBySixMonths()
        Dim table = MonthlyTable(-30.5, 24.5, -999, -99)
        Assert.Equal(0.0F, table.fd(0, 14))
        ' Terrain cell (-31, 24): 100 * 4 + 10 * 9; time-zone cell in the southern African block
        ' (UTC+2, where the longitude alone gives 2 - 1); KliZo zone IV, longitude quarter 3.
        Assert.Equal(490.0F, altitude)
        Assert.Equal(2.0F, IZZone)
        Assert.Equal(403S, MNReg)
        ' No radiation station within reach: the satellite value alone.
        Assert.Equal(90S, NStatGhFlag)
        Assert.True(ghi(0) > 2 * ghi(6))
        AssertAllQuantities(False)
        ' zonalmean_high_tt band -35..-30 in January (24.5), less 0.004 per metre above 200.
        Assert.Equal(23.34F, tti(0), 2)
        ' Zone IV's July row lands in January: ff 3.8 + 0.4, rr 25 + 15, rd 4 + 2, sd 290 + 40,
        ' td 9 + 5 less 0.004 per metre above 200.
        Assert.Equal(4.2F, ffi(0), 3)
        Assert.Equal(3.4F, ffi(6), 3)
        Assert.Equal(40S, rri(0))
        Assert.Equal(6S, rdi(0))
        Assert.Equal(330S, sdi(0))
        Assert.Equal(12.84F, tdi(0), 2)
        ' Wind direction has no zonal fallback.
        Assert.Equal(-999S, ddi(0))
    End Sub

    <Fact>
    Public Sub ColdFarSiteKeepsItsZonalDewPoints()
        ' Zone I at 75 N: the year's zonal dew points sum below -100, yet every month is valid.
        Dim table = MonthlyTable(75, 25, -999, -99)
        Assert.Equal(0.0F, table.fd(0, 14))
        AssertMonths(rhi, 20, 100)
        Assert.Equal(tdi.Take(12).Average(), tdi(12), 2)
    End Sub

    <Fact>
    Public Sub WmoStationOfType3TakesItsOwnValuesAndType10GetsInterpolated()
        Dim fileA = IO.Path.Combine(IO.Path.GetTempPath(), "telravik_sample_A.epw")
        Dim fileB = IO.Path.Combine(IO.Path.GetTempPath(), "telravik_sample_B.txt")
        ' Zuerich-Fluntern, type 3: radiation_8100, temperature_9605 and the other tables.
        Assert.Equal(1, get_meteo("66600", fileA, fileB, DataDir(), 0, 1))
        Assert.Equal(556.0F, altitude)
        Assert.Equal(New Single() {37.8F, 237.6F, 0.3F, 18.4F, -2.2F, 2.4F}, {ghi(0), ghi(6), tti(0), tti(6), tdi(0), ffi(0)})
        Assert.Equal(New Short() {67, 53, 9, 250}, {rri(0), sdi(0), rdi(0), ddi(0)})
        AssertAllQuantities(True)
        ' McCook, type 10, has no radiation and no 1996-2005 temperature of its own.
        Assert.Equal(1, get_meteo("725630", fileA, fileB, DataDir(), 0, 1))
        AssertMonths(ghi, 50, 350)
        AssertMonths(tti, -10, 30)
        Assert.NotEqual(99S, NStatGhFlag)
        Assert.InRange(NStatTaFlag, 1S, 6S)
    End Sub

End Class
