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

    Public Sub CM_read()
        ' to be written: generator issue
    End Sub

    Public Sub KTdGenCs()
        ' to be written: generator issue
    End Sub

    Public Sub KThGenSODA_mp_v2()
        ' to be written: generator issue
    End Sub

    Public Sub KThGenSODA_hv_v2()
        ' to be written: generator issue
    End Sub

    Public Sub DiffuseBeam2()
        ' to be written: generator issue
    End Sub

    Public Sub CloudFactor()
        ' to be written: generator issue
    End Sub

    Public Sub SkyLuminance()
        ' to be written: generator issue
    End Sub

    Public Sub sunshine_Gen()
        ' to be written: generator issue
    End Sub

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
