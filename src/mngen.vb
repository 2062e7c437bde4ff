''' <summary>
''' Humidity and wind helpers, and the generators that Calculate calls to turn the interpolated
''' monthly values into one year of hours.
''' </summary>
Module mngen

    Public Const pi As Double = System.Math.PI

    ''' <summary>
    ''' Saturation vapour pressure over water in hPa at T °C, Magnus formula with the WMO (2008)
    ''' coefficients 6.112 hPa, 17.62 and 243.12 °C.
    ''' </summary>
    Public Function ep(ByVal T As Single) As Single
        ep = 6.112 * Exp(17.62 * T / (243.12 + T))
    End Function

    ''' <summary>
    ''' Dew point in °C from air temperature tt (°C) and relative humidity rh (%), the inverse of
    ''' rhcalc.
    ''' </summary>
    Public Function TdfRH(ByVal tt As Single, ByVal rh As Single) As Single
        Dim a As Double = Log(rh / 100) + 17.62 * tt / (243.12 + tt)
        TdfRH = 243.12 * a / (17.62 - a)
    End Function

    ''' <summary>
    ''' Fills the wet-bulb temperature tatf of every hour marked -990 from ta, rh and prs: the Tw
    ''' between the dew point and ta for which ep(Tw) - 0.000662 * prs * (ta - Tw) equals the vapour
    ''' pressure (psychrometer equation, ventilated psychrometer), found by bisection.
    ''' </summary>
    Public Sub Tpsychro()
        Dim i, h, k As Integer
        Dim e, lo, hi2, tw As Double
        For i = 0 To 365
            For h = 0 To 23
                If tatf(i, h) = -990 And ta(i, h) > -90 And rh(i, h) > 0 And prs(i, h) > 0 Then
                    e = rh(i, h) / 100 * ep(ta(i, h))
                    lo = ta(i, h) - 60
                    hi2 = ta(i, h)
                    For k = 1 To 40
                        tw = (lo + hi2) / 2
                        If ep(tw) - 0.000662 * prs(i, h) * (ta(i, h) - tw) > e Then hi2 = tw Else lo = tw
                    Next k
                    tatf(i, h) = (lo + hi2) / 2
                End If
            Next h
        Next i
    End Sub

    ''' <summary>
    ''' Shares of the wind from N, E, S and W. Each hour's direction dd (degrees, wind coming from)
    ''' is split into its north-south and east-west parts, |cos| and |sin| normalised to a sum of 1
    ''' (FFaNh, FFaEh, FFaSh, FFaWh; all 0 in calm hours or without a direction). The monthly shares
    ''' FFAN, FFAE, FFAS, FFAW are the means of the hourly ones weighted by ff; index 12 is the year.
    ''' </summary>
    Public Sub winddir_proportion()
        Dim m, dm, i, h As Integer
        Dim c, s, w As Double
        Dim sumw(12) As Double
        For m = 0 To 12
            FFAN(m) = 0 : FFAE(m) = 0 : FFAS(m) = 0 : FFAW(m) = 0
        Next m
        For m = 0 To 11
            For dm = 0 To DaysPerMonth(m) - 1
                i = dm + tnr(m + 1, sy(m + 1))
                For h = 0 To 23
                    FFaNh(i, h) = 0 : FFaEh(i, h) = 0 : FFaSh(i, h) = 0 : FFaWh(i, h) = 0
                    If ff(i, h) > 0 And dd(i, h) > 0 And dd(i, h) <= 360 Then
                        c = Cos(dd(i, h) * pi / 180)
                        s = Sin(dd(i, h) * pi / 180)
                        w = Abs(c) + Abs(s)
                        If c > 0 Then FFaNh(i, h) = c / w Else FFaSh(i, h) = -c / w
                        If s > 0 Then FFaEh(i, h) = s / w Else FFaWh(i, h) = -s / w
                        For Each k As Integer In {m, 12}
                            FFAN(k) += ff(i, h) * FFaNh(i, h)
                            FFAE(k) += ff(i, h) * FFaEh(i, h)
                            FFAS(k) += ff(i, h) * FFaSh(i, h)
                            FFAW(k) += ff(i, h) * FFaWh(i, h)
                            sumw(k) += ff(i, h)
                        Next k
                    End If
                Next h
            Next dm
        Next m
        For m = 0 To 12
            If sumw(m) > 0 Then
                FFAN(m) /= sumw(m) : FFAE(m) /= sumw(m) : FFAS(m) /= sumw(m) : FFAW(m) /= sumw(m)
            End If
        Next m
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Radiation: daily and hourly global, diffuse and beam, cloud cover, illuminance, sunshine
    ' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' Reads CMTabName (datadir & "cmtable.rdm") into CMx: 5 records of 252 Single, record k + 1
    ''' for the class of monthly mean clearness index 0.3 + 0.1 k. A record holds the quantiles at
    ''' p = (j + 0.5) / 252 of the daily clearness index distribution of Bendt, Collares-Pereira
    ''' and Rabl (1981) for that monthly mean (tools/datamaker makes the file). A missing or short
    ''' file sets NotPossFlag = -1.
    ''' </summary>
    Public Sub CM_read()
        Dim fn, k, j As Short
        Dim zeile(251) As Single
        If Not System.IO.File.Exists(CMTabName) Then
            NotPossFlag = -1
            Exit Sub
        End If
        If FileLen(CMTabName) < 5 * 1008 Then
            NotPossFlag = -1
            Exit Sub
        End If
        fn = FreeFile()
        ' 1008 bytes = 252 Singles, one record per class.
        FileOpen(fn, CMTabName, OpenMode.Random, OpenAccess.Read, , 1008)
        For k = 0 To 4
            FileGet(fn, zeile, k + 1, False)
            For j = 0 To 251
                CMx(k, j) = zeile(j)
            Next j
        Next k
        FileClose(fn)
    End Sub

    ''' <summary>
    ''' Daily means ghdm (W/m²) and clearness indices ktdy = ghdm / ghexdy. Each day's clearness is
    ''' drawn from the CMx quantiles of the month's class (interpolated between the two nearest
    ''' classes of ghi / ghex) through a Gaussian AR(1) with lag-1 correlation 0.3, the persistence
    ''' of daily clearness found by Graham, Hollands and Unny (1988), mapped to a probability by
    ''' the normal distribution. Each month is then scaled to ghi(m); Sonne.GHmaxMaxEsra cuts days
    ''' above their clear-sky daily sum and the scaling repeats on the rest. A month the clear sky
    ''' cannot reach keeps its reachable mean in ghi(m). Rnd restarts from RandomSeed.
    ''' </summary>
    Public Sub KTdGenCs()
        Dim m, k0, j0, it As Short
        Dim kbar, cpos, wk, pos, wj, kt, x, f As Double
        Dim tgt(11) As Single
        Dim fertig As Boolean
        If NotPossFlag Then Exit Sub
        For m = 0 To 11
            If ghi(m) < 0 Then
                NotPossFlag = -1
                Exit Sub
            End If
        Next m
        Rnd(-RandomSeed)
        x = 0
        For m = 0 To 11
            tgt(m) = ghi(m)
            If ghex(m) > 0 Then kbar = ghi(m) / ghex(m) Else kbar = 0
            cpos = (kbar - 0.3) / 0.1
            If cpos < 0 Then cpos = 0
            If cpos > 4 Then cpos = 4
            k0 = Int(cpos)
            If k0 > 3 Then k0 = 3
            wk = cpos - k0
            dpm = DaysPerMonth(m)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                x = 0.3 * x + Sqrt(1 - 0.3 ^ 2) * Gauss()
                pos = NormCdf(x) * 252 - 0.5
                If pos < 0 Then pos = 0
                If pos > 251 Then pos = 251
                j0 = Int(pos)
                If j0 > 250 Then j0 = 250
                wj = pos - j0
                kt = (1 - wk) * ((1 - wj) * CMx(k0, j0) + wj * CMx(k0, j0 + 1)) + _
                    wk * ((1 - wj) * CMx(k0 + 1, j0) + wj * CMx(k0 + 1, j0 + 1))
                If ghi(m) > 0 Then ghdm(dofy) = kt * ghexdy(dofy) Else ghdm(dofy) = 0
            Next dofm
        Next m
        For it = 1 To 40
            For m = 0 To 11
                If GhdmMean(m) > 0 Then
                    f = tgt(m) / GhdmMean(m)
                    For dofm = 0 To DaysPerMonth(m) - 1
                        dofy = dofm + tnr(m + 1, sy(m + 1))
                        ghdm(dofy) = ghdm(dofy) * f
                    Next dofm
                End If
            Next m
            ' Cuts days above the clear-sky daily sum; it lowers ghi too, which is set back.
            GHmaxMaxEsra()
            fertig = True
            For m = 0 To 11
                If Abs(GhdmMean(m) - tgt(m)) > 0.001 * tgt(m) Then fertig = False
                ghi(m) = tgt(m)
            Next m
            If fertig Then Exit For
        Next it
        For m = 0 To 11
            If Abs(GhdmMean(m) - tgt(m)) > 0.01 * tgt(m) Then ghi(m) = GhdmMean(m)
            For dofm = 0 To DaysPerMonth(m) - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                If ghexdy(dofy) > 0 Then ktdy(dofy) = ghdm(dofy) / ghexdy(dofy) Else ktdy(dofy) = 0
            Next dofm
        Next m
    End Sub

    ''' <summary>
    ''' The day's mean profile ghmp: the clear-sky hours Gcs scaled to the day's mean ghdm.
    ''' </summary>
    Public Sub KThGenSODA_mp_v2()
        Dim m As Short
        For m = 0 To 11
            For dofm = 0 To DaysPerMonth(m) - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                If ghdm(dofy) < 0 Then
                    NotPossFlag = -1
                    Exit Sub
                End If
                For hi = 0 To 23
                    If GHmaxDy(dofy) > 0 Then ghmp(dofy, hi) = Gcs(dofy, hi) * ghdm(dofy) / GHmaxDy(dofy) Else ghmp(dofy, hi) = 0
                Next hi
            Next dofm
        Next m
    End Sub

    ''' <summary>
    ''' Hourly global Gh: the mean profile ghmp plus an AR(1) deviation of the hourly clearness
    ''' index after the TAG model of Aguiar and Collares-Pereira (1992): lag-1 correlation 0.148 +
    ''' 0.356 kt and standard deviation 0.32 exp(-50 (kt - 0.4)²) + 0.002 for the day's kt, so it is
    ''' largest on days of broken cloud. Each hour stays between a clearness of 0.05 and its
    ''' clear-sky bound (Gcs, or ghmp on days clearer than Gcs); then the day is brought back to its mean ghdm, scaled down
    ''' or raised in proportion to each hour's room below its bound.
    ''' </summary>
    Public Sub KThGenSODA_hv_v2()
        Dim m As Short
        Dim gmax(23) As Single
        Dim phi, sig, y, s, room As Double
        For m = 0 To 11
            For dofm = 0 To DaysPerMonth(m) - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                SetDay(dofy)
                phi = 0.148 + 0.356 * ktdy(dofy)
                sig = 0.32 * Exp(-50 * (ktdy(dofy) - 0.4) ^ 2) + 0.002
                y = Gauss()
                For hi = 0 To 23
                    SetHour(hi, True)
                    gmax(hi) = Max(Gcs(dofy, hi), ghmp(dofy, hi))
                    Gh(dofy, hi) = 0
                    If ghmp(dofy, hi) > 0 Then
                        y = phi * y + Sqrt(1 - phi ^ 2) * Gauss()
                        ' At least the clearness 0.05 (Kmin of Bendt et al. 1981), or ghmp if lower.
                        Gh(dofy, hi) = Min(gmax(hi), Max(Min(ghmp(dofy, hi), 0.05 * I0(dofy) * sinhs * sunpart), _
                            ghmp(dofy, hi) + sig * y * I0(dofy) * sinhs * sunpart))
                    End If
                Next hi
                ' Back to the day's mean: scaled down, or raised into each hour's room below its bound.
                s = 0 : room = 0
                For hi = 0 To 23
                    s = s + Gh(dofy, hi)
                    room = room + gmax(hi) - Gh(dofy, hi)
                Next hi
                For hi = 0 To 23
                    If s > 24 * ghdm(dofy) Then
                        Gh(dofy, hi) = Gh(dofy, hi) * 24 * ghdm(dofy) / s
                    ElseIf room > 0 Then
                        Gh(dofy, hi) = Gh(dofy, hi) + (gmax(hi) - Gh(dofy, hi)) * (24 * ghdm(dofy) - s) / room
                    End If
                Next hi
            Next dofm
        Next m
    End Sub

    ''' <summary>
    ''' Diffuse dh and beam normal Bm from Gh with the hourly diffuse fraction of Erbs, Klein and
    ''' Duffie (1982) on kt = Gh / (I0 sinhs); Bm = (Gh - dh) / sinhs is capped by Sonne.Beam_max,
    ''' and dh takes the rest, so dh + bkz = Gh with the horizontal beam bkz = Bm sinhs. Daily means
    ''' dhday, bmday; monthly means DhMonth, BmMonth, bkmonth, index 12 the mean of the months.
    ''' </summary>
    Public Sub DiffuseBeam2()
        Dim m As Short
        Dim kt, fd As Double
        Dim bkday As Single
        For m = 0 To 12
            DhMonth(m) = 0 : BmMonth(m) = 0 : bkmonth(m) = 0
        Next m
        For m = 0 To 11
            dpm = DaysPerMonth(m)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                SetDay(dofy)
                dhday(dofy) = 0 : bmday(dofy) = 0 : bkday = 0
                For hi = 0 To 23
                    If Gh(dofy, hi) < 0 Then
                        NotPossFlag = -1
                        Exit Sub
                    End If
                    SetHour(hi, True)
                    dh(dofy, hi) = 0 : Bm(dofy, hi) = 0 : bkz(dofy, hi) = 0
                    If Gh(dofy, hi) > 0 And sinhs > 0 Then
                        kt = Gh(dofy, hi) / (I0(dofy) * sinhs * sunpart)
                        If kt <= 0.22 Then
                            fd = 1 - 0.09 * kt
                        ElseIf kt <= 0.8 Then
                            fd = 0.9511 - 0.1604 * kt + 4.388 * kt ^ 2 - 16.638 * kt ^ 3 + 12.336 * kt ^ 4
                        Else
                            fd = 0.165
                        End If
                        Bm(dofy, hi) = Min((1 - fd) * Gh(dofy, hi) / sinhs, Beam_max(sinhs))
                        bkz(dofy, hi) = Bm(dofy, hi) * sinhs
                        dh(dofy, hi) = Gh(dofy, hi) - bkz(dofy, hi)
                    End If
                    dhday(dofy) = dhday(dofy) + dh(dofy, hi) / 24
                    bmday(dofy) = bmday(dofy) + Bm(dofy, hi) / 24
                    bkday = bkday + bkz(dofy, hi) / 24
                Next hi
                DhMonth(m) = DhMonth(m) + dhday(dofy) / dpm
                BmMonth(m) = BmMonth(m) + bmday(dofy) / dpm
                bkmonth(m) = bkmonth(m) + bkday / dpm
            Next dofm
            DhMonth(12) = DhMonth(12) + DhMonth(m) / 12
            BmMonth(12) = BmMonth(12) + BmMonth(m) / 12
            bkmonth(12) = bkmonth(12) + bkmonth(m) / 12
        Next m
    End Sub

    ''' <summary>
    ''' Cloud cover bew in whole octas from each daylight hour's Gh / Gcs with the relation of
    ''' Kasten and Czeplak (1980), Gh / Gcs = 1 - 0.75 (N / 8)^3.4, solved for N. Night hours take
    ''' the value interpolated linearly between the last and the next daylight hour (over the year's
    ''' end too). Monthly means bgi, index 12 the mean of the months.
    ''' </summary>
    Public Sub CloudFactor()
        Dim m As Short
        Dim n, k, k1, ka, kb, j As Integer
        Dim r As Double
        n = tnr(13, sy(13)) * 24
        Dim okt(n - 1) As Single
        Dim hell(n - 1) As Boolean
        k1 = -1
        For m = 0 To 11
            For dofm = 0 To DaysPerMonth(m) - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                For hi = 0 To 23
                    If Gh(dofy, hi) < 0 Then
                        NotPossFlag = -1
                        Exit Sub
                    End If
                    k = dofy * 24 + hi
                    If Gcs(dofy, hi) > 0 Then
                        r = Gh(dofy, hi) / Gcs(dofy, hi)
                        If r >= 1 Then
                            okt(k) = 0
                        ElseIf r <= 0.25 Then
                            okt(k) = 8
                        Else
                            okt(k) = 8 * ((1 - r) / 0.75) ^ (1 / 3.4)
                        End If
                        hell(k) = True
                        k1 = k
                    End If
                Next hi
            Next dofm
        Next m
        If k1 < 0 Then
            NotPossFlag = -1
            Exit Sub
        End If
        ' Walks once around the year from the last daylight hour, filling each dark gap.
        ka = k1
        For j = 1 To n
            k = (k1 + j) Mod n
            If hell(k) Then
                kb = k
                For j2 As Integer = 1 To (kb - ka + n) Mod n - 1
                    okt((ka + j2) Mod n) = okt(ka) + (okt(kb) - okt(ka)) * j2 / ((kb - ka + n) Mod n)
                Next j2
                If kb = ka Then
                    For j2 As Integer = 1 To n - 1
                        okt((ka + j2) Mod n) = okt(ka)
                    Next j2
                End If
                ka = kb
            End If
        Next j
        For m = 0 To 12
            bgi(m) = 0
        Next m
        For m = 0 To 11
            dpm = DaysPerMonth(m)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                For hi = 0 To 23
                    bew(dofy, hi) = Math.Round(okt(dofy * 24 + hi))
                    bgi(m) = bgi(m) + bew(dofy, hi) / (24 * dpm)
                Next hi
            Next dofm
            bgi(12) = bgi(12) + bgi(m) / 12
        Next m
    End Sub

    ''' <summary>
    ''' Global and diffuse illuminance ghlum, dhlum in lux from Gh and dh with the luminous
    ''' efficacy model of Perez, Ineichen, Seals, Michalsky and Stewart (1990): a + b W + c cos Z +
    ''' d ln(Δ) for the sky clearness class ε, with the brightness Δ = dh m / I0 (m the relative
    ''' optical air mass) and the precipitable water W = exp(0.07 Td - 0.075) cm from the dew point
    ''' (tatp, or the month's tdi where tatp is unset). Monthly means ghlumm, dhlumm, index 12 the
    ''' mean of the months.
    ''' </summary>
    Public Sub SkyLuminance()
        Dim m, c As Short
        Dim zen, eps, delta, w, td As Double
        ' Perez et al. (1990), one row per ε class: global a, b, c, d, then diffuse a, b, c, d.
        Dim pk(,) As Double = { _
            {96.63, -0.47, 11.5, -9.16, 97.24, -0.46, 12.0, -8.91}, _
            {107.54, 0.79, 1.79, -1.19, 107.22, 1.15, 0.59, -3.95}, _
            {98.73, 0.7, 4.4, -6.95, 104.97, 2.96, -5.53, -8.77}, _
            {92.72, 0.56, 8.36, -8.31, 102.39, 5.59, -13.95, -13.9}, _
            {86.73, 0.98, 7.1, -10.94, 100.71, 5.94, -22.75, -23.74}, _
            {88.34, 1.39, 6.06, -7.6, 106.42, 3.83, -36.15, -28.83}, _
            {78.63, 1.47, 4.93, -11.37, 141.88, 1.9, -53.24, -14.03}, _
            {99.65, 1.86, -4.46, -3.15, 152.23, 0.35, -45.27, -7.98}}
        Dim epsgr() As Double = {1.065, 1.23, 1.5, 1.95, 2.8, 4.5, 6.2}
        For m = 0 To 12
            ghlumm(m) = 0 : dhlumm(m) = 0
        Next m
        For m = 0 To 11
            dpm = DaysPerMonth(m)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                SetDay(dofy)
                For hi = 0 To 23
                    If Gh(dofy, hi) < 0 Or dh(dofy, hi) < 0 Then
                        NotPossFlag = -1
                        Exit Sub
                    End If
                    SetHour(hi, True)
                    ghlum(dofy, hi) = 0 : dhlum(dofy, hi) = 0
                    If Gh(dofy, hi) > 0 And dh(dofy, hi) > 0 And hs > 0 Then
                        zen = pi / 2 - hs
                        eps = ((dh(dofy, hi) + Bm(dofy, hi)) / dh(dofy, hi) + 1.041 * zen ^ 3) / (1 + 1.041 * zen ^ 3)
                        c = 0
                        While c < 7 AndAlso eps >= epsgr(c)
                            c = c + 1
                        End While
                        delta = dh(dofy, hi) / sunpart * (am / airmass) / I0(dofy)
                        td = tatp(dofy, hi)
                        If td < -90 Then td = tdi(m)
                        w = Exp(0.07 * td - 0.075)
                        ghlum(dofy, hi) = Gh(dofy, hi) * (pk(c, 0) + pk(c, 1) * w + pk(c, 2) * sinhs + pk(c, 3) * Log(delta))
                        dhlum(dofy, hi) = dh(dofy, hi) * (pk(c, 4) + pk(c, 5) * w + pk(c, 6) * sinhs + pk(c, 7) * Log(delta))
                    End If
                    ghlumm(m) = ghlumm(m) + ghlum(dofy, hi) / (24 * dpm)
                    dhlumm(m) = dhlumm(m) + dhlum(dofy, hi) / (24 * dpm)
                Next hi
            Next dofm
            ghlumm(12) = ghlumm(12) + ghlumm(m) / 12
            dhlumm(12) = dhlumm(12) + dhlumm(m) / 12
        Next m
    End Sub

    ''' <summary>
    ''' Sunshine sd: the part of each hour in which the beam normal reaches 120 W/m² (WMO). Within
    ''' the hour the sun is taken as either clear, with the clear-sky beam (Gcs - gdif) / sinhs, or
    ''' hidden, so the sunny part is Bm over that clear beam, at most the part of the hour the sun
    ''' is up; 0 where the clear beam stays under 120 W/m². Monthly sums sdic in hours.
    ''' </summary>
    Public Sub sunshine_Gen()
        Dim m As Short
        Dim bcl As Double
        For m = 0 To 11
            sdic(m) = 0
            For dofm = 0 To DaysPerMonth(m) - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                SetDay(dofy)
                For hi = 0 To 23
                    If Bm(dofy, hi) < 0 Then
                        NotPossFlag = -1
                        Exit Sub
                    End If
                    SetHour(hi, True)
                    sd(dofy, hi) = 0
                    If Bm(dofy, hi) > 0 And sinhs > 0 And sunpart > 0 Then
                        ' Clear-sky beam normal while the sun is up (Gcs holds it times sunpart).
                        bcl = (Gcs(dofy, hi) - gdif(dofy, hi)) / (sinhs * sunpart)
                        If bcl >= 120 Then sd(dofy, hi) = Min(sunpart, Bm(dofy, hi) / bcl)
                    End If
                    sdic(m) = sdic(m) + sd(dofy, hi)
                Next hi
            Next dofm
        Next m
    End Sub

    ''' <summary>
    ''' Standard normal distribution function, Zelen and Severo (Abramowitz and Stegun 26.2.17).
    ''' </summary>
    Private Function NormCdf(ByVal x As Double) As Double
        Dim t As Double = 1 / (1 + 0.2316419 * Abs(x))
        Dim q As Double = Exp(-x * x / 2) / Sqrt(2 * pi) * t * (0.31938153 + t * (-0.356563782 + _
            t * (1.781477937 + t * (-1.821255978 + t * 1.330274429))))
        If x >= 0 Then NormCdf = 1 - q Else NormCdf = q
    End Function

    ''' <summary>
    ''' Mean of ghdm over the days of month m.
    ''' </summary>
    Private Function GhdmMean(ByVal m As Short) As Double
        Dim i As Short
        Dim s As Double = 0
        For i = 0 To DaysPerMonth(m) - 1
            s = s + ghdm(i + tnr(m + 1, sy(m + 1)))
        Next i
        GhdmMean = s / DaysPerMonth(m)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Temperature, wind, precipitation, humidity, pressure and long-wave radiation
    ' ---------------------------------------------------------------------------------------

    ' Month (0 to 11) of each day of the year, filled by DayTable.
    Private dmon(365) As Short
    ' Per day, filled by SunDays: the day's length in hours, TimeOffSet (solar time minus clock
    ' time, hours) and the daily extraterrestrial irradiation relative to the year's highest.
    Private dlen(365), doff(365), h0rel(365) As Single

    ''' <summary>
    ''' Fills dmon for the days as reset_params walks them, dofy = tnr(m + 1, sy(m + 1)) + dofm, and
    ''' returns their number (365, or 366 in a leap year).
    ''' </summary>
    Private Function DayTable() As Short
        Dim m, dm, n As Short
        n = 0
        For m = 0 To 11
            For dm = 0 To DaysPerMonth(m) - 1
                dmon(dm + tnr(m + 1, sy(m + 1))) = m
                n += 1
            Next dm
        Next m
        DayTable = n
    End Function

    Private Sub SunDays(ByVal nd As Short)
        Dim i As Short
        Dim w, qmax As Single
        qmax = 0
        For i = 0 To nd - 1
            Sonne.SetDay(i)
            w = Sonne.Wss()
            dlen(i) = 24 * w / pi
            doff(i) = TimeOffSet
            ' Daily extraterrestrial irradiation on the horizontal, up to a constant factor.
            h0rel(i) = w * sinphi * sindec + cosphi * cosdec * Sin(w)
            If h0rel(i) > qmax Then qmax = h0rel(i)
        Next i
        For i = 0 To nd - 1
            If qmax > 0 Then h0rel(i) = h0rel(i) / qmax Else h0rel(i) = 0
        Next i
    End Sub

    ''' <summary>
    ''' A daily curve whose mean over each month equals v(m): straight lines between nodes in the
    ''' middle of the months (December and January joined across the new year), the nodes
    ''' corrected until every month keeps its mean within 0.001.
    ''' </summary>
    Private Function MonthCurve(ByVal v() As Single, ByVal nd As Short) As Single()
        Dim c(365), nod(11), pos(11), er As Single
        Dim s(11) As Double
        Dim m, i, it As Short
        Dim p0, p1, v0, v1 As Single
        For m = 0 To 11
            nod(m) = v(m)
            pos(m) = tnr(m + 1, sy(m + 1)) + (DaysPerMonth(m) - 1) / 2
        Next m
        For it = 1 To 60
            For i = 0 To nd - 1
                If i < pos(0) Then
                    p0 = pos(11) - nd : v0 = nod(11) : p1 = pos(0) : v1 = nod(0)
                ElseIf i >= pos(11) Then
                    p0 = pos(11) : v0 = nod(11) : p1 = pos(0) + nd : v1 = nod(0)
                Else
                    m = dmon(i)
                    If i < pos(m) Then m -= 1
                    p0 = pos(m) : v0 = nod(m) : p1 = pos(m + 1) : v1 = nod(m + 1)
                End If
                c(i) = v0 + (v1 - v0) * (i - p0) / (p1 - p0)
            Next i
            For m = 0 To 11 : s(m) = 0 : Next m
            For i = 0 To nd - 1 : s(dmon(i)) += c(i) : Next i
            er = 0
            For m = 0 To 11
                s(m) = v(m) - s(m) / DaysPerMonth(m)
                nod(m) += s(m)
                er = Max(er, Abs(s(m)))
            Next m
            If er < 0.001 Then Exit For
        Next it
        MonthCurve = c
    End Function

    ''' <summary>
    ''' Daily means for TaGenDay2 (tie False) and TaGenDay3 (tie True): the curve through the
    ''' monthly tti plus a first-order autoregressive anomaly (lag-one correlation 0.7, spread
    ''' 0.8 + 3·|sin latitude| K). With tie, half the spread stays random and the rest follows the
    ''' day's clearness against its month (ktdy standardised), with the sign of 2·h0rel − 1: clear
    ''' days warmer while the sun is strong, colder while it is weak. The months are then brought
    ''' back to tti. Each day's range tamaxday − taminday follows Bristow & Campbell (1984),
    ''' Tt/A = 1 − exp(−B·ΔT^C) with B = 0.004, C = 2.4, solved for ΔT with the day's ktdy over the
    ''' year's highest as Tt/A (0.5 without clearness, at most 0.95), times 0.4 + 0.6·h0rel so that
    ''' weak sun gives smaller ranges; at least 1 K.
    ''' </summary>
    Private Sub TaDays(ByVal tie As Boolean)
        Const phi As Single = 0.7
        Dim nd, i, m As Short
        Dim sig, a, z, kmax, rel, rng As Single
        Dim km(11), ks(11), r(11) As Single
        Dim base(), corr() As Single
        nd = DayTable()
        For m = 0 To 11
            If tti(m) < -90 Then NotPossFlag = -1 : Exit Sub
        Next m
        Rnd(-1)
        Randomize(RandomSeed)
        SunDays(nd)
        sig = 0.8 + 3 * Abs(Sin(latrad))
        kmax = 0
        For m = 0 To 11 : km(m) = 0 : ks(m) = 0 : r(m) = 0 : Next m
        For i = 0 To nd - 1
            km(dmon(i)) += Max(ktdy(i), 0) / DaysPerMonth(dmon(i))
            If ktdy(i) > kmax Then kmax = ktdy(i)
        Next i
        For i = 0 To nd - 1
            ks(dmon(i)) += (Max(ktdy(i), 0) - km(dmon(i))) ^ 2 / DaysPerMonth(dmon(i))
        Next i
        base = MonthCurve(tti, nd)
        a = sig * Gauss()
        If tie Then a = a / 2
        For i = 0 To nd - 1
            m = dmon(i)
            If tie Then
                a = phi * a + 0.5 * sig * Sqrt(1 - phi * phi) * Gauss()
                If ks(m) > 0.000001 Then z = (Max(ktdy(i), 0) - km(m)) / Sqrt(ks(m)) Else z = 0
                taday(i) = base(i) + a + 0.8 * sig * (2 * h0rel(i) - 1) * z
            Else
                a = phi * a + sig * Sqrt(1 - phi * phi) * Gauss()
                taday(i) = base(i) + a
            End If
            r(m) += taday(i) / DaysPerMonth(m)
        Next i
        For m = 0 To 11 : r(m) = tti(m) - r(m) : Next m
        corr = MonthCurve(r, nd)
        For i = 0 To nd - 1
            taday(i) += corr(i)
            If kmax > 0 Then rel = Min(Max(ktdy(i), 0) / kmax, 0.95) Else rel = 0.5
            rng = (-Log(1 - rel) / 0.004) ^ (1 / 2.4) * (0.4 + 0.6 * h0rel(i))
            If rng < 1 Then rng = 1
            taminday(i) = taday(i) - rng / 2
            tamaxday(i) = taday(i) + rng / 2
        Next i
    End Sub

    ''' <summary>
    ''' Daily mean, minimum and maximum temperature with a random day-to-day anomaly (see TaDays).
    ''' </summary>
    Public Sub TaGenDay2()
        TaDays(False)
    End Sub

    ''' <summary>
    ''' As TaGenDay2, but the anomaly is tied to the day's clearness ktdy (see TaDays).
    ''' </summary>
    Public Sub TaGenDay3()
        TaDays(True)
    End Sub

    ''' <summary>
    ''' Temperature at solar time t (hours from the start of day i) after Parton & Logan (1981):
    ''' from the minimum, c = −0.17 h after sunrise, a sine up to the maximum a = 1.86 h after
    ''' solar noon and on to sunset; at night an exponential decay (b = 2.2) to the next day's
    ''' minimum. The year is closed into a ring. dl is the day length, kept within 4 to 20 h.
    ''' </summary>
    Private Function PLTemp(ByVal i As Short, ByVal t As Single, ByVal nd As Short, ByVal tn() As Single, ByVal tx() As Single, ByVal dl() As Single) As Single
        Const a As Single = 1.86, b As Single = 2.2, c As Single = -0.17
        Dim j As Short
        Dim tsn, z As Single
        If t < 12 - dl(i) / 2 + c Then
            If i = 0 Then i = nd - 1 Else i -= 1
            t += 24
        End If
        If i = nd - 1 Then j = 0 Else j = i + 1
        If t > 36 - dl(j) / 2 + c Then
            i = j
            t -= 24
            If i = nd - 1 Then j = 0 Else j = i + 1
        End If
        If t <= 12 + dl(i) / 2 Then
            PLTemp = tn(i) + (tx(i) - tn(i)) * Sin(pi * (t - 12 + dl(i) / 2 - c) / (dl(i) + 2 * a))
        Else
            tsn = tn(i) + (tx(i) - tn(i)) * Sin(pi * (dl(i) - c) / (dl(i) + 2 * a))
            z = 24 - dl(j) / 2 - dl(i) / 2 + c
            PLTemp = (tn(j) - tsn * Exp(-b) + (tsn - tn(j)) * Exp(-b * (t - 12 - dl(i) / 2) / z)) / (1 - Exp(-b))
        End If
    End Function

    ''' <summary>
    ''' Hourly ta from taday, taminday and tamaxday along the Parton & Logan curve (PLTemp), the
    ''' hour hi taken at solar time hi + 1 + TimeOffSet as Sonne.SetHour does. Each day's minimum
    ''' and maximum are moved together until the day's mean is taday within 0.005 K. Then taday,
    ''' taminday and tamaxday from the hours, and per month as ReadDry3: tamindm and tamaxdm
    ''' (means of the daily minima and maxima), minti and maxti (the month's extremes).
    ''' </summary>
    Public Sub TaGenHour2()
        Dim nd, i, h, m, it, dm As Short
        Dim tn(365), tx(365), dl(365) As Single
        Dim s, er As Single
        nd = DayTable()
        For i = 0 To nd - 1
            If taday(i) < -90 Or tamaxday(i) < taminday(i) Then NotPossFlag = -1 : Exit Sub
        Next i
        SunDays(nd)
        For i = 0 To nd - 1
            dl(i) = Min(Max(dlen(i), 4), 20)
            tn(i) = taminday(i)
            tx(i) = tamaxday(i)
        Next i
        For it = 1 To 100
            er = 0
            For i = 0 To nd - 1
                s = 0
                For h = 0 To 23
                    ta(i, h) = PLTemp(i, h + 1 + doff(i), nd, tn, tx, dl)
                    s += ta(i, h) / 24
                Next h
                s = taday(i) - s
                tn(i) += s
                tx(i) += s
                er = Max(er, Abs(s))
            Next i
            If er < 0.005 Then Exit For
        Next it
        For i = 0 To nd - 1
            taday(i) = 0
            taminday(i) = ta(i, 0)
            tamaxday(i) = ta(i, 0)
            For h = 0 To 23
                taday(i) += ta(i, h) / 24
                If ta(i, h) < taminday(i) Then taminday(i) = ta(i, h)
                If ta(i, h) > tamaxday(i) Then tamaxday(i) = ta(i, h)
            Next h
        Next i
        For m = 0 To 11
            tamindm(m) = 0
            tamaxdm(m) = 0
            minti(m) = 50
            maxti(m) = -50
            For dm = 0 To DaysPerMonth(m) - 1
                i = dm + tnr(m + 1, sy(m + 1))
                If taminday(i) < minti(m) Then minti(m) = taminday(i)
                If tamaxday(i) > maxti(m) Then maxti(m) = tamaxday(i)
                tamindm(m) += taminday(i)
                tamaxdm(m) += tamaxday(i)
            Next dm
            tamindm(m) = tamindm(m) / DaysPerMonth(m)
            tamaxdm(m) = tamaxdm(m) / DaysPerMonth(m)
        Next m
    End Sub

    ''' <summary>
    ''' Hourly wind speed ff from a Weibull distribution: shape k = 0.94·√ffi(m) after Justus et
    ''' al. (1978), kept within 1.2 to 3, scale ffi(m)·gamma_k(k). Two normal components with
    ''' lag-one correlation 0.9 from hour to hour give E = (x² + y²)/2, exponential with mean 1,
    ''' so that scale·E^(1/k) is Weibull. A diurnal factor 1 + 0.25·cos puts the maximum at 15 h
    ''' solar time. Hours below 0.5 m/s (or a quarter of ffi) are calm, 0. Each month is scaled
    ''' to its mean ffi(m).
    ''' </summary>
    Public Sub WindGen()
        Const phi As Single = 0.9
        Dim nd, i, h, m As Short
        Dim x, y, k, c As Single
        Dim s(11) As Double
        nd = DayTable()
        For m = 0 To 11
            If ffi(m) < 0 Then NotPossFlag = -1 : Exit Sub
            s(m) = 0
        Next m
        Rnd(-1)
        Randomize(RandomSeed + 1)
        SunDays(nd)
        x = Gauss()
        y = Gauss()
        For i = 0 To nd - 1
            m = dmon(i)
            k = Min(Max(0.94 * Sqrt(ffi(m)), 1.2), 3)
            c = ffi(m) * gamma_k(k)
            For h = 0 To 23
                x = phi * x + Sqrt(1 - phi * phi) * Gauss()
                y = phi * y + Sqrt(1 - phi * phi) * Gauss()
                ff(i, h) = c * ((x * x + y * y) / 2) ^ (1 / k) * (1 + 0.25 * Cos(pi * (h + 1 + doff(i) - 15) / 12))
                If ff(i, h) < Min(0.5, 0.25 * ffi(m)) Then ff(i, h) = 0
                s(m) += ff(i, h)
            Next h
        Next i
        For i = 0 To nd - 1
            m = dmon(i)
            For h = 0 To 23
                If s(m) > 0 Then ff(i, h) = ff(i, h) * ffi(m) * DaysPerMonth(m) * 24 / s(m)
            Next h
        Next i
    End Sub

    ''' <summary>
    ''' Hourly wind direction dd in whole degrees 1 to 360: ddi(m) plus a first-order
    ''' autoregressive deviation (lag-one correlation 0.95 from hour to hour, spread 60°). Where
    ''' ddi(m) is negative (-999, no station) a random walk of 20° per hour, so no direction
    ''' prevails. Calm hours (ff = 0) get 0.
    ''' </summary>
    Public Sub WindDir()
        Const phi As Single = 0.95
        Dim nd, i, h, m As Short
        Dim x, w, ang As Single
        nd = DayTable()
        Rnd(-1)
        Randomize(RandomSeed + 2)
        x = 60 * Gauss()
        w = 360 * Rnd()
        For i = 0 To nd - 1
            m = dmon(i)
            For h = 0 To 23
                x = phi * x + 60 * Sqrt(1 - phi * phi) * Gauss()
                w = w + 20 * Gauss()
                If ff(i, h) <= 0 Then
                    dd(i, h) = 0
                Else
                    If ddi(m) >= 0 Then ang = ddi(m) + x Else ang = w
                    dd(i, h) = ((CInt(ang) Mod 360) + 360) Mod 360
                    If dd(i, h) = 0 Then dd(i, h) = 360
                End If
            Next h
        Next i
    End Sub

    ''' <summary>
    ''' Hourly precipitation ppt in mm. Each month gets n = rdi(m) wet days (at most the month's
    ''' days, at least one if rri(m) > 0, fewer if rri(m) cannot give each 1.05 mm): the days of
    ''' lowest ktdy, with some scatter. Each wet day gets 1.05 mm plus a share of the rest drawn
    ''' from an exponential distribution, so the month's total is rri(m); it falls in consecutive
    ''' hours at 0.5 to 3 mm/h from a random start. Daily totals rr_dy.
    ''' </summary>
    Public Sub rainmaker()
        Dim nd, i, h, m, j, n, dpm1, d0, dur, st As Short
        Dim rr, amt, es, km, ks, ws1 As Single
        Dim score(30), e(30), wt(23) As Single
        Dim idx(30) As Short
        nd = DayTable()
        For m = 0 To 11
            If rri(m) < 0 Or rdi(m) < 0 Then NotPossFlag = -1 : Exit Sub
        Next m
        Rnd(-1)
        Randomize(RandomSeed + 3)
        For i = 0 To 365
            rr_dy(i) = 0
            For h = 0 To 23
                ppt(i, h) = 0
            Next h
        Next i
        For m = 0 To 11
            dpm1 = DaysPerMonth(m)
            d0 = tnr(m + 1, sy(m + 1))
            rr = rri(m)
            n = Min(rdi(m), dpm1)
            If rr < 1.05 * n Then n = Int(rr / 1.05)
            If rr > 0 And n = 0 Then n = 1
            If n = 0 Then Continue For
            km = 0 : ks = 0
            For j = 0 To dpm1 - 1 : km += Max(ktdy(d0 + j), 0) / dpm1 : Next j
            For j = 0 To dpm1 - 1 : ks += (Max(ktdy(d0 + j), 0) - km) ^ 2 / dpm1 : Next j
            For j = 0 To dpm1 - 1
                idx(j) = j
                score(j) = Max(ktdy(d0 + j), 0) + 0.5 * Sqrt(ks) * Gauss() + 0.001 * Rnd()
            Next j
            Array.Sort(score, idx, 0, dpm1)
            es = 0
            For j = 0 To n - 1
                e(j) = -Log(1 - Rnd())
                es += e(j)
            Next j
            For j = 0 To n - 1
                i = d0 + idx(j)
                If rr >= 1.05 * n And es > 0 Then amt = 1.05 + (rr - 1.05 * n) * e(j) / es Else amt = rr / n
                dur = Min(24, Max(1, Ceiling(amt / (0.5 + 2.5 * Rnd()))))
                st = Int(Rnd() * (25 - dur))
                If st > 24 - dur Then st = 24 - dur
                ws1 = 0
                For h = st To st + dur - 1
                    wt(h) = 1 + Rnd()
                    ws1 += wt(h)
                Next h
                For h = st To st + dur - 1
                    ppt(i, h) = amt * wt(h) / ws1
                    rr_dy(i) += ppt(i, h)
                Next h
            Next j
        Next m
    End Sub

    ''' <summary>
    ''' wet = 1 in hours with precipitation, else 0; wet hours are overcast, bew at least 7
    ''' octas; bgi(m) the monthly means of bew again, bgi(12) their mean.
    ''' </summary>
    Public Sub wetdry()
        Dim nd, i, h, m As Short
        Dim s(11) As Double
        nd = DayTable()
        For i = 0 To nd - 1
            For h = 0 To 23
                If ppt(i, h) > 0 Then
                    wet(i, h) = 1
                    If bew(i, h) < 7 Then bew(i, h) = 7
                Else
                    wet(i, h) = 0
                End If
                s(dmon(i)) += bew(i, h)
            Next h
        Next i
        bgi(12) = 0
        For m = 0 To 11
            bgi(m) = s(m) / (DaysPerMonth(m) * 24)
            bgi(12) += bgi(m) / 12
        Next m
    End Sub

    ''' <summary>
    ''' Dew point of hour h of day i: tdh moved by sh, in wet hours (wrh > 0) the dew point of
    ''' relative humidity wrh; never above ta.
    ''' </summary>
    Private Function HourTd(ByVal i As Short, ByVal h As Short, ByVal sh As Single, ByVal tdh(,) As Single, ByVal wrh(,) As Single) As Single
        If wrh(i, h) > 0 Then HourTd = TdfRH(ta(i, h), wrh(i, h)) Else HourTd = tdh(i, h) + sh
        If HourTd > ta(i, h) Then HourTd = ta(i, h)
    End Function

    ''' <summary>
    ''' Hourly dew point tatp, relative humidity rh and pressure prs. The day's dew point is the
    ''' curve through tdi(m) plus 0.6 times the day's temperature anomaly plus a first-order
    ''' autoregressive part (lag-one correlation 0.7, spread 1.5 K), straight from noon to noon,
    ''' so rh = 100·ep(tatp)/ep(ta) runs opposite to ta; wet hours get rh 93 to 99. The dew point
    ''' is then moved, smoothly over the year, until each month's mean rh is rhi(m). prs is the
    ''' ICAO standard atmosphere at the altitude, 1013.25·(1 − 0.0065·z/288.15)^5.255 hPa;
    ''' ppi(m) its monthly means and ppi(12) their mean.
    ''' </summary>
    Public Sub HumidGen()
        Dim nd, i, h, m, j, pass, it As Short
        Dim tdd(365), corr(365), e(11) As Single
        Dim tdh(365, 23), wrh(365, 23) As Single
        Dim baseT(), baseD(), cc() As Single
        Dim a, lo, up, s, p, er As Single
        nd = DayTable()
        For m = 0 To 11
            If tdi(m) < -90 Or rhi(m) <= 0 Then NotPossFlag = -1 : Exit Sub
        Next m
        For i = 0 To nd - 1
            For h = 0 To 23
                If ta(i, h) < -90 Then NotPossFlag = -1 : Exit Sub
            Next h
        Next i
        Rnd(-1)
        Randomize(RandomSeed + 4)
        baseT = MonthCurve(tti, nd)
        baseD = MonthCurve(tdi, nd)
        a = 1.5 * Gauss()
        For i = 0 To nd - 1
            a = 0.7 * a + 1.5 * Sqrt(0.51) * Gauss()
            tdd(i) = baseD(i) + 0.6 * (taday(i) - baseT(i)) + a
            corr(i) = 0
        Next i
        For i = 0 To nd - 1
            For h = 0 To 23
                If h < 12 Then
                    If i = 0 Then j = nd - 1 Else j = i - 1
                    tdh(i, h) = tdd(j) + (tdd(i) - tdd(j)) * (h + 12) / 24
                Else
                    If i = nd - 1 Then j = 0 Else j = i + 1
                    tdh(i, h) = tdd(i) + (tdd(j) - tdd(i)) * (h - 12) / 24
                End If
                If wet(i, h) = 1 Then wrh(i, h) = 93 + 6 * Rnd() Else wrh(i, h) = 0
            Next h
        Next i
        For pass = 1 To 6
            er = 0
            For m = 0 To 11
                lo = -40
                up = 40
                For it = 1 To 30
                    e(m) = (lo + up) / 2
                    s = 0
                    For j = 0 To DaysPerMonth(m) - 1
                        i = j + tnr(m + 1, sy(m + 1))
                        For h = 0 To 23
                            s += 100 * ep(HourTd(i, h, corr(i) + e(m), tdh, wrh)) / ep(ta(i, h))
                        Next h
                    Next j
                    If s / (DaysPerMonth(m) * 24) > rhi(m) Then up = e(m) Else lo = e(m)
                Next it
                er = Max(er, Abs(e(m)))
            Next m
            If pass = 6 Or er < 0.05 Then
                For i = 0 To nd - 1 : corr(i) += e(dmon(i)) : Next i
                Exit For
            End If
            cc = MonthCurve(e, nd)
            For i = 0 To nd - 1 : corr(i) += cc(i) : Next i
        Next pass
        p = 1013.25 * (1 - 0.0065 * altitude / 288.15) ^ 5.255
        For m = 0 To 12 : ppi(m) = 0 : Next m
        For i = 0 To nd - 1
            For h = 0 To 23
                tatp(i, h) = HourTd(i, h, corr(i), tdh, wrh)
                rh(i, h) = Min(100 * ep(tatp(i, h)) / ep(ta(i, h)), 100)
                prs(i, h) = p
                ppi(dmon(i)) += p / (DaysPerMonth(dmon(i)) * 24)
            Next h
        Next i
        For m = 0 To 11 : ppi(12) += ppi(m) / 12 : Next m
    End Sub

    ''' <summary>
    ''' Long-wave radiation. From the sky, ird = ε·σ·T⁴ with the clear-sky emissivity of Prata
    ''' (1996), 1 − (1 + w)·exp(−√(1.2 + 3w)), w = 46.5·e/T (e vapour pressure in hPa, T air
    ''' temperature in K), and the cloud correction of Konzelmann et al. (1994),
    ''' ε = ε_clear·(1 − n⁴) + 0.952·n⁴ with the cloud fraction n = bew/8. From the ground, taken
    ''' at air temperature with emissivity 0.97, the emission plus the reflected part of ird,
    ''' stored negative in iru. Monthly means irdmon and irumon, index 12 their mean.
    ''' </summary>
    Public Sub LWaveGen()
        Const sb As Single = 0.0000000567
        Dim nd, i, h, m As Short
        Dim tk, c, w As Single
        nd = DayTable()
        For i = 0 To nd - 1
            For h = 0 To 23
                If ta(i, h) < -90 Or tatp(i, h) < -90 Then NotPossFlag = -1 : Exit Sub
            Next h
        Next i
        For m = 0 To 12
            irdmon(m) = 0
            irumon(m) = 0
        Next m
        For i = 0 To nd - 1
            m = dmon(i)
            For h = 0 To 23
                tk = ta(i, h) + 273.15
                c = Min(Max(bew(i, h) / 8, 0), 1) ^ 4
                w = 46.5 * ep(tatp(i, h)) / tk
                ird(i, h) = ((1 - c) * (1 - (1 + w) * Exp(-Sqrt(1.2 + 3 * w))) + 0.952 * c) * sb * tk ^ 4
                iru(i, h) = -(0.97 * sb * tk ^ 4 + 0.03 * ird(i, h))
                irdmon(m) += ird(i, h) / (DaysPerMonth(m) * 24)
                irumon(m) += iru(i, h) / (DaysPerMonth(m) * 24)
            Next h
        Next i
        For m = 0 To 11
            irdmon(12) += irdmon(m) / 12
            irumon(12) += irumon(m) / 12
        Next m
    End Sub

End Module
