' Runs get_meteo_m on the sample data (data/) and checks the year of radiation that the generators
' of mngen (README, "Solar radiation generators") leave in the module globals.
Public Class RadiationGeneratorTests

    ''' <summary>
    ''' The Swiss (46.9 N 8.1 E) or the US site (40.3 N 99.6 W) through get_meteo_m, from STyp 0.
    ''' </summary>
    Private Shared Function Site(swiss As Boolean, Optional datapath As String = Nothing) As quavato_class1.f15_14s
        STyp = 0
        If datapath Is Nothing Then datapath = DataDir()
        If swiss Then Return get_meteo_m(46.9, 8.1, -999, -99, 0, 1996, 2005, datapath)
        Return get_meteo_m(40.3, -99.6, 700, -6, 0, 1996, 2005, datapath)
    End Function

    Private Shared Function FirstDay(m As Integer) As Integer
        Return tnr(m + 1, sy(m + 1))
    End Function

    <Fact>
    Public Sub HoursKeepTheMonthlyMeansAndTheirBoundsAtBothSites()
        For Each swiss In {True, False}
            Dim table = Site(swiss)
            Assert.Equal(0.0F, table.fd(0, 14))
            For m As Integer = 0 To 11
                Dim sum As Double = 0
                For dy As Integer = FirstDay(m) To FirstDay(m + 1) - 1
                    Sonne.SetDay(dy)
                    For h As Integer = 0 To 23
                        sum += Gh(dy, h)
                        Sonne.SetHour(h, True)
                        If sunpart = 0 Then Assert.Equal(0.0F, Gh(dy, h))
                        ' Clear-sky bound: Gcs, or Gcs scaled to the day on days clearer than it.
                        Assert.InRange(Gh(dy, h), 0.0F, Gcs(dy, h) * Math.Max(1.0F, ghdm(dy) / GHmaxDy(dy)) + 0.01F)
                        Assert.InRange(dh(dy, h), 0.0F, Gh(dy, h))
                        Assert.InRange(dh(dy, h) + bkz(dy, h) - Gh(dy, h), -0.01F, 0.01F)
                    Next h
                Next dy
                Assert.InRange(sum / (24 * (FirstDay(m + 1) - FirstDay(m))), 0.98 * ghi(m), 1.02 * ghi(m))
                ' Rows 9 (horizontal beam) and 10 (diffuse) of the table add up to the global.
                Assert.InRange(table.fd(9, m) + table.fd(10, m), 0.98 * ghi(m), 1.02 * ghi(m))
            Next m
        Next swiss
    End Sub

    <Fact>
    Public Sub DailyMeansPersistAndCloudCoverFollowsThem()
        Assert.Equal(0.0F, Site(True).fd(0, 14))
        ' Day-to-day deviations of the daily clearness from its monthly mean.
        Dim e(364) As Double
        For m As Integer = 0 To 11
            Dim n As Integer = FirstDay(m + 1) - FirstDay(m), mean As Double = 0
            For dy As Integer = FirstDay(m) To FirstDay(m + 1) - 1
                mean += ktdy(dy) / n
            Next dy
            For dy As Integer = FirstDay(m) To FirstDay(m + 1) - 1
                e(dy) = ktdy(dy) - mean
            Next dy
        Next m
        Dim c0, c1 As Double
        For dy As Integer = 0 To 363
            c0 += e(dy) ^ 2
            c1 += e(dy) * e(dy + 1)
        Next dy
        Assert.True(Math.Sqrt(c0 / 364) > 0.05)
        Assert.True(c1 > 0)
        ' Cloud cover in octas, on the 20 clearest days lower than on the 20 darkest.
        Dim days = Enumerable.Range(0, 365).OrderBy(Function(i) ktdy(i)).ToArray()
        Dim cloudOf = Function(dys As IEnumerable(Of Integer)) dys.Average(Function(i) Enumerable.Range(0, 24).Average(Function(h) bew(i, h)))
        For dy As Integer = 0 To 364
            For h As Integer = 0 To 23
                Assert.InRange(bew(dy, h), 0.0F, 8.0F)
            Next h
        Next dy
        Assert.True(cloudOf(days.Skip(345)) + 2 < cloudOf(days.Take(20)))
    End Sub

    <Fact>
    Public Sub IlluminanceAndSunshineFollowTheRadiation()
        Assert.Equal(0.0F, Site(False).fd(0, 14))
        For m As Integer = 0 To 11
            Dim sum As Double = 0
            For dy As Integer = FirstDay(m) To FirstDay(m + 1) - 1
                Sonne.SetDay(dy)
                For h As Integer = 0 To 23
                    Sonne.SetHour(h, True)
                    ' Luminous efficacy by day (sun above 5°, hourly clearness at least 0.1).
                    If hs > 5 * DGTORD And Gh(dy, h) >= 0.1 * Sonne.I0(dy) * sinhs * sunpart Then
                        Assert.InRange(ghlum(dy, h) / Gh(dy, h), 90.0F, 130.0F)
                    End If
                    ' Sunshine: a part of the hour with the sun up, in which the beam reaches 120 W/m².
                    Assert.InRange(sd(dy, h), 0.0F, sunpart)
                    Assert.True(Bm(dy, h) >= 120 * sd(dy, h) - 0.01)
                    sum += sd(dy, h)
                Next h
            Next dy
            Assert.InRange(sdic(m) - sum, -0.01, 0.01)
            Assert.True(sdic(m) > 0 And ghlumm(m) > 0)
        Next m
    End Sub

    <Fact>
    Public Sub SameInputGivesTheSameYear()
        Site(True)
        Dim first = {Gh.Clone(), dh.Clone(), bew.Clone(), ghlum.Clone(), sd.Clone()}
        Site(False)
        Site(True)
        Dim again = {Gh, dh, bew, ghlum, sd}
        For k As Integer = 0 To 4
            Assert.Equal(CType(first(k), Single(,)), again(k))
        Next k
    End Sub

    <Fact>
    Public Sub MissingOrShortCmTableGivesStatusMinus7()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "telravik_nocm")
        If IO.Directory.Exists(dir) Then IO.Directory.Delete(dir, True)
        IO.Directory.CreateDirectory(dir)
        Try
            For Each f In IO.Directory.GetFiles(DataDir())
                If IO.Path.GetFileName(f) <> "cmtable.rdm" Then IO.File.CreateSymbolicLink(IO.Path.Combine(dir, IO.Path.GetFileName(f)), f)
            Next f
            Assert.Equal(-7.0F, Site(True, dir & "/").fd(0, 14))
            IO.File.WriteAllBytes(IO.Path.Combine(dir, "cmtable.rdm"), New Byte(1007) {})
            Assert.Equal(-7.0F, Site(True, dir & "/").fd(0, 14))
        Finally
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

End Class
