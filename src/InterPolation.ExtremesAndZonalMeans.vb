Partial Module InterPolation


    ''' <summary>
    ''' Param = 1 reads radiation and any other value reads temperature. The regional fallback at
    ''' AllDone runs for temperature only when Param = 2.
    ''' </summary>
    Public Sub ReadExtreme(ByVal Param As Short)
        ' Read maximum and minimum of solar radiation and air temperature for surrounding
        Dim Records As Long, Filenum As Short, TOPOstart1 As Short, TOPOincr As Short
        Dim i As Short, j As Short, iname As Short
        Dim LON_in As Single, LAT_in As Single, ALT_in As Single             'geographic location of measurement used for interpolation
        Dim c_del_phi As Single, s_del_phi As Single, c_del_lamb As Single, s_del_lamb As Single, s_del_psi As Single, c_del_psi As Single, chord As Single, rho As Single
        Dim centralAngle As Single
        Dim Ino As Short, latweight As Single, minRhoGh As Single, minRhoTt As Single
        Dim Array1(57) As Single, Array2(12) As Single
        Dim SUMA As Single, st As Single
        Dim Center As Short, Region As Short, RegionEx As Short, MN_in As Short, strstation As String, Station As String
        Dim ITI10n As Single, ITI10x As Single, IGH10n As Single, IGH10x As Single
        Dim FileExtreme As String
        If Param = 1 Then GoTo readradiation
        'Read temperature
        Try      'Read by default closest point.
            filenum = FreeFile()
            FileOpen(filenum, datadir & "tt_smm.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Default, 232)      'Array1: first register = unit, then lon, lat, alt and monthly values
            Ino = 1
            minRhoTt = 2000.0
            TOPOstart1 = 0
            rho = 1000.0
            Records = 0
            ' The search stops after record 4990, at end of file, or once the last tested station
            ' lies within 1 weighted km of the site. rho only changes for stations inside the 20
            ' degree box.
            Do While Ino <= 4990 And rho > 1.0 And Not EOF(filenum)
                FileGet(filenum, Array1, Ino)
                LON_in = Array1(1)              'Longitude of point used for interpolation
                LAT_in = Array1(2)              'Latitude of point used for interpolation
                ALT_in = Array1(3)              'Altitude of point used for interpolation
                ' A cheap box test in degrees, so trigonometry runs only for stations within 20
                ' degrees in both directions.
                If Math.Abs(LON_in - longitude) < 20.0 And Math.Abs(LAT_in - latitude) < 20.0 Then
                    s_del_phi = Math.Sin(LON_in * DGTORD)                   'arcodistance calculations with weighting of altitude and latitude in the south
                    c_del_phi = Math.Cos(LON_in * DGTORD)
                    s_del_lamb = Math.Sin(lonrad)                               'constant terms 
                    c_del_lamb = Math.Cos(lonrad)
                    s_del_psi = Math.Sin(LAT_in * DGTORD)
                    c_del_psi = Math.Cos(LAT_in * DGTORD)
                    sinHs = Math.Sin(latrad)
                    cosHs = Math.Cos(latrad)
                    ' This is the straight-line distance between the two points as unit vectors
                    ' (cos lat sin lon, cos lat cos lon, sin lat). The arc follows as
                    ' 2*asin(chord/2), so chord 0.1 gives 0.1000 rad, about 638 km.
                    chord = Math.Sqrt((c_del_psi * s_del_phi - cosHs * s_del_lamb) ^ 2 + (c_del_psi * c_del_phi - cosHs * c_del_lamb) ^ 2 + (s_del_psi - sinHs) ^ 2)                'chord length of remaining arc (unit circle)
                    centralAngle = 2 * Math.Asin(chord / 2)                         'arc distance between interpolation points
                    If centralAngle < 0 Then centralAngle = -centralAngle                   'make positive
                    If centralAngle > Math.PI / 2 Then centralAngle = centralAngle - Math.PI / 2      'smaller than half hemisphere 
                    ' Latitude offsets cost more in the north. A site at 0 and a station at 10
                    ' give 1 + 0.3 * 10 * (1 + 0.087) = 4.26. Near the south pole the sine term
                    ' approaches -1 and the factor approaches 1.
                    latweight = 1.0 + 0.3 * Math.Abs(latitude - LAT_in) * (1 + (s_del_psi + sinHs) / 2)                          'weighting by latitude difference
                    ' rho is a weighted distance in km: arc angle times 6378 km, plus 0.1 per unit
                    ' of altitude difference, scaled by latweight. Example: 50 km apart, 300
                    ' higher and latweight 1.2 give 1.2 * sqrt(50^2 + 30^2) = 70.
                    rho = latweight * Math.Sqrt((centralAngle * 6378.0F) ^ 2 + (0.1 * (ALT_in - altitude)) ^ 2)                         'Combine latitude and altitude differences
                    If rho < minRhoTt Then                 'Find minimum distance
                        minRhoTt = rho
                        TOPOstart1 = Ino
                        Records = Array1(0)
                    End If
                End If
                Ino = Ino + 1
            Loop
            ' Array1 holds the last record read, so the best match is read again before its values
            ' are used. With no match, Array1 keeps the last record and minRhoTt stays 2000.
            If TOPOstart1 > 0 Then FileGet(filenum, Array1, TOPOstart1)
            FileClose(filenum)
        Catch ex As Exception
            ' Read errors are not passed on, and the best record found so far is still loaded.
            If TOPOstart1 > 0 Then FileGet(filenum, Array1, TOPOstart1)
            FileClose(filenum)
        End Try
        If minRhoTt <= 200 Then                                               'Write actual data if these are representative for location
            ti10x(12) = 0.0 : ti10n(12) = 0.0
            For i = 0 To 11
                ' Station layout used here: monthly means at 10..21, standard deviations at
                ' 22..33, minima at 34..45, maxima at 46..57. 1.282 is the standard normal 90%
                ' quantile, so mean 15 with deviation 2 gives 12.44 to 17.56.
                ti10n(i) = ttiori(i) - 1.282 * Array1(i + 12 + 10) : ti10x(i) = ttiori(i) + 1.282 * Array1(i + 12 + 10)                      '1.282ss is the same as the 10% probability
                ' The station minimum and maximum are moved by the difference between site and
                ' station mean. Site 15, station mean 14 and minimum 9 give 10. ITI10x holds the
                ' shifted maximum.
                ITI10n = ttiori(i) - (Array1(i + 10) - Array1(i + 24 + 10)) : ITI10x = ttiori(i) - (Array1(i + 10) - Array1(i + 36 + 10))
                Center = Array1(4) : Region = Array1(5)                   'If it is a regional average, do not use the min and max value
                ' A Region minus Center gap of 9 to 12 marks a regional average record, whose
                ' bounds come straight from the shifted minimum and maximum. Otherwise the normal
                ' bounds are clipped so they never pass beyond the shifted extremes.
                If Region - Center > 8 And Region - Center < 13 Then
                    ti10n(i) = ITI10n : ti10x(i) = ITI10x
                Else
                    If ti10n(i) < ITI10n Then ti10n(i) = ITI10n                       'If measurement ittself has a more extreme value, write this value
                    If ti10x(i) > ITI10x Then ti10x(i) = ITI10x
                End If
                ti10x(12) += ti10x(i) : ti10n(12) += ti10n(i)                       'Sum to create annual values
            Next i
            ti10x(12) /= 12 : ti10n(12) /= 12                                       'Average annual values
            ' Indices 6, 8 and 9 hold the station's annual mean, minimum and maximum. Each extreme
            ' is shifted to the site's annual mean ttiori(12).
            timinY = ttiori(12) - (Array1(6) - Array1(8))                            'take yearly maximum and minimum values assuming the same relative amplitude as the minimum
            timaxY = ttiori(12) - (Array1(6) - Array1(9))
            ' Outside Ta_year = 1, every month gets the same offsets as the annual minimum and
            ' maximum, and the annual bounds are recomputed from them.
            If Ta_year <> 1 Then
                ti10x(12) = 0.0 : ti10n(12) = 0.0
                For i = 0 To 11
                    ti10n(i) = ttiori(i) - (Array1(6) - Array1(8)) : ti10x(i) = ttiori(i) - (Array1(6) - Array1(9))
                    ti10x(12) += ti10x(i) : ti10n(12) += ti10n(i)                       'Sum to create annual values
                Next i
                ti10x(12) /= 12 : ti10n(12) /= 12                                       'Average annual values
            End If
        End If
        GoTo AllDone
        'end of read temperature
readradiation: 'Read solar radiation
        Try
            filenum = FreeFile()
            FileOpen(filenum, datadir & "gh_smm.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Default, 232)      'Array1: first register = unit, then lon, lat, alt and monthly values
            Ino = 1
            minRhoGh = 2000.0
            TOPOstart1 = 0
            rho = 1000.0
            Records = 0
            Do While Ino <= 901 And rho > 1.0 And Not EOF(filenum)           'One point is sufficient, you do not need to average several points for minimum and maximum
                FileGet(filenum, Array1, Ino)
                LON_in = Array1(1)              'Longitude of point used for interpolation
                LAT_in = Array1(2)              'Latitude of point used for interpolation
                ALT_in = Array1(3)              'Altitude of point used for interpolation
                Dim dataComplete As Boolean = True
                ' Values below -900 mark missing data. With Gh_year <> 1 only the annual mean (54)
                ' and annual minimum (57) must be present; otherwise every monthly mean and
                ' deviation must be.
                If Gh_year <> 1 Then            'Climate approach, exclude sites with clouds all month
                    If Array1(12 + 45) < -900 Or Array1(12 + 42) < -900 Then dataComplete = False
                Else                            'Climate approach, exclude sites with clouds at least one month 
                    For i = 0 To 11
                        If Array1(i + 12 + 6) < -900 Or Array1(i + 6) < -900 Then dataComplete = False : Exit For
                    Next i
                End If
                If Math.Abs(LON_in - longitude) < 20.0 And Math.Abs(LAT_in - latitude) < 20.0 And dataComplete = True Then
                    s_del_phi = Math.Sin(LON_in * DGTORD)                   'arcodistance calculations with weighting of altitude and latitude in the south
                    c_del_phi = Math.Cos(LON_in * DGTORD)
                    s_del_lamb = Math.Sin(lonrad)                               'constant terms 
                    c_del_lamb = Math.Cos(lonrad)
                    s_del_psi = Math.Sin(LAT_in * DGTORD)
                    c_del_psi = Math.Cos(LAT_in * DGTORD)
                    sinHs = Math.Sin(latrad)
                    cosHs = Math.Cos(latrad)
                    chord = Math.Sqrt((c_del_psi * s_del_phi - cosHs * s_del_lamb) ^ 2 + (c_del_psi * c_del_phi - cosHs * c_del_lamb) ^ 2 + (s_del_psi - sinHs) ^ 2)                'chord length of remaining arc (unit circle)
                    centralAngle = 2 * Math.Asin(chord / 2)                         'arc distance between interpolation points
                    If centralAngle < 0 Then centralAngle = -centralAngle                   'make positive
                    If centralAngle > Math.PI / 2 Then centralAngle = centralAngle - Math.PI / 2      'smaller than half hemisphere 
                    latweight = 1.0 + 0.3 * Math.Abs(latitude - LAT_in) * (1 + (s_del_psi + sinHs) / 2)                          'weighting by latitude difference
                    rho = latweight * Math.Sqrt((centralAngle * 6378.0F) ^ 2 + (0.1 * (ALT_in - altitude)) ^ 2)                         'Combine latitude and altitude differences
                    If rho < minRhoGh Then                 'Find minimum distance
                        minRhoGh = rho
                        TOPOstart1 = Ino
                        Records = Array1(0)
                    End If
                End If
                Ino = Ino + 1
            Loop
            If TOPOstart1 > 0 Then FileGet(filenum, Array1, TOPOstart1)
            FileClose(filenum)
        Catch ex As Exception
            If TOPOstart1 > 0 Then FileGet(filenum, Array1, TOPOstart1)
            FileClose(filenum)
        End Try
        If minRhoGh <= 200 Then                                               'Write actual data if these are representative for location
            gh10x(12) = 0.0 : gh10n(12) = 0.0
            For i = 0 To 11
                ' Radiation is scaled relatively: monthly means at 6..17, deviations at 18..29,
                ' minima at 30..41, maxima at 42..53. Site 200, station mean 180 and deviation 18
                ' give 200 ± 1.282 * 20, that is 174.4 to 225.6.
                gh10n(i) = ghiori(i) - 1.282 * Array1(i + 12 + 6) * ghiori(i) / Array1(i + 6)                      '1.282ss is the same as the 10% probability
                gh10x(i) = ghiori(i) + 1.282 * Array1(i + 12 + 6) * ghiori(i) / Array1(i + 6)
                IGH10n = Array1(i + 24 + 6) * ghiori(i) / Array1(i + 6)
                IGH10x = Array1(i + 36 + 6) * ghiori(i) / Array1(i + 6)
                Center = Array1(4) : Region = Array1(5)                   'If it is a regional average, do not use the min and max value
                If Region - Center > 8 And Region - Center < 13 Then
                    gh10n(i) = IGH10n : gh10x(i) = IGH10x
                Else
                    If gh10n(i) < IGH10n Then gh10n(i) = IGH10n                       'If measurement ittself has a more extreme value, write this value
                    If gh10x(i) > IGH10x Then gh10x(i) = IGH10x
                End If
                gh10x(12) += gh10x(i) : gh10n(12) += gh10n(i)                       'Sum to create annual values
            Next i
            gh10x(12) /= 12 : gh10n(12) /= 12                                       'Average annual values
            ' Annual extremes keep the station's ratio to its annual mean at index 54, with the
            ' maximum at 56 and the minimum at 57.
            ghminY = ghiori(12) * Array1(12 + 45) / Array1(12 + 42)                            'take yearly maximum and minimum values assuming the same relative amplitude as the minimum
            ghmaxY = ghiori(12) * Array1(12 + 44) / Array1(12 + 42)
            If Gh_year <> 1 Then             'For Gh_year = 1, use average maximum and mimimum over all year
                For i = 0 To 11
                    gh10n(i) = ghiori(i) * Array1(12 + 45) / Array1(12 + 42)
                    gh10x(i) = ghiori(i) * Array1(12 + 44) / Array1(12 + 42)
                Next i
            End If
            'get station name
            strstation = "" : Station = "" : FileExtreme = ""
            ' The names file holds two fields per station in record order, so the TOPOstart1-th
            ' pair names the chosen station. If the file is shorter, FileExtreme stays empty.
            iname = 1
            Try
                filenum = FreeFile()
                FileOpen(filenum, datadir & "gh_smm_names_cc.txt", OpenMode.Input)
                Do While Not EOF(filenum)
                    Input(filenum, strstation)         ' Inputting data from file
                    Input(filenum, Station)
                    If iname = TOPOstart1 Then
                        FileExtreme = strstation & ", " & Station
                        Exit Do
                    Else
                        iname += 1
                    End If
                Loop
                FileClose(filenum)
            Catch ex As Exception
                FileClose(filenum)
            End Try
        End If
        GoTo AllDone
        'end of read radiation
AllDone:    'Read extreme for meteorological regions
        ' The regional table is used wherever the nearest station lies beyond 200.
        If Param = 1 And minRhoGh > 200 Or Param = 2 And minRhoTt > 200 Then            'If no nearby measurements, read arrays for meteorological region
            filenum = FreeFile()
            ' Radiation records start at 1 and temperature records at 32. Field 0 is the region
            ' code and fields 1..12 the monthly spreads, in percent for radiation.
            FileOpen(filenum, datadir & "Extreme.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Default, 52)      'Extreme.rdm has array of :1.Center,2.Coast,3.Number,  4. Average GH,tt,ff,rr(mm) and rd(days)
            If Param = 1 Then
                TOPOincr = 0                                        'Location of GH data
            Else
                TOPOincr = 31                                       'Location of TT data
            End If
            Ino = 1
            MN_in = 0
            ' Region codes below 100 use the entry for region 303.
            If MNReg < 100 Then
                RegionEx = 303
            Else
                RegionEx = MNReg
            End If
            ' If no record matches within 32, Array2 keeps the last record read.
            Do While MN_in <> RegionEx And Ino <= 32
                FileGet(filenum, Array2, Ino + TOPOincr)
                MN_in = Array2(0)
                Ino = Ino + 1
            Loop
            FileClose(filenum)
            If Param = 1 Then                               'Write regional extreme data
                gh10x(12) = 0.0
                gh10n(12) = 0.0
                If latitude > 0.0 Then
                    For i = 0 To 11
                        ' Example: ghiori 200 with a spread of 10 percent gives 225.6 and 174.4.
                        gh10x(i) = (ghiori(i)) * (1 + 1.282 * Array2(i + 1) / 100)                '1.282 is the same as the 10% probability
                        gh10n(i) = (ghiori(i)) * (1 - 1.282 * Array2(i + 1) / 100)
                        ' The lower bound is floored at 2, since it would reach zero once the
                        ' spread exceeds 78 percent (1/1.282).
                        If gh10n(i) < 2 Then gh10n(i) = 2
                        gh10x(12) += gh10x(i) : gh10n(12) += gh10n(i)                       'Sum to create annual values
                    Next i
                Else
                    For i = 0 To 11
                        ' The table is ordered by northern months, so in the south month i uses
                        ' the month six away: January reads July, and August reads February.
                        j = i + 6
                        If j > 11 Then j = i - 6
                        gh10x(i) = (ghiori(i)) * (1 + 1.282 * Array2(j + 1) / 100)                '1.282 is the same as the 10% probability
                        gh10n(i) = (ghiori(i)) * (1 - 1.282 * Array2(j + 1) / 100)
                        If gh10n(i) < 2 Then gh10n(i) = 2
                        gh10x(12) += gh10x(i) : gh10n(12) += gh10n(i)                       'Sum to create annual values
                    Next i
                End If
                gh10x(12) /= 12 : gh10n(12) /= 12                                       'Average annual values
                If Gh_year <> 1 Then
                    SUMA = 0
                    For i = 0 To 11 : SUMA += Array2(If(latitude > 0.0, i, (i + 6) Mod 12) + 1) / ghiori(i) : Next i : SUMA /= 12
                    st = 0.015 + 0.311 * SUMA                               'Assume the same relative temporary decrease as for temperature
                    gh10x(12) = 0.0 : gh10n(12) = 0.0
                    For i = 0 To 11
                        gh10x(i) = (ghiori(i)) * (1 + 1.282 * st * (ghiori(12)) / 100)        '1.282ss is the same as the 10% probability
                        gh10n(i) = (ghiori(i)) * (1 - 1.282 * st * (ghiori(12)) / 100)
                        If gh10n(i) < 2 Then gh10n(i) = 2
                        gh10x(12) += gh10x(i) : gh10n(12) += gh10n(i)                       'Sum to create annual values
                    Next i
                    gh10x(12) /= 12 : gh10n(12) /= 12                                       'Average annual values
                End If
            Else
                ti10x(12) = 0.0
                ti10n(12) = 0.0
                If latitude > 0.0 Then
                    For i = 0 To 11
                        ti10x(i) = ttiori(i) + 1.282 * Array2(i + 1)                '1.282ss is the same as the 10% probability
                        ti10n(i) = ttiori(i) - 1.282 * Array2(i + 1)
                        ti10x(12) += ti10x(i) : ti10n(12) += ti10n(i)                       'Sum to create annual values
                    Next i
                Else
                    For i = 0 To 11
                        j = i + 6
                        If j > 11 Then j = i - 6
                        ti10x(i) = ttiori(i) + 1.282 * Array2(j + 1)                '1.282ss is the same as the 10% probability
                        ti10n(i) = ttiori(i) - 1.282 * Array2(j + 1)
                        ti10x(12) += ti10x(i) : ti10n(12) += ti10n(i)                       'Sum to create annual values
                    Next i
                End If
                ti10x(12) /= 12 : ti10n(12) /= 12                                       'Average annual values
                If Ta_year <> 1 Then
                    SUMA = 0
                    For i = 0 To 11 : SUMA += Array2(i + 1) : Next i : SUMA /= 12
                    st = 0.18 + 0.37 * SUMA                               'Assume the same relative temporary decrease as for temperature
                    ti10x(12) = 0.0 : ti10n(12) = 0.0
                    If latitude > 0.0 Then
                        For i = 0 To 11
                            ti10x(i) = ttiori(i) + 1.282 * st                '1.282ss is the same as the 10% probability
                            ti10n(i) = ttiori(i) - 1.282 * st
                            ti10x(12) += ti10x(i) : ti10n(12) += ti10n(i)                       'Sum to create annual values
                        Next i
                    Else
                        For i = 0 To 11
                            j = i + 6
                            If j > 11 Then j = i - 6
                            ti10x(i) = ttiori(i) + 1.282 * st                '1.282ss is the same as the 10% probability
                            ti10n(i) = ttiori(i) - 1.282 * st
                            ti10x(12) += ti10x(i) : ti10n(12) += ti10n(i)                       'Sum to create annual values
                        Next i
                    End If
                    ti10x(12) /= 12 : ti10n(12) /= 12                                       'Average annual values
                End If
            End If
        End If
    End Sub
    Public Sub zonalmean_ff()
        'Read zonal average  wind speed
        Dim i As Short, filenum As Short, j As Short, k As Short, STATION As Short, REGION As Short
        Dim zonalValue As Single
        filenum = FreeFile()
        ffi(12) = 0.0
        Try
            ' The file holds 12 blocks of 31 lines, one block per month, each line being station,
            ' region and value. A later match for MNReg in a block overwrites an earlier one.
            FileOpen(filenum, datadir & "zonalmean_ff.txt", OpenMode.Input)     'Read the script with cluster numbers
            For i = 0 To 11
                For j = 0 To 30                             'Read requested date
                    Input(filenum, STATION) : Input(filenum, REGION) : Input(filenum, zonalValue)
                    If REGION = MNReg Then
                        If latitude > 0.0 Then
                            ffi(i) = zonalValue : ffi(12) += ffi(i)                   'Sum to create annual values
                        Else
                            ' Southern sites move the value six months, so i = 0 is stored at 6
                            ' and i = 8 at 2.
                            k = i + 6
                            If k > 11 Then k = k - 12
                            ffi(k) = zonalValue : ffi(12) += ffi(k)                   'Sum to create annual values
                        End If
                    End If
                Next j
            Next i
            FileClose(filenum)
            ' Missing months stored as -999 pull the sum below -100. If no line matches MNReg the
            ' sum stays 0, giving an annual 0 while the months keep their earlier values.
            If ffi(12) > -100 Then
                ffi(12) /= 12
            Else
                For i = 0 To 11
                    ffi(i) = -999      'initial definition
                Next i
            End If
        Catch ex As Exception
            FileClose(filenum)
            For i = 0 To 11
                ffi(i) = -999      'initial definition
            Next i
            ' After the months are set to -999, the error is rethrown as a plain Exception
            ' carrying only the message.
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    Public Sub zonalmean_rr()
        'Read zonal average precipitation
        Dim i As Short, filenum As Short, j As Short, k As Short, STATION As Short, REGION As Short
        Dim zonalValue As Single
        filenum = FreeFile()
        rri(12) = 0
        Try
            FileOpen(filenum, datadir & "zonalmean_rr.txt", OpenMode.Input)     'Read the script with cluster numbers
            For i = 0 To 11
                For j = 0 To 30                             'Read requested date
                    Input(filenum, STATION) : Input(filenum, REGION) : Input(filenum, zonalValue)
                    If REGION = MNReg Then
                        If latitude > 0.0 Then
                            ' CShort rounds to the nearest whole number, with halves going to
                            ' even. A value outside the Short range throws and ends in the catch
                            ' below.
                            rri(i) = CShort(zonalValue) : rri(12) += rri(i)                   'Sum to create annual values
                        Else
                            k = i + 6
                            If k > 11 Then k = k - 12
                            rri(k) = CShort(zonalValue) : rri(12) += rri(k)                   'Sum to create annual values
                        End If
                    End If
                Next j
            Next i
            FileClose(filenum)
            ' Unlike wind speed, the annual precipitation stays the sum of the twelve months.
            If rri(12) < -100 Then
                For i = 0 To 11
                    rri(i) = -999       'initial definition
                Next i
            End If
        Catch ex As Exception
            FileClose(filenum)
            For i = 0 To 11
                rri(i) = -999       'initial definition
            Next i
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    Public Sub zonalmean_rd()
        'Read zonal average number of rain days
        Dim i As Short, filenum As Short, j As Short, k As Short, STATION As Short, REGION As Short
        Dim zonalValue As Single
        filenum = FreeFile()
        rdi(12) = 0
        Try
            FileOpen(filenum, datadir & "zonalmean_rd.txt", OpenMode.Input)     'Read the script with cluster numbers
            For i = 0 To 11
                For j = 0 To 30                             'Read requested date
                    Input(filenum, STATION) : Input(filenum, REGION) : Input(filenum, zonalValue)
                    ' Region 102 takes its rain days from region 101.
                    If MNReg = 102 Then
                        If REGION = 101 Then                       'Use neighbouring region
                            If latitude > 0.0 Then
                                rdi(i) = zonalValue : rdi(12) += rdi(i)                   'Sum to create annual values
                            Else
                                k = i + 6
                                If k > 11 Then k = k - 12
                                rdi(k) = zonalValue : rdi(12) += rdi(k)                   'Sum to create annual values
                            End If
                        End If
                    ElseIf REGION = MNReg Then
                        If latitude > 0.0 Then
                            rdi(i) = zonalValue : rdi(12) += rdi(i)                   'Sum to create annual values
                        Else
                            k = i + 6
                            If k > 11 Then k = k - 12
                            rdi(k) = zonalValue : rdi(12) += rdi(k)                   'Sum to create annual values
                        End If
                    End If
                Next j
            Next i
            FileClose(filenum)
            ' Annual rain days stay the total of the months, not their mean.
            If rdi(12) < -100 Then
                For i = 0 To 11
                    rdi(i) = -999       'initial definition
                Next i
            End If
        Catch ex As Exception
            FileClose(filenum)
            For i = 0 To 11
                rdi(i) = -999       'initial definition
            Next i
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

End Module
