' Computes sun position and ESRA clear-sky irradiance for a site, one year at a time, by day of
' year and hour, and stores hourly, daily, monthly and annual values in arrays that the rest of
' the program shares. Set-up comes first: DayNrofMonth fills the month-start table tnr, SetYear
' sets Equinox, and SetLocation and SetMeteo store the latitude terms and the time shift.
' Declination or SetDay must then run for a day before Sonnenwinkel or SetHour run for its hours,
' because they read d, sindec, cosdec and TimeOffSet. GHmaxHideEsra builds a daily turbidity
' series and calls GhMaxESRA for each hour. GHmaxMain then copies those clear-sky values into the
' working global and diffuse arrays, and GHmaxMaxEsra caps daily means by an analytic clear-sky
' daily sum.
Imports System.Math
Module Sonne
    '------------------------ PRIVATE VARIABLES ------------------------------------

    Dim dib As Single, did As Single, dig As Single, TLk As Single
    Dim dib2 As Single, did2 As Single, dig2 As Single
    Dim dib13 As Single, did13 As Single, dig13 As Single
    Dim cib As Single, cid As Single, cig As Single
    Dim cib2 As Single, cid2 As Single, cig2 As Single
    Dim cib13 As Single, cid13 As Single, cig13 As Single
    Dim mk As Single, mk2 As Single
    Dim TLmon() As Single = New Single(12) {}
    ''' <summary>
    ''' pressurex is the ratio of station pressure to sea-level pressure, exp(-altitude/8435.5). dr
    ''' carries the Rayleigh optical thickness term into GhMaxESRA. hst is the refraction-corrected
    ''' sun elevation from the last daylight hour handled in GHmaxHideEsra.
    ''' </summary>
    Dim dcda As Single, pressurex As Single, dr As Single, hst As Single
    ''' <summary>
    ''' Clear-sky beam normal irradiance for each hour of the current day, indexed by the hour hi (0
    ''' to 23).
    ''' </summary>
    Dim GDir() As Single = New Single(25) {}
    ''' <summary>
    ''' TLn and TLpr are the Linke turbidity used by GhMaxESRA; callers must set them before each
    ''' call.
    ''' </summary>
    Dim TL01c As Single, TLn As Single, TLpr As Single
    ''' <summary>
    ''' Extraterrestrial irradiance on a horizontal surface for each hour of the current day.
    ''' </summary>
    Dim GHexx() As Single = New Single(25) {}
    ''' <summary>
    ''' x, y, z and aa to ag are the coefficients of the ESRA daily beam polynomial; GHmaxMaxEsra
    ''' picks them from the noon-elevation band.
    ''' </summary>
    Dim x As Single, y As Single, z As Single
    Dim aa As Single, ab As Single
    Dim ac As Single, ad As Single
    Dim ae As Single, af As Single, ag As Single



    '------------------------ PUBLIC ROUTINES --------------------------------------------

    Public Sub ResetParams() 'Rücksetzen
        ' Marks every hourly, daily and monthly slot with -999, which other routines treat as
        ' "missing". The day index comes from the leap-year column of tnr, so DayNrofMonth must
        ' have run first. Example: ml=1 starts at xd = tnr(2,1) = 31.
        Dim day As Short, hr As Short, nrofd As Short, xd As Short, ml As Short

        For ml = 0 To 11
            nrofd = DaysPerMonth(ml)
            For day = 0 To nrofd - 1
                xd = day + tnr(ml + 1, 1)
                For hr = 0 To 23
                    Gh(xd, hr) = -999
                    dh(xd, hr) = -999
                    Bm(xd, hr) = -999
                    BMh(xd, hr) = -999
                    Gkh(xd, hr) = -999
                    Dkh(xd, hr) = -999
                    Gcs(xd, hr) = -999
                    bkz(xd, hr) = -999
                    ta(xd, hr) = -999
                    ghmp(xd, hr) = -999
                Next hr

                ghdm(xd) = -999
                gkday(xd) = -999
                taday(xd) = -999
                GHmaxDy(xd) = -999
                dhday(xd) = -999
                bmday(xd) = -999
                tamaxday(xd) = -999
                taminday(xd) = -999
                ktdy(xd) = -999
            Next day

            tti(ml) = -999
            ghi(ml) = -999
            DhMonth(ml) = -999
            BmMonth(ml) = -999
        Next ml

        ' Index 12 of the monthly arrays holds the annual value.
        tti(12) = -999
        ghi(12) = -999
    End Sub

    ''' <summary>
    ''' Column 0 holds the zero-based day of year on which month m starts in a common year, and
    ''' column 1 holds it for a leap year. Row 0 (-31) stands for the previous December and row 13
    ''' for the year length, so lookups one month before January or after December stay in range.
    ''' Example: March starts at 59 in a common year and at 60 in a leap year.
    ''' </summary>
    Public Sub DayNrofMonth() ' Monatsanfangsdaten
        tnr(0, 0) = -31
        tnr(1, 0) = 0
        tnr(2, 0) = 31
        tnr(3, 0) = 59
        tnr(4, 0) = 90
        tnr(5, 0) = 120
        tnr(6, 0) = 151
        tnr(7, 0) = 181
        tnr(8, 0) = 212
        tnr(9, 0) = 243
        tnr(10, 0) = 273
        tnr(11, 0) = 304
        tnr(12, 0) = 334
        tnr(13, 0) = 365

        tnr(0, 1) = -31
        tnr(1, 1) = 0
        tnr(2, 1) = 31
        tnr(3, 1) = 60
        tnr(4, 1) = 91
        tnr(5, 1) = 121
        tnr(6, 1) = 152
        tnr(7, 1) = 182
        tnr(8, 1) = 213
        tnr(9, 1) = 244
        tnr(10, 1) = 274
        tnr(11, 1) = 305
        tnr(12, 1) = 335
        tnr(13, 1) = 366

    End Sub

    ''' <summary>
    ''' Maps a 1-based day of the year to a month from 1 to 12 by cumulative month ends. A true sy
    ''' selects the leap-year limits. Example: dy=60 gives 3 in a common year and 2 in a leap year.
    ''' A value above 366 keeps the default of 1.
    ''' </summary>
    Public Function FindMon(dy As Object, sy As Object) As Short
        Dim ti As Short = 1

        If sy Then
            Select Case dy
                Case Is <= 31
                    ti = 1
                Case Is <= 60
                    ti = 2
                Case Is <= 91
                    ti = 3
                Case Is <= 121
                    ti = 4
                Case Is <= 152
                    ti = 5
                Case Is <= 182
                    ti = 6
                Case Is <= 213
                    ti = 7
                Case Is <= 244
                    ti = 8
                Case Is <= 274
                    ti = 9
                Case Is <= 305
                    ti = 10
                Case Is <= 335
                    ti = 11
                Case Is <= 366
                    ti = 12
            End Select
        Else
            Select Case dy
                Case Is <= 31
                    ti = 1
                Case Is <= 59
                    ti = 2
                Case Is <= 90
                    ti = 3
                Case Is <= 120
                    ti = 4
                Case Is <= 151
                    ti = 5
                Case Is <= 181
                    ti = 6
                Case Is <= 212
                    ti = 7
                Case Is <= 243
                    ti = 8
                Case Is <= 273
                    ti = 9
                Case Is <= 304
                    ti = 10
                Case Is <= 334
                    ti = 11
                Case Is <= 366
                    ti = 12
            End Select
        End If

        FindMon = ti
    End Function

    ''' <summary>
    ''' m is a zero-based month. The result is the difference between the next month's start and
    ''' this month's start, each read from the tnr column that sy gives for that month. Example: m=1
    ''' with leap columns gives 60-31 = 29. December (m=11) returns 31 directly.
    ''' </summary>
    Public Function DaysPerMonth(m As Object) As Integer
        If m < 11 Then
            DaysPerMonth = tnr(m + 2, sy(m + 2)) - tnr(m + 1, sy(m + 1))
        Else
            DaysPerMonth = 31
        End If
    End Function

    Public Sub Declination(jour As Single) ' Deklination der Sonne für den Tag des Jahres
        Dim deklination As Object
        Dim Time_Zick As Single
        If jour > 173 Then
            Time_Zick = 0.026 * Sin(RDPERDAY * (jour - 173))
        Else
            Time_Zick = 0.0
        End If
        d = Asin(0.39795 * Sin(RDPERDAY * (jour - Equinox))) + Time_Zick

        Dim doy25 As Object
        Dim day2 As Object = 2 * Math.PI / 365.2422
        ' Year-dependent offset: 0.2422 day per year since 1957, less one day per four-year cycle.
        ' Example: yearx=1961 gives 78.8946+0.9688-1 = 78.8634.
        Dim aux1 As Object = 78.8946 + 0.2422 * (yearx - 1957) - Int((yearx - 1957) / 4)
        ' Shifts the day by half a day, by the site longitude as a fraction of a full turn, and by
        ' the year offset, so the day angle is taken at local noon.
        Dim aux2 As Object = -0.5 - lonrad / (2 * Math.PI) - aux1
        Dim aux4 As Object = day2 * (jour + aux2)
        ' d is reassigned here from a three-harmonic Fourier series of the day angle aux4. This
        ' value, in radians (about ±0.41), is the one that sindec and cosdec below are taken from.
        d = 0.0064979 + 0.405906 * Sin(aux4) + 0.0020054 * Sin(2 * aux4) _
                - 0.002988 * Sin(3 * aux4) - 0.0132296 * Cos(aux4) _
                + 0.0063809 * Cos(2 * aux4) + 0.0003508 * Cos(3 * aux4)

        doy25 = jour / 365.25
        deklination = Asin(0.3978 * Sin(doy25 - 1.4 + 0.0355 * Sin(doy25 - 0.0489)))
        sindec = Sin(d)
        cosdec = Cos(d)

        ' Unless timesys is 2, the equation of time in hours is added, so TimeOffSet turns clock
        ' hours into true solar time.
        If timesys <> 2 Then
            TimeOffSet = Timeshift + ET(jour)
        Else
            TimeOffSet = Timeshift
        End If
    End Sub

    ''' <summary>
    ''' Returns the equation of time in hours as two sinusoids of the annual angle. The amplitudes
    ''' 0.128 h and 0.165 h are about 7.7 and 9.9 minutes.
    ''' </summary>
    Public Function ET(jouran As Single) As Single 'Equation of Time
        Dim doy25 As Object = 2 * Math.PI * jouran / 365.25
        ET = -0.128 * Sin(doy25 - 0.04887) - 0.165 * Sin(2 * doy25 + 0.34383)
    End Function

    Public Sub SetYear(ThisYear As Object)
        ' The equinox moves about a quarter day each year through the four-year leap cycle.
        ' ThisYear Mod 4 picks the entry, so 2023 gives index 3 and 79.75.
        Dim values As Object() = New Object(3) {79.0, 79.25, 79.5, 79.75}
        Equinox = values(ThisYear Mod 4)
        values = Nothing
    End Sub

    ''' <summary>
    ''' The result ranges from about 1321 to 1413 W/m².
    ''' </summary>
    Public Function I0(tagja As Object) As Single
        ' Solarkonstante 1367 W/m² mit Korrektur für den Abstand Erde - Sonne
        I0 = SK * (1 + 0.03344 * Cos(RDPERDAY * tagja - 0.048869))
    End Function

    ''' <summary>
    ''' Sets the shared solar time ts, hour angle ws, sinhs and hs for the given hour. For hourly
    ''' data it also sets sunpart, the share of the hour that counts as sunlit.
    ''' </summary>
    Public Sub Sonnenwinkel(heur As Single, hourdata As Boolean)
        If hourdata Then
            ts = heur + TimeOffSet + 1 ' Central European Time
        Else
            ts = heur + TimeOffSet - IZRS ' Sommerzeit subtrahieren
        End If
        ' 0.261799593 is π/12 radians per hour, so ts=12 gives ws=0 at solar noon and ts=15 gives
        ' 0.785 rad (45°, afternoon positive).
        ws = (ts - 12) * 0.261799593
        sinhs = sinphi * sindec + cosphi * cosdec * Cos(ws) 'Sonnenhöhe
        hs = Math.Asin(sinhs)
        ' hso keeps the elevation at the time stamp itself, before the sunrise and sunset handling
        ' below can replace hs.
        hso = hs
        If hs < 0 Then
            sunpart = 0
        Else
            sunpart = 1
        End If
        ' Stunde mit Sonnenauf- oder -untergang: Anteil der Stunde mit Sonne
        If hourdata Then
            ' Only near the horizon (|hs| < 0.3 rad, about 17°) are the elevations half an hour
            ' before and after the stamp tested.
            If Abs(hs) < 0.3 Then
                Dim ws_le_5 As Single = (ts - 12 - 0.5) * 0.261799593
                Dim sinhs_le_5 As Single = sinphi * sindec + cosphi * cosdec * Cos(ws_le_5)
                Dim ws_ge_5 As Single = (ts - 12 + 0.5) * 0.261799593
                Dim sinhs_ge_5 As Single = sinphi * sindec + cosphi * cosdec * Cos(ws_ge_5)

                ' Opposite signs at the two half-hour ends mean the sun rises or sets within the
                ' hour. sunpart is then scaled from the positive end, and sinhs and hs take the
                ' value of that sunlit end. Example: sin values -0.1 and 0.1 give sunpart =
                ' 0.5·0.1/0.2 = 0.25.
                If sinhs_le_5 < 0 And sinhs_ge_5 > 0 Or _
                    sinhs_le_5 > 0 And sinhs_ge_5 < 0 Then
                    If sinhs_ge_5 > 0 Then
                        sunpart = 0.5 * sinhs_ge_5 / (sinhs_ge_5 - sinhs_le_5)
                        sinhs = sinhs_ge_5
                        hs = Math.Asin(sinhs)
                    Else
                        sunpart = 0.5 * sinhs_le_5 / (sinhs_le_5 - sinhs_ge_5)
                        sinhs = sinhs_le_5
                        hs = Math.Asin(sinhs)
                    End If
                ElseIf sinhs_le_5 > 0 And sinhs_ge_5 > 0 Then
                    sunpart = 1
                Else
                    sunpart = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the elevation for an arbitrary hour, using the same +1 hour offset as hourly data
    ''' but with no sunpart handling. It overwrites the shared ts.
    ''' </summary>
    Public Function hs_spez(heur As Single) As Single
        ts = heur + TimeOffSet + 1 ' Central European Time
        Dim ws_speziell As Single = (ts - 12) * 0.261799593
        Dim sinHs_speziell As Single = sinphi * sindec + cosphi * cosdec * Cos(ws_speziell) 'Sonnenhöhe
        hs_spez = Math.Asin(sinHs_speziell)
    End Function

    ''' <summary>
    ''' Returns the solar azimuth measured from south, negative in the morning and positive in the
    ''' afternoon by the sign of the hour angle. It needs SetDay to have filled sinPhicosDec and
    ''' CosPhiSinDec.
    ''' </summary>
    Public Function azs_spez(heur As Single) As Single
        ts = heur + TimeOffSet + 1  ' Central European Time
        Dim ws_speziell As Single = (ts - 12) * 0.261799593
        Dim sinHs_speziell As Single = sinphi * sindec + cosphi * cosdec * Cos(ws_speziell)
        Dim hs_speziell As Single = Asin(sinHs_speziell)
        Dim locazs As Single = (sinPhicosDec * Cos(ws_speziell) - CosPhiSinDec) / Cos(hs_speziell)

        ' Rounding can push the cosine slightly outside [-1, 1], so it is clamped before Acos. At
        ' solar noon the ratio is 1, which gives azimuth 0 (south).
        If locazs > 1 Then locazs = 1
        If locazs < -1 Then locazs = -1
        azs_spez = Sign(ws_speziell) * Acos(locazs)
    End Function

    Public Sub GhMaxESRA()
        ' Beam normal irradiance is I0·exp(-0.8662·TL·m·δR), with mk2 as the pressure-corrected
        ' air mass and dr from the caller. It is scaled by sunpart for hours with sunrise or
        ' sunset.
        GDir(hi) = I0(dofy) * Exp(-TLn * 0.8662 * mk2 * dr) * sunpart
        Dim a_1, a1, a1_1, b As Object
        ' a is the diffuse transmittance at zenith, a quadratic in the turbidity. a_1, a1 and a1_1
        ' are the coefficients of the diffuse angular function in sinhs.
        Dim a As Object = -0.015843 + 0.030543 * TLpr + 0.0003797 * Math.Pow(TLpr, 2)
        a_1 = 0.26463 - 0.061581 * TLpr + 0.0031408 * Math.Pow(TLpr, 2)

        ' Keeps the product of the zenith transmittance and the constant angular coefficient at
        ' 0.002 or more, so the diffuse term stays positive at high turbidity.
        If a_1 * a < 0.002 Then
            a_1 = 0.002 / a
        End If

        a1 = 2.0402 + 0.018945 * TLpr - 0.011161 * Math.Pow(TLpr, 2)
        a1_1 = -1.3025 + 0.039231 * TLpr + 0.0085079 * Math.Pow(TLpr, 2)
        b = a_1 + a1 * sinhs + a1_1 * Math.Pow(sinhs, 2)
        gdif(dofy, hi) = I0(dofy) * a * b * sunpart
        ' Clear-sky global irradiance is the beam projected onto the horizontal plus the diffuse
        ' part. The next steps store the extraterrestrial horizontal value and keep the global
        ' value from falling below the diffuse value.
        Gcs(dofy, hi) = GDir(hi) * sinhs + gdif(dofy, hi)

        GHexx(hi) = I0(dofy) * sinhs * sunpart
        If Gcs(dofy, hi) < gdif(dofy, hi) Then Gcs(dofy, hi) = gdif(dofy, hi)
    End Sub

    ''' <summary>
    ''' Computes, for each day, the analytic ESRA clear-sky daily mean of global irradiance (beam
    ''' plus diffuse integrated over the hour angle from -ws to +ws) at a fixed turbidity. Stored
    ''' daily means ghdm above it are lowered to it, and ghi and ktdy are adjusted to match. ttl
    ''' collects the monthly clear-sky mean.
    ''' </summary>
    Public Sub GHmaxMaxEsra() 'Max. Clear Sky Tagessumme nach ESRA Guide
        Dim dp As Short, mz As Short
        Dim a0 As Single, a1 As Single, a2 As Single
        Dim c0 As Single, c1 As Single, c2 As Single
        Dim fa0 As Single, fa1 As Single, fa2 As Single
        Dim b0d As Single, b1d As Single, b2d As Single
        Dim dghmd As Single, dha As Single
        Dim f1 As Single, f2 As Single, f3 As Single, dc As Single, ddd As Single
        Dim ghhm(359) As Short
        Dim CBa() As Short = New Short(359) {}
        Dim ds() As Single, ej(,) As Single, ttl() As Single

        ReDim ds(17)
        ReDim ej(365, 23)
        ReDim ttl(12)

        ' Example: altitude 1000 m gives exp(-0.1185) = 0.888.
        pressurex = Exp(-altitude / 8435.5)

        For mz = 0 To 11
            Dim extra As Single
            ' In a month with mean temperature below -5 °C, that is not the -999 marker (hence >
            ' -900), at a latitude beyond 50°, the turbidity base is 1.5 instead of 2. The base is
            ' scaled by pressurex, and again below.
            If tti(mz) < -5 And tti(mz) > -900 And Abs(latitude) > 50 Then extra = 1.5 * pressurex Else extra = 2 * pressurex
            ttl(mz) = 0
            dp = DaysPerMonth(mz)
            For dofm = 0 To dp - 1 'Tag des Monats
                dghmd = 0 : dofy = dofm + tnr(mz + 1, sy(mz + 1))
                Call Declination(dofy)

                Dim wsd As Single = Wss() ' Stundenwinkel des Sonnenuntergangs
                ' Noon elevation π/2 - φ + δ. Example: φ=50° and δ=23.44° give 63.44°, so the
                ' first coefficient band (above 30°) is used.
                Dim cc1 As Single = Math.PI / 2 - latrad + d ' Sonnenhöhe mittags
                If RDTODG * cc1 > 30 Then ' < 60° Zenith
                    y = -0.017349
                    ab = 1.0258
                    ae = -0.0072178
                    z = -0.0058985
                    ac = -0.12196
                    af = 0.13086
                    aa = 0.00068868
                    ad = 0.0019229
                    ag = -0.0028405
                    x = 0.0
                ElseIf RDTODG * cc1 > 15 Then
                    y = -0.0082193
                    ab = 0.89233
                    ae = 0.25428
                    z = 0.00045643
                    ac = -0.19991
                    af = 0.2614
                    aa = 0.000067916
                    ad = 0.0099741
                    ag = -0.01702
                    x = 0.0
                Else
                    y = -0.0011656
                    ab = 0.74095
                    ae = 0.34959
                    z = 0.00018408
                    ac = -0.22427
                    af = 0.72313
                    aa = -0.00000048754
                    ad = 0.015314
                    ag = -0.12305
                    x = 0.0059194
                End If

                Dim tlm As Single = extra
                TLpr = tlm * pressurex

                ' c0, c1 and c2 are polynomials in turbidity. a0, a1 and a2 rewrite the beam
                ' angular function as a0 + a1·cos ω + a2·cos 2ω, so the day integral over the hour
                ' angle has a closed form.
                c0 = y + z * TLpr + aa * Math.Pow(TLpr, 2)
                c1 = ab + ac * TLpr + ad * Math.Pow(TLpr, 2)
                c2 = ae + af * TLpr + ag * Math.Pow(TLpr, 2) + x * Math.Pow(TLpr, 3)
                a0 = c0 + c1 * Sin(latrad) * Sin(d) + c2 * Math.Pow(Sin(latrad), 2) * Math.Pow(Sin(d), 2) + _
                        0.5 * c2 * Math.Pow(Cos(latrad), 2) * Math.Pow(Cos(d), 2)
                a1 = c1 * Cos(latrad) * Cos(d) + 2 * c2 * Sin(latrad) * Sin(d) * Cos(latrad) * Cos(d)
                a2 = 1 / 4 * c2 * Math.Pow(Cos(latrad), 2) * Math.Pow(Cos(d), 2)


                ' hst is not set in this routine; it keeps the refracted elevation last stored by
                ' GHmaxHideEsra. Kasten-Young air mass uses the noon elevation cc1.
                dha = 1 / (Sin(cc1) + 0.50572 * Math.Pow((RDTODG * hst + 6.07995), -1.6364))

                ' Below 5 m the site counts as sea level. Otherwise the Rayleigh correction is
                ' interpolated linearly between the anchors for pressure ratios 1, 0.75 and 0.5.
                ' Example: pressurex=0.888 gives dc=0.552 and ddd=0.448.
                If altitude < 5 Then
                    dr = 1
                Else
                    f1 = 1
                    f2 = 1.248174 - 0.011997 * dha + 0.00037 * Math.Pow(dha, 2)
                    f3 = 1.68219 - 0.03059 * dha + 0.00089 * Math.Pow(dha, 2)

                    If pressurex >= 0.75 Then
                        dc = (pressurex - 0.75) / 0.25
                        ddd = (1 - pressurex) / 0.25
                        dr = f1 * dc + f2 * ddd
                    ElseIf pressurex >= 0.5 Then
                        dc = (pressurex - 0.5) / 0.25
                        ddd = (0.75 - pressurex) / 0.25
                        dr = f2 * dc + f3 * ddd
                    Else
                        dr = f3
                    End If
                End If

                ' Rayleigh optical thickness uses a quartic in air mass below 20 and a linear form
                ' above; the result is divided by the pressure correction.
                If dha < 20 Then
                    dr = 1 / (dr * (6.625928 + 1.92969 * dha - 0.170073 * Math.Pow(dha, 2) + 0.011517 * Math.Pow(dha, 3) - 0.000285 * Math.Pow(dha, 4)))
                Else
                    dr = 1 / (dr * (10.4 + 0.718 * dha))
                End If

                Dim trb As Single = Exp(-0.8662 * TLpr * dr)

                ' Evaluates the antiderivative at +wsd minus at -wsd. Every term is odd in the
                ' hour angle, so the result is twice the +wsd value. Example: wsd = π/2 gives a0·π
                ' + 2·a1.
                Dim ba1 As Single = a0 * wsd + a1 * Sin(wsd) + a2 * Sin(2 * wsd) _
                        - (a0 * -wsd + a1 * Sin(-wsd) + a2 * Sin(2 * -wsd))

                ' Multiplying I0 by 1/(2π) turns the integral over the hour angle into a 24-hour
                ' mean, in the same units as ghdm.
                Dim GB_cs As Single = I0(dofy) * (1 / (2 * Math.PI)) * trb * ba1



                ' Same diffuse transmittance, 0.002 floor and angular coefficients as in
                ' GhMaxESRA, expanded in cos ω for the daily integral.
                Dim trd As Single = -0.015843 + 0.030543 * TLpr + 0.0003797 * Math.Pow(TLpr, 2)
                fa0 = 0.26463 - 0.061581 * TLpr + 0.0031408 * Math.Pow(TLpr, 2)
                If fa0 * trd < 0.002 Then fa0 = 0.002 / trd
                fa1 = 2.0402 + 0.018945 * TLpr - 0.011161 * Math.Pow(TLpr, 2)
                fa2 = -1.3025 + 0.039231 * TLpr + 0.0085079 * Math.Pow(TLpr, 2)
                b0d = fa0 + fa1 * Sin(latrad) * Sin(d) + fa2 * Math.Pow(Sin(latrad), 2) * Math.Pow(Sin(d), 2) + _
               0.5 * fa2 * Math.Pow(Cos(latrad), 2) * Math.Pow(Cos(d), 2)
                b1d = fa1 * Cos(latrad) * Cos(d) + 2 * fa2 * Sin(latrad) * Sin(d) * Cos(latrad) * Cos(d)
                b2d = 0.25 * fa2 * Math.Pow(Cos(latrad), 2) * Math.Pow(Cos(d), 2)

                Dim ba2 As Single = b0d * wsd + b1d * Sin(wsd) + b2d * Sin(2 * wsd) _
                    - (b0d * -wsd + b1d * Sin(-wsd) + b2d * Sin(2 * -wsd))

                Dim GD_cs As Single = I0(dofy) * (1 / (2 * Math.PI)) * trd * ba2
                dghmd = GB_cs + GD_cs
                ttl(mz) = ttl(mz) + dghmd

                'limit the max. daily sum
                If ghdm(dofy) > dghmd Then
                    If ghi(mz) > 0 Then ghi(mz) = ghi(mz) + (dghmd - ghdm(dofy)) / dp
                    ghdm(dofy) = dghmd
                    If ghexdy(dofy) > 0 Then ktdy(dofy) = ghdm(dofy) / ghexdy(dofy) Else ktdy(dofy) = 0
                    If ghdm(dofy) <= 0 Then ghdm(dofy) = 0
                End If

            Next dofm
            ' ttl becomes the monthly mean of the clear-sky daily means, and the monthly global
            ' mean is capped at it.
            ttl(mz) = ttl(mz) / dp
            If ghi(mz) > ttl(mz) Then ghi(mz) = ttl(mz)
        Next mz
    End Sub

    ''' <summary>
    ''' Caps each monthly global mean (months 0 to 11) at 1.2 times the clear-sky mean and at 0.9
    ''' times the extraterrestrial mean; the lower cap wins. Example: gcsi=200, ghex=220 and ghi=250
    ''' give 198.
    ''' </summary>
    Public Sub GHmaxMaxEsra2()
        Dim i As Short

        For i = 0 To 11
            If ghi(i) > gcsi(i) * 1.2 Or ghi(i) > ghex(i) * 0.9 Then
                If ghi(i) > gcsi(i) * 1.2 Then ghi(i) = gcsi(i) * 1.2
                If ghi(i) > ghex(i) * 0.9 Then ghi(i) = ghex(i) * 0.9
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Sunset hour angle acos(-tanφ·tanδ), written with sines and cosines. When the product exceeds
    ''' 1 in magnitude, it is π (midnight sun) beyond 65° with a declination of the same sign,
    ''' otherwise 0. Example: φ=50° and δ=23.44° give 2.114 rad, about 16.1 hours of daylight.
    ''' </summary>
    Public Function Wss() As Single
        If Abs(sinphi * sindec / (cosphi * cosdec)) <= 1 Then
            Wss = Acos(-(sinphi * sindec) / (cosphi * cosdec))
            If latitude > 65 And d > 0 Or latitude < -65 And d < 0 Then
                If Wss = 0 Then Wss = 3.1415927
            End If
        Else
            If latitude > 65 And d > 0 Or latitude < -65 And d < 0 Then
                Wss = 3.1415927
            Else
                Wss = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Caches the latitude terms used by every elevation formula; it must run again whenever latrad
    ''' changes. Despite its name, airmass holds the pressure ratio, which SetHour multiplies into
    ''' the relative air mass.
    ''' </summary>
    Public Sub SetLocation()
        sinphi = Sin(latrad)
        cosphi = Cos(latrad)
        tanphi = Tan(latrad)
        airmass = Exp(-altitude / 8435.5) 'Luftdruckkorrektur für die Standorthöhe

    End Sub

    Public Sub SetMeteo() 'Zeitverschiebung gegenüber der wahren Sonnenzeit
        ' 3.819715634 is 12/π and turns longitude in radians into hours (15° = 0.2618 rad gives 1
        ' h). With timesys 2 the shift is -0.5 when IZRS is 0, otherwise IZRS.
        If (timesys <> 2) Then Timeshift = -IZZone + 3.819715634 * lonrad + IZRS Else If (IZRS = 0.0) Then Timeshift = -0.5 Else Timeshift = IZRS

    End Sub


    ''' <summary>
    ''' Tilt and azimuth come in degrees. Above 89.9° the cosine is set to exactly 0. rdiso and
    ''' rriso are the isotropic sky and ground view factors (1 ± cosβ)/2. Example: β=30° gives 0.933
    ''' and 0.067.
    ''' </summary>
    Public Sub SetPlane(BetaDeg, GammaDeg) ' Neigung und Ausrichtung der Fläche
        Dim BetaRad As Single
        BetaRad = DGTORD * BetaDeg

        If BetaDeg > 89.9 Then cosflneig = 0 Else cosflneig = Cos(BetaRad)
        sinflneig = Sin(BetaRad)

        flazi = DGTORD * GammaDeg
        rdiso = 0.5 * (1 + cosflneig)
        rriso = 0.5 * (1 - cosflneig)
    End Sub

    ''' <summary>
    ''' Runs in two passes. First it builds the daily turbidity tl_daily by interpolating the
    ''' monthly values tli between mid-months and, if TL_varied, adding autocorrelated noise. Then
    ''' it loops over every hour, computes the refracted elevation, air mass and Rayleigh thickness,
    ''' and calls GhMaxESRA. Daily means (GHmaxDy, ghexdy, beamdy) are built from the hours, monthly
    ''' means from the days, and index 12 holds the annual mean.
    ''' </summary>
    Public Sub GHmaxHideEsra() 'Max. Clear Sky Stundensummen GHMax=Gcs nach ESRA Guide
        Dim dha As Single, diy As Short, dp As Short
        Dim rp As Single, rpe1 As Single, rpe2 As Single, rpe3 As Single
        Dim eps As Single, a1 As Single
        Dim ghhm(359) As Short
        Dim ds() As Single
        Dim CBa(359) As Short
        ReDim ds(17)
        gcsi(12) = 0
        ghex(12) = 0
        SIF = 0 'Rechenstartindex zurücksetzen
        pressurex = Exp(-altitude / 8435.5)
        Dim cp As Single, b1 As Single
        Dim allCS As String
        Dim tlx As Single, strue As Single

        If TL_varied = True And TL_nearest = False Then strue = TLxx_lr(12, latitude, longitude)

        Dim gm1dm14 As Single, vm1 As Single, dx As Single, ddx As Single
        Dim tlnoise(365) As Single 'autokorrelierte Schwankung des Trübungsfaktors
        ' a1 is the day-to-day autocorrelation of the turbidity noise. b1 = sqrt(1 - 0.49) = 0.714
        ' scales each new random step so the noise spread stays near cp.
        a1 = 0.7
        b1 = Sqrt(1 - Pow(a1, 2))
        ' Calling Rnd with a negative argument reseeds the generator, so the Rnd() calls below
        ' give the same sequence on every run.
        Dim rndinit As Single = Rnd(-0.153)
        tldbi(12) = 0
        Dim rndnext As Single
        For diy = 0 To 11
            tldbi(diy) = 0
            tldbi(diy) = tli(diy) 'Trübungsfaktoren monatlich
            ' The previous and next monthly values wrap around, so January uses December and
            ' December uses January.
            If diy > 0 Then vm1 = tli(diy - 1) Else vm1 = tli(11) 'Vormonatswert ermitteln
            If diy < 11 Then gm1dm14 = tli(diy + 1) Else gm1dm14 = tli(0) 'Folgemonatsmittel

            strue = tli(diy)
            dp = DaysPerMonth(diy)
            If KatI = 5 Then strue = strue + 0.5
            ' The noise scale is 10% of the monthly turbidity.
            cp = tli(diy) * 0.1
            For dofm = 0 To dp - 1
                dofy = dofm + tnr(diy + 1, sy(diy + 1))
                GHmaxDy(dofy) = 0
                ghexdy(dofy) = 0

                ' Linear interpolation that equals the month's value on day 15 and moves toward
                ' the next month (from day 15 on) or the previous month (before day 15). Example:
                ' dofm=20, span 30, monthly 4 and next 5 give 4 + 5/30 = 4.167.
                If dofm >= 15 Then
                    tlx = (dofm - 15) / (tnr(diy + 1, sy(diy + 1)) - tnr(diy, sy(diy))) * (gm1dm14 - strue) + strue
                Else
                    If diy > 0 Then
                        tlx = (dofm - 15) / (tnr(diy, sy(diy)) - tnr(diy - 1, sy(diy - 1))) * (strue - vm1) + strue
                    Else
                        tlx = (dofm - 15) / 31 * (strue - vm1) + strue ' Dezember/Januar
                    End If
                End If

                rndnext = Rnd()
                ' Turns the uniform u into a zero-centred symmetric value: u=0.5 gives 0, and u
                ' near 1 approaches 1/0.1975 = 5.06, before scaling by cp·b1.
                eps = cp * b1 * (rndnext ^ 0.135 - (1 - rndnext) ^ 0.135) / 0.1975

                ' First-order autoregression: each day keeps 0.7 of the previous day's noise plus
                ' the new step. Day 0 starts at zero.
                If dofy > 0 Then tlnoise(dofy) = a1 * tlnoise(dofy - 1) + eps Else tlnoise(dofy) = 0

                If TL_varied = True Then
                    tl_daily(dofy) = tlx + tlnoise(dofy)
                Else
                    tl_daily(dofy) = tlx
                End If

                ' Keeps the daily turbidity between 0.75 and 1.2 times the interpolated value.
                ' Example: tlx=4 allows 3 to 4.8.
                tl_daily(dofy) = Max(tl_daily(dofy), tlx * 0.75)
                tl_daily(dofy) = Min(tl_daily(dofy), tlx * 1.2)
                tldbi(diy) = tldbi(diy) + tl_daily(dofy)

            Next dofm
            tldbi(diy) = tldbi(diy) / dp
            tldbi(12) = tldbi(12) + tldbi(diy)
        Next diy
        tldbi(12) = tldbi(12) / 12

        For diy = 0 To 11
            strue = tldbi(diy)
            gcsi(diy) = 0 : ghex(diy) = 0 : beammo(diy) = 0
            dp = DaysPerMonth(diy)
            allCS = 0

            For dofm = 0 To dp - 1 'Tag des Monats
                dofy = dofm + tnr(diy + 1, sy(diy + 1))
                GHmaxDy(dofy) = 0 : ghexdy(dofy) = 0
                beamdy(dofy) = 0

                Call Declination(dofy)
                For hi = 0 To 23

                    Call Sonnenwinkel(hi, True)

                    ' Only hours with elevation above 0.01 rad (about 0.57°) get the ESRA model.
                    ' Lower hours are zeroed, including the inputs that GhMaxESRA would otherwise
                    ' carry over.
                    If hs > 0.01 Then

                        ' Refraction correction of the elevation (in radians), followed by the
                        ' Kasten-Young relative air mass. mk2 includes the pressure ratio; dha is
                        ' the sea-level air mass that the Rayleigh formulas use.
                        hst = hs + 0.061359 * (0.1594 + 1.123 * hs + _
                                0.065656 * hs ^ 2) / (1 + 28.9344 * hs + _
                                277.3971 * hs ^ 2)
                        mk2 = pressurex / (Sin(hst) + 0.50572 * Pow((RDTODG * hst + 6.07995), -1.6364))
                        dha = 1 / (Sin(hst) + 0.50572 * Pow((RDTODG * hst + 6.07995), -1.6364))

                        If altitude < 5 Then
                            rp = 1
                        Else
                            rpe1 = 1
                            rpe2 = 1.248174 - 0.011997 * dha + 0.00037 * Pow(dha, 2)
                            rpe3 = 1.68219 - 0.03059 * dha + 0.00089 * Pow(dha, 2)
                            If pressurex >= 0.75 Then
                                dx = (pressurex - 0.75) / 0.25
                                ddx = (1 - pressurex) / 0.25
                                rp = rpe1 * dx + rpe2 * ddx
                            ElseIf pressurex >= 0.5 Then
                                dx = (pressurex - 0.5) / 0.25
                                ddx = (0.75 - pressurex) / 0.25
                                rp = rpe2 * dx + rpe3 * ddx
                            Else
                                rp = rpe3
                            End If
                        End If
                        If dha < 20 Then
                            dr = 1 / (rp * (6.625928 + 1.92969 * dha - 0.170073 * Pow(dha, 2) + 0.011517 * Pow(dha, 3) - 0.000285 * Pow(dha, 4)))
                        Else
                            dr = 1 / (rp * (10.4 + 0.718 * dha))
                        End If

                        TLn = tl_daily(dofy) : TLpr = tl_daily(dofy)
                        Call GhMaxESRA()

                    Else
                        Gcs(dofy, hi) = 0
                        gdif(dofy, hi) = 0
                        GDir(hi) = 0
                        GHexx(hi) = 0
                        TLn = 0 : mk2 = 0 : dr = 0

                    End If

                    GHmaxDy(dofy) = GHmaxDy(dofy) + Gcs(dofy, hi)
                    ghexdy(dofy) = ghexdy(dofy) + GHexx(hi)
                    ' Beam on the horizontal plane. In zeroed hours GDir is 0, so sinhs adds
                    ' nothing there.
                    beamdy(dofy) = GDir(hi) * sinhs + beamdy(dofy)
                Next hi
                ' Dividing the 24 hourly values by 24 gives daily mean irradiance, in the units
                ' that GHmaxMaxEsra compares against.
                GHmaxDy(dofy) = GHmaxDy(dofy) / 24
                gcsi(diy) = gcsi(diy) + GHmaxDy(dofy)

                ghexdy(dofy) = ghexdy(dofy) / 24
                ghex(diy) = ghex(diy) + ghexdy(dofy)
                beamdy(dofy) = beamdy(dofy) / 24
                beammo(diy) = beammo(diy) + beamdy(dofy)

            Next dofm
            gcsi(diy) = gcsi(diy) / dp
            ghex(diy) = ghex(diy) / dp
            beammo(diy) = beammo(diy) / dp
        Next diy

        ' The annual value is the plain mean of the twelve monthly means, not weighted by the
        ' number of days.
        gcsi(12) = 0 : ghex(12) = 0 : beammo(12) = 0
        For diy = 0 To 11
            gcsi(12) = gcsi(12) + gcsi(diy)
            ghex(12) = ghex(12) + ghex(diy)
            beammo(12) = beammo(12) + beammo(diy)
        Next diy

        gcsi(12) = gcsi(12) / 12
        ghex(12) = ghex(12) / 12
        beammo(12) = beammo(12) / 12
    End Sub

    ''' <summary>
    ''' Returns a day of the year for month mon (1 to 12). b is used at latitudes of 30° and above,
    ''' m3 at -30° and below, and a linear blend in between. Example: latitude 0 and mon=6 give
    ''' round(163.5) = 164. Any other mon leaves b and m3 at 0.
    ''' </summary>
    Public Function monmaxday(mon As Object) As Integer
        Dim aa As Integer
        Dim b As Single, m3 As Single
        Dim value As Object = mon

        If (value = 1) Then
            b = 29 : m3 = 4
        ElseIf (value = 2) Then
            b = 57 : m3 = 35
        ElseIf (value = 3) Then
            b = 88 : m3 = 65
        ElseIf (value = 4) Then
            b = 118 : m3 = 93
        ElseIf (value = 5) Then
            b = 149 : m3 = 124
        ElseIf (value = 6) Then
            b = 172 : m3 = 155
        ElseIf (value = 7) Then
            b = 185 : m3 = 210
        ElseIf (value = 8) Then
            b = 217 : m3 = 238
        ElseIf (value = 9) Then
            b = 247 : m3 = 272
        ElseIf (value = 10) Then
            b = 277 : m3 = 301
        ElseIf (value = 11) Then
            b = 308 : m3 = 333
        ElseIf (value = 12) Then
            b = 333 : m3 = 355
        End If

        If latitude > -30 And latitude < 30 Then
            aa = Math.Round((latitude + 30) / 60 * b + (30 - latitude) / 60 * m3)
        Else
            If latitude >= 30 Then aa = Math.Round(b)
            If latitude <= -30 Then aa = Math.Round(m3)
        End If
        monmaxday = aa
    End Function


    ''' <summary>
    ''' Sets the declination, then caches the products that the azimuth formulas in SetHour and
    ''' azs_spez need.
    ''' </summary>
    Public Sub SetDay(dayofye As Object)
        Call Declination(dayofye)
        sinPhicosDec = sinphi * cosdec
        CosPhiSinDec = cosphi * sindec
    End Sub

    Public Sub SetHour(heur As Single, hourdata As Boolean) 'Sonnenstand und Luftmasse zur Stunde
        Call Sonnenwinkel(heur, hourdata)


        ' Zenith angle from sinhs, which is the sunlit-end value for hours with sunrise or sunset.
        Zs = Math.Acos(sinhs)
        Dim hs_in_grad As Single = RDTODG * hs
        cosHs = Cos(hs)
        Dim locazs As Single
        locazs = (sinPhicosDec * Cos(ws) - CosPhiSinDec) / Cos(hs)

        If locazs > 1 Then locazs = 1
        If locazs < -1 Then
            locazs = -1
        End If

        Azs = Sign(ws) * Acos(locazs)
        If hs > 0 Then

            Dim hst_h As Single = hs + 0.061359 * (0.1594 + 1.123 * hs + 0.065656 * hs ^ 2) / (1 + 28.9344 * hs + 277.3971 * hs ^ 2)
            ' Relative air mass with refraction and pressure ratio. At zero elevation Kasten-Young
            ' gives 1/(0.50572·6.07995^-1.6364) = 37.92, which is used for any hour with the sun
            ' below the horizon.
            am = airmass / (Sin(hst_h) + 0.50572 * Pow((RDTODG * hst_h + 6.07995), -1.6364))
        Else
            am = airmass * 37.92
        End If

    End Sub

    ''' <summary>
    ''' Upper bound for hourly beam normal irradiance, taken from the clear-sky beam part scaled by
    ''' f, and using the shared dofy and hi. f is 1.1 up to a daily clearness of 0.6, falls linearly
    ''' to 1.05 at 1, and stays 1.05 above. Example: kt=0.8 gives 1.075.
    ''' </summary>
    Function Beam_max(sinushs As Single) As Single

        If sinushs > 0 Then
            Dim f As Single
            If ktdy(dofy) <= 0.6 Then
                f = 1.1
            ElseIf ktdy(dofy) > 0.6 And ktdy(dofy) <= 1 Then
                f = 1.175 - 0.125 * ktdy(dofy)
            Else
                f = 1.05
            End If
            Beam_max = f * (Gcs(dofy, hi) - gdif(dofy, hi)) / sinushs
            ' If the remaining diffuse part would fall below half the clear-sky diffuse value, the
            ' bound is lowered so exactly that half remains. It becomes 0 when the measured global
            ' value cannot cover even that half.
            If Gh(dofy, hi) - Beam_max * sinushs < gdif(dofy, hi) * 0.5 Then
                If gdif(dofy, hi) * 0.5 < Gh(dofy, hi) Then Beam_max = (Gh(dofy, hi) - gdif(dofy, hi) * 0.5) / sinushs Else Beam_max = 0
            End If
        Else : Beam_max = 0
        End If
    End Function

    ''' <summary>
    ''' Sets the daily ground albedo rhody as a linear function of temperature, with one line for
    ''' snow-covered ground and one for grass, clamped to [0.2, 0.5]. rhouva maps 0.2 to 0.19 and
    ''' 0.5 to 0.69 linearly. Example: 0.35 gives 0.44.
    ''' </summary>
    Public Sub SetAlbedoN() 'Tägliche Albedo aus dem Verlauf der Lufttemperatur
        Dim dp As Short, i As Short, mz As Short
        Dim k2(13) As Single
        Dim t2(13) As Single

        ' And binds tighter than Or. The model runs when no fixed albedo is set and the
        ' STyp/SIndex case does not apply, or whenever the stored albedo on day 1, 90 or 180 is
        ' very low.
        If (Fix_Albedo <= 0) And Not (STyp = 1 And SIndex > 123) Or (rhody(1) <= 0.04 Or rhody(90) <= 0.04 Or rhody(180) <= 0.02) Then
            Dim jotaum1 As Single, tas As Single
            ' Daily temperatures are used only if days 1, 180 and 364 are not the -999 marker;
            ' otherwise monthly means are interpolated.
            If taday(1) > -999 And taday(180) > -999 And taday(364) > -999 Then
                For mz = 0 To 11
                    dp = DaysPerMonth(mz)
                    For dofm = 0 To dp - 1
                        dofy = tnr(mz + 1, sy(mz + 1)) + dofm
                        'Mittlere Tagestemperatur der vergangenen 14 Tage
                        jotaum1 = 0
                        For i = 0 To 13
                            If dofy - i >= 0 Then
                                jotaum1 = jotaum1 + taday(dofy - i)
                            Else
                                ' Days before the start of the year wrap to its end by the year
                                ' length. Example: dofy=3 and i=10 give 3-10+365 = 358.
                                jotaum1 = jotaum1 + taday(dofy - i + tnr(13, sy(13)))
                            End If
                        Next i

                        jotaum1 = jotaum1 / 14
                        If Amount_of_snow() Then
                            ' Example: a 14-day mean of 0 °C gives 0.618 on snow and 0.423 on
                            ' grass; 10 °C on grass gives about 0, which the clamp raises to 0.2.
                            rhody(dofy) = 0.617726 - 0.0441622 * jotaum1 'Schneebedeckt
                        Else
                            rhody(dofy) = 0.422654 - 0.0424783 * jotaum1 'Gras- etc. Flächen
                        End If
                        If rhody(dofy) < 0.2 Then rhody(dofy) = 0.2
                        If rhody(dofy) > 0.5 Then rhody(dofy) = 0.5
                        If rhody(dofy) > 0.2 Then rhouva(dofy) = 0.19 + _
                        (rhody(dofy) - 0.2) / 0.3 * 0.5 Else rhouva(dofy) = 0.19
                        For hi = 0 To 23
                            albedo(dofy, hi) = rhody(dofy)

                        Next hi
                    Next dofm
                Next mz
            Else
                'Monatswerte der Lufttemperatur interpolieren
                If tti(12) < -900 Then
                    For mz = 0 To 12
                        k2(mz) = tti(mz)
                    Next mz
                    Call TaInterPolGeo()
                    For mz = 0 To 12
                        tti(mz) = k2(mz)
                    Next mz
                End If
                ' Shifts the monthly temperatures up by one, so t2(1) to t2(12) are January to
                ' December, with t2(0) as December and t2(13) as January for the wrap.
                For mz = 0 To 12
                    t2(mz + 1) = tti(mz)
                Next mz
                t2(13) = t2(1)
                t2(0) = t2(12)

                For mz = 0 To 11
                    dp = DaysPerMonth(mz)
                    For dofm = 0 To dp - 1 'Tag des Monats
                        dofy = tnr(mz + 1, sy(mz + 1)) + dofm
                        If dofm >= 15 Then ' ab 15. Tag im Monat
                            tas = (((dofm + 1 - 15) / (tnr(mz + 2, sy(mz + 2)) - tnr(mz + 1, sy(mz + 1)))) * (t2(mz + 2) - t2(mz + 1)) + t2(mz + 1))
                        Else
                            tas = (((dofm + 1 - 15) / (tnr(mz + 1, sy(mz + 1)) - tnr(mz, sy(mz))) * (t2(mz + 1) - t2(mz)) + t2(mz + 1)))
                        End If
                        ' Each interpolated value is stored five days later. Days past 360 wrap to
                        ' the start of the year.
                        If dofy <= 360 Then
                            If Amount_of_snow() Then
                                rhody(dofy + 5) = 0.617726 - 0.0441622 * tas 'Schneebedeckt
                            Else
                                rhody(dofy + 5) = 0.422654 - 0.0424783 * tas 'Gras- etc. Flächen
                            End If
                            If rhody(dofy + 5) < 0.2 Then rhody(dofy + 5) = 0.2
                            If rhody(dofy + 5) > 0.5 Then rhody(dofy + 5) = 0.5
                            If rhody(dofy + 5) > 0.2 Then rhouva(dofy + 5) = 0.19 + _
                            (rhody(dofy + 5) - 0.2) / 0.3 * 0.5 Else rhouva(dofy + 5) = 0.19
                        Else
                            If Amount_of_snow() Then
                                rhody(dofy - 361) = 0.617726 - 0.0441622 * tas 'Schneebedeckt
                            Else
                                rhody(dofy - 361) = 0.422654 - 0.0424783 * tas 'Gras- etc. Flächen
                            End If
                            If rhody(dofy - 361) < 0.2 Then rhody(dofy - 361) = 0.2
                            If rhody(dofy - 361) > 0.5 Then rhody(dofy - 361) = 0.5
                            If rhody(dofy - 361) > 0.2 Then rhouva(dofy - 361) = 0.19 + _
                            (rhody(dofy - 361) - 0.2) / 0.3 * 0.5 Else rhouva(dofy - 361) = 0.19
                        End If
                        For hi = 0 To 23
                            albedo(dofy, hi) = rhody(dofy)
                        Next hi
                    Next dofm
                Next mz

                mz = 11
                ' Days 360 to 364 get extra values at day indices 0 to 4, with coefficients that
                ' depend on the alpine box and an altitude above 1500 m.
                For dofy = 360 To 364 ' Jahresende

                    dofm = dofy - tnr(mz + 1, sy(mz + 1))
                    tas = ((dofm - 15) / (tnr(mz + 2, sy(mz + 2)) - tnr(mz + 1, sy(mz + 1))) * (t2(mz + 2) - t2(mz + 1)) + t2(mz + 1))

                    If Alpes(longitude, latitude) And altitude > 1500 Then
                        rhody(dofy - 360) = 0.643 - 0.037 * tas 'Schneebedeckt
                    Else
                        rhody(dofy - 360) = 0.466 - 0.0453 * tas 'Gras- etc. Flächen
                    End If
                    If rhody(dofy - 360) < 0.2 Then rhody(dofy - 360) = 0.2
                    If rhody(dofy - 360) > 0.5 Then rhody(dofy - 360) = 0.5
                    If rhody(dofy) > 0.2 Then rhouva(dofy) = 0.19 + _
                    (rhody(dofy) - 0.2) / 0.3 * 0.5 Else rhouva(dofy) = 0.19
                    For hi = 0 To 23
                        albedo(dofy, hi) = rhody(dofy)
                    Next hi
                Next dofy
            End If
        ElseIf (Not (STyp = 1 And SIndex > 123) And rhody(90) <= 0) Or (Fix_Albedo > 0.0) Then

            ' A fixed albedo is written to all 366 day slots.
            For dofy = 0 To 365
                rhody(dofy) = Fix_Albedo
                If rhody(dofy) > 0.2 Then
                    rhouva(dofy) = 0.19 + (rhody(dofy) - 0.2) / 0.3 * 0.5
                Else
                    rhouva(dofy) = 0.19
                End If
                For hi = 0 To 23
                    albedo(dofy, hi) = rhody(dofy)
                Next hi
            Next dofy
        End If


    End Sub

    ' Mittlere extraterrestrische Einstrahlung eines Monats
    Public Function GetGhex(monat As Object, latitudeX As Object, longitudeX As Object) As Object
        ' Monthly mean extraterrestrial horizontal irradiance at the given point, averaged over
        ' all hours, night included. Only lonrad and latrad are restored afterwards; the cached
        ' latitude terms and Timeshift stay at the values for the requested point.
        dpm = DaysPerMonth(monat) 'Anzahl Tage
        GetGhex = 0

        Dim longEw0 As Single = lonrad
        Dim latE As Single = latrad
        lonrad = longitudeX / RDTODG
        latrad = latitudeX / RDTODG

        Call SetLocation()
        Call SetMeteo()

        For dofm = 0 To dpm - 1 'Tag des Monats
            ' Always uses the leap-year column of tnr for the day index.
            dofy = dofm + tnr(monat + 1, 1)
            Call Declination(dofy)
            For hi = 0 To 23
                Call Sonnenwinkel(hi, True)
                If (hs > 0) Then
                    GetGhex = GetGhex + I0(dofy) * sinhs * sunpart
                End If
            Next hi
        Next dofm

        GetGhex = GetGhex / (dpm * 24)
        lonrad = longEw0
        latrad = latE
    End Function

    Public Sub Monatsname()
        ' Short month names: monname1 holds the German forms and monname2 the English forms, plus
        ' "Year" at index 12.
        monname1(0) = "Jan"
        monname1(1) = "Feb"
        monname1(2) = "Mar"
        monname1(3) = "Apr"
        monname1(4) = "Mai"
        monname1(5) = "Jun"
        monname1(6) = "Jul"
        monname1(7) = "Aug"
        monname1(8) = "Sep"
        monname1(9) = "Okt"
        monname1(10) = "Nov"
        monname1(11) = "Dez"

        monname2(0) = "Jan"
        monname2(1) = "Feb"
        monname2(2) = "Mar"
        monname2(3) = "Apr"
        monname2(4) = "May"
        monname2(5) = "Jun"
        monname2(6) = "Jul"
        monname2(7) = "Aug"
        monname2(8) = "Sep"
        monname2(9) = "Oct"
        monname2(10) = "Nov"
        monname2(11) = "Dec"
        monname2(12) = "Year"

        Dim i As Short, lbdd As String

        ' monname holds label control names: index 13 is the header, 0 to 11 the months and 12 the
        ' footer.
        lbdd = "lbl_Col1H"
        monname(13) = lbdd
        For i = 0 To 11
            lbdd = "lbl_Col1_" & CStr(i)
            monname(i) = lbdd
        Next i
        lbdd = "lbl_Col1F"
        monname(12) = lbdd
    End Sub


    ''' <summary>
    ''' Replaces hourly global and diffuse values with the clear-sky ESRA values from GHmaxHideEsra.
    ''' It then rebuilds the daily means ghdm (hour sum / 24) and the monthly and annual means ghi
    ''' from gcsi, and sets the flags SGF, SIF and GhMaxF.
    ''' </summary>
    Public Sub GHmaxMain()
        Dim ghmaxx As Single, mz2 As Short
        Dim dummy(13) As Single, dummy2(13) As Single

        ghi(12) = 0

        ' When GhMaxF is already set from an earlier run, chain_interpolation runs first.
        If GhMaxF = True Then Call Chain_algorithms.chain_interpolation()
        For mz2 = 0 To 11
            dummy(mz2) = tti(mz2)
            dummy2(mz2) = rhi(mz2)
            ghi(mz2) = 0
        Next mz2

        dummy(0) = tti(12) : dummy(12) = tti(1)
        dummy2(0) = rhi(12) : dummy2(12) = rhi(1)
        ghi(12) = 0

        For mz2 = 0 To 11
            For dofm = 0 To DaysPerMonth(mz2) - 1 'Tag des Monats
                dofy = dofm + tnr(mz2 + 1, sy(mz2 + 1)) 'Tag des Jahres
                ghmaxx = 0
                For hi = 0 To 23
                    Gh(dofy, hi) = Gcs(dofy, hi)
                    tatp(dofy, hi) = -999
                    dh(dofy, hi) = gdif(dofy, hi)
                    ghmaxx = ghmaxx + Gh(dofy, hi)
                Next hi

                ghdm(dofy) = ghmaxx / 24 'Norm auf 1 Tag
            Next dofm
            ghi(mz2) = gcsi(mz2) '  nach ESRA generiert
            ghi(12) = ghi(12) + ghi(mz2)

        Next mz2
        ghi(12) = ghi(12) / 12  '  nach ESRA generiert
        SGF = True
        SIF = -1
        GhMaxF = True
    End Sub

    Function Amount_of_snow()
        ' Returns -1 (True in VB) when the three winter months (Dec–Feb in the north, Jun–Aug in
        ' the south) average below -3 °C and their rri values sum to more than 150. Example: -5,
        ' -4 and -2 with 60+50+50 gives -1.
        If (latitude > 0) Then 'nord
            If ((tti(11) + tti(0) + tti(1)) / 3 < -3 And (rri(11) + rri(0) + rri(1)) > 150) Then
                Amount_of_snow = -1 '  true
            Else
                Amount_of_snow = 0 'false
            End If
        Else
            If ((tti(5) + tti(6) + tti(7)) / 3 < -3 And (rri(5) + rri(6) + rri(7)) > 150) Then
                Amount_of_snow = -1 '  true
            Else
                Amount_of_snow = 0 'false
            End If
        End If
    End Function

    Function Alpes(ByVal X As Single, ByVal Y As Single) As Boolean
        Alpes = True
        ' A fixed box of longitude 5° to 16° and latitude 44° to just under 48°.
        If X > 16 Or X < 5 Or Y < 44 Or Y >= 48 Then Alpes = False
    End Function
End Module
