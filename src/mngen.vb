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
    ''' and Rabl (1981) for that monthly mean (tools/cmtable makes the file). A missing or short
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

    Public Sub TaGenDay2()
        ' to be written: generator issue
    End Sub

    Public Sub TaGenDay3()
        ' to be written: generator issue
    End Sub

    Public Sub TaGenHour2()
        ' to be written: generator issue
    End Sub

    Public Sub WindGen()
        ' to be written: generator issue
    End Sub

    Public Sub WindDir()
        ' to be written: generator issue
    End Sub

    Public Sub rainmaker()
        ' to be written: generator issue
    End Sub

    Public Sub wetdry()
        ' to be written: generator issue
    End Sub

    Public Sub HumidGen()
        ' to be written: generator issue
    End Sub

    Public Sub LWaveGen()
        ' to be written: generator issue
    End Sub

End Module
