' Writes the weather year held in shared arrays to files in several layouts: a monthly heating
' summary, a tab-separated monthly table, a fixed-column hourly reference-year text, a simple
' hourly tab-separated list, a per-minute table, and a comma-separated hourly file headed by
' location and ground-temperature records. Each hourly writer walks months 0 to 11, the days of
' each month and hours 0 to 23, and turns month and day into a day-of-year row with tnr and sy.
' FENNOVO_OutputB, TRYOutput and FENNOVO_OutputA call Sonne.SetDay and then Sonne.SetHour before
' they read solar values such as hs and sinhs, so those values match the row being written. An
' error inside a Try block closes the file and is rethrown, either with its own message or with a
' fixed code such as "-15" or "-16".
Imports System.IO

Module OutPut
    Dim HeadLine(2) As String
    Dim UnitLine(2) As String
    Dim LegLine(12) As String
    Dim MonZeile(12) As String
    ''' <summary>
    ''' ms, hor and hor3 are placed around the Bh and Dh column labels in the second header of
    ''' TRYMonsave.
    ''' </summary>
    Dim ms, hor, hor1, hor2, hor3 As String
    Dim HY As Short
    Dim SaveTemp As Boolean

    ''' <summary>
    ''' Writes one space-separated line per month: the values from TaMaxDm, TaMinDm, MaxTI and
    ''' MinTI, then the mean rh for hours 0–10 and for hours 11–23, a sunshine percentage and a
    ''' heating degree-day sum with a base of 15.5.
    ''' </summary>
    Sub FENNOVO_OutputB(ByVal outname2 As String)
        Dim vslop, nslop, summ, daylightHours As Single
        Dim sunshinePercent As Single
        Dim MyMonth As Short
        Dim handle As Short
        Try
            ' FreeFile and FileOpen give a legacy file number, and every later PrintLine in this
            ' routine writes through it.
            handle = FreeFile()
            FileOpen(handle, outname2, OpenMode.Output)

            For MyMonth = 0 To 11
                ' dpm is kept because the rh sums are divided by it after the day loop.
                dpm = Sonne.DaysPerMonth(MyMonth)
                nslop = 0
                vslop = 0
                summ = 0
                daylightHours = 0
                For dofm = 0 To (Sonne.DaysPerMonth(MyMonth) - 1)
                    ' The day-of-year row is the day within the month plus the month's offset from
                    ' tnr, and it indexes the rh and ta arrays.
                    dofy = dofm + tnr(MyMonth + 1, sy(MyMonth + 1))
                    Sonne.SetDay(dofy)
                    ' ws is read after SetDay, so it belongs to this day.
                    Dim ws As Single = Sonne.Wss
                    Dim Je As Single
                    ' When ws is zero and d has the same sign as latitude, the day counts as a
                    ' full 24 daylight hours; any other zero ws gives 0 hours.
                    If (d > 0 And latitude > 0 And ws = 0) Or (d < 0 And latitude < 0 And ws = 0) Then
                        Je = 24
                    Else
                        ' Daylight hours scale linearly with ws: ws = π/2 gives 24 × 0.5 = 12
                        ' hours.
                        Je = 24 * (ws / Math.PI)
                    End If
                    daylightHours += Je
                    For hi = 0 To 23
                        Sonne.SetHour(hi, True)
                        ' Hours 0 to 10 go to nslop and hours 11 to 23 to vslop; they are divided
                        ' by 11 and 13 per day below.
                        If hi < 11 Then nslop += rh(dofy, hi) Else vslop += rh(dofy, hi)
                        ' Only hours colder than 15.5 add to the sum, each adding its shortfall;
                        ' an hour at 10.5 adds 5.
                        If ta(dofy, hi) < 15.5 Then summ += (15.5 - ta(dofy, hi))
                    Next
                Next
                ' Dividing the summed hourly shortfalls by 24 gives degree-days: a 30-day month
                ' held at 10.5 all the time gives 30 × 24 × 5 / 24 = 150.
                summ /= 24

                nslop /= 11 * dpm
                vslop /= 13 * dpm
                ' The sunshine percentage is sdi for the month over the summed daylight hours, so
                ' 120 against 300 gives 40; a month with no daylight writes 0 and avoids a
                ' division by zero.
                If daylightHours > 0 Then sunshinePercent = 100 * sdi(MyMonth) / daylightHours Else sunshinePercent = 0
                Dim sHeating As String
                sHeating = Format(TaMaxDm(MyMonth), "0.0") & " " & Format(TaMinDm(MyMonth), "0.0") & " " & Format(MaxTI(MyMonth), "0.0") & " " & _
                    Format(MinTI(MyMonth), "0.0") & " " & Format(nslop, "0.0") & " " & Format(vslop, "0.0") & " " & Format(sunshinePercent, "0") & " " & Format(summ, "0")
                PrintLine(handle, sHeating)
            Next
            FileClose(handle)
        Catch ex As Exception
            FileClose(handle)
            ' The original error text is dropped, and the caller receives only the code "-15".
            Throw New Exception("-15")
        End Try
    End Sub

    ''' <summary>
    ''' Writes two tab-separated tables of 13 rows each, one row per entry of monname. The first
    ''' table holds bgi, ddi, ffi, a derived vector wind, rri and ppi, and the second holds
    ''' temperature, humidity, radiation, luminance and long-wave values.
    ''' </summary>
    Sub TRYMonsave(ByVal monsavename As String)
        ' Trennz is a tab, so every column is tab-delimited.
        Dim Trennz As String = Chr(9)
        Dim handle As Short
        Try
            handle = FreeFile()
            FileOpen(handle, monsavename, OpenMode.Output)
            ' monname(13) serves as the label of the first header column.
            PrintLine(handle, monname(13) & Trennz & "N" & Trennz & "DD" & Trennz & "FF" & Trennz & "FFv" & Trennz & "RR" & Trennz & "p")
            PrintLine(handle, "")
            Dim MyMonth As Short
            For MyMonth = 0 To 12
                ' Row 12 follows the twelve monthly rows and is set apart from them by a blank
                ' line.
                If MyMonth = 12 Then
                    PrintLine(handle, "")
                End If
                ' The FFv column is 0.97 times ffi, so an ffi of 4.0 gives 3.88 before KoTrm is
                ' applied.
                PrintLine(handle, monname(MyMonth) & Trennz & Format(bgi(MyMonth), "0") & Trennz & Format(ddi(MyMonth), "0") & Trennz & _
                    KoTrm(ffi(MyMonth), 1) & Trennz & KoTrm(0.97 * ffi(MyMonth), 1) & Trennz & Format(rri(MyMonth), "0") & Trennz & Format(ppi(MyMonth), "0"))
            Next
            PrintLine(handle, "")
            PrintLine(handle, "-------------------------------------------------------------------------------")
            PrintLine(handle, "")
            PrintLine(handle, monname(13) & Trennz & "Ta" & Trennz & "Rh" & Trennz & ms & "Bh" & hor & Trennz & ms & "Dh" & hor3 & Trennz & "Lg" & Trennz & "Lup" & Trennz & "Lin")
            PrintLine(handle, "")
            For MyMonth = 0 To 12
                If MyMonth = 12 Then
                    PrintLine(handle, "")
                End If
                ' When SHF is set, the Dh column takes dhhmonth; otherwise it takes DhMonth.
                If SHF Then
                    PrintLine(handle, monname(MyMonth) & Trennz & KoTrm(tti(MyMonth), 1) & Trennz & KoTrm(rhi(MyMonth), 1) & Trennz & Format(bkmonth(MyMonth), "0") & Trennz & Format(dhhmonth(MyMonth), "0") & _
                        Trennz & Format(ghlumm(MyMonth), "0") & Trennz & Format(irdmon(MyMonth), "0") & Trennz & Format(irumon(MyMonth), "0"))
                Else
                    PrintLine(handle, monname(MyMonth) & Trennz & KoTrm(tti(MyMonth), 1) & Trennz & KoTrm(rhi(MyMonth), 1) & Trennz & Format(bkmonth(MyMonth), "0") & Trennz & Format(DhMonth(MyMonth), "0") & _
                        Trennz & Format(ghlumm(MyMonth), "0") & Trennz & Format(irdmon(MyMonth), "0") & Trennz & Format(irumon(MyMonth), "0"))
                End If
            Next
            FileClose(handle)
        Catch ex As Exception
            FileClose(handle)
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the hourly year as fixed-column text: a block of header lines describing the station
    ''' and the columns, then one line per hour. Each field is padded to its width and placed with
    ''' TAB at a fixed column.
    ''' </summary>
    Sub TRYOutput(ByVal HourSaveName As String)
        Dim temp1, monthText, dayText, hourText, windDirText, windVectorText, windSpeedText, beamText, diffuseText, pressureText, airTempText, precipText, ZahTT1, ZahTT2, dateKey, ZahTT4 As String
        Dim MonthAktu As Short
        Dim handle As Short
        Try
            handle = FreeFile()
            FileOpen(handle, HourSaveName, OpenMode.Output)
            ' When the twelfth character from the end of SName is a space, ort1 drops the last
            ' three characters of SName; otherwise ort1 is the whole name.
            Dim ostrasse As String = Right(SName, 12)
            Dim ort1, latss, longss, hoehe As String
            If Left(ostrasse, 1) = Chr(32) Then
                ostrasse = Right(ostrasse, 2)
                ort1 = Left(SName, Len(SName) - 3)
            Else
                ort1 = SName
                ostrasse = ""
            End If

            ' The station name is cut to 20 characters so the header line keeps its layout.
            If Len(ort1) > 20 Then ort1 = Left(ort1, 20)
            latss = KoTrm(Math.Abs(latitude), 2)
            ' Latitude is left-padded to at least 5 characters, and the hemisphere letter comes
            ' from its sign; a latitude of exactly 0 counts as south.
            If Len(latss) < 5 Then latss = " " & latss
            If latitude > 0 Then
                latss = latss & " GRAD N"
            Else
                latss = latss & " GRAD S"
            End If
            longss = KoTrm(Math.Abs(longitude), 2)
            ' Longitude is padded in two steps: a 4-character value gains two spaces and then,
            ' still under 6, one more space, which makes 7. A 5-character value gains one space
            ' and becomes 6.
            If Len(longss) < 5 Then longss = "  " & longss
            If Len(longss) < 6 Then longss = " " & longss
            If longitude > 0 Then
                longss = longss & " GRAD O"
            Else
                longss = longss & " GRAD W"
            End If
            hoehe = Format(altitude, "0") & " METER UEBER NN"
            temp1 = "TRY " & ort1 & " 1900 DWDTRY-FORMAT V1"
            PrintLine(handle, temp1)
            temp1 = "STATION " & ort1
            PrintLine(handle, temp1)
            temp1 = "LAGE " & latss & ". <- B. " & longss & ". <- L. " & hoehe
            PrintLine(handle, temp1)
            temp1 = "DATUM DER ERSTELLUNG: MAI 2003   AENDERUNGSNUMMERN: 0-0"
            PrintLine(handle, temp1)
            PrintLine(handle, "")
            temp1 = "FORMAT(I1, 3I2, 1X, F4.2, 1X, I3, 2(1X,F4.1), 1X, I2, 1X, F4.1, 1X,"
            PrintLine(handle, temp1)
            temp1 = "       F6.1, 1X, F5.1, 1X, F4.2, 1X, I4, 1X, I4, 1X, I7, 1X, I4, 1X, I4)"
            PrintLine(handle, temp1)
            temp1 = "REIHENFOLGE DER PARAMETER:"
            PrintLine(handle, temp1)
            temp1 = "AENDERUNGSNUMMER/TAG/MONAT/STUNDE"
            PrintLine(handle, temp1)
            temp1 = "BEDECKUNG IN ACHTEL (0.0 ... 1.0)                       [-]"
            PrintLine(handle, temp1)
            temp1 = "WINDRICHTUNG, N UEBER O POSITIV                         [GRAD]"
            PrintLine(handle, temp1)
            temp1 = "WINDGESCHWINDIGKEIT, SKALARES MITTEL                    [M/S]"
            PrintLine(handle, temp1)
            temp1 = "WINDGESCHWINDIGKEIT, VEKTORIELLES MITTEL                [M/S]"
            PrintLine(handle, temp1)
            temp1 = "WETTER ZUM TERMIN (DWD-SCHLUESSEL)                      [-]"
            PrintLine(handle, temp1)
            temp1 = "NIEDERSCHLAG [MM/H]"
            PrintLine(handle, temp1)
            temp1 = "LUFTDRUCK AUF STATIONSHOEHE                             [HPA]"
            PrintLine(handle, temp1)
            temp1 = "LUFTTEMPERATUR ['C]"
            PrintLine(handle, temp1)
            temp1 = "RELATIVE LUFTFEUCHTE (0.0 ... 1.0)                      [-]"
            PrintLine(handle, temp1)
            temp1 = "DIREKTE SONNENSTRAHLUNG AUF HORIZONTALER FLAECHE        [W/M**2]"
            PrintLine(handle, temp1)
            temp1 = "DIFFUSE HIMMELSSTRAHLUNG AUF HORIZONTALER FLAECHE       [W/M**2]"
            PrintLine(handle, temp1)
            temp1 = "HELLIGKEIT AUF HORIZONTALER FLAECHE                     [LUX]"
            PrintLine(handle, temp1)
            temp1 = "LANGWELLIGE AUSSTRAHLUNG AUF HORIZONTALER FLAECHE       [W/M**2]"
            PrintLine(handle, temp1)
            temp1 = "ATMOSPHAERISCHE GEGENSTRAHLUNG AUF HORIZONTALER FLAECHE [W/M**2]"
            PrintLine(handle, temp1)
            PrintLine(handle, "")
            ' One line is written per hour of every day, in calendar order.
            For MonthAktu = 0 To 11
                For dofm = 0 To (Sonne.DaysPerMonth(MonthAktu) - 1)
                    dofy = dofm + tnr(MonthAktu + 1, sy(MonthAktu + 1))
                    Sonne.SetDay(dofy)
                    For hi = 0 To 23
                        Sonne.SetHour(hi, True)
                        ' monthText holds the month, dayText the day and hourText the hour,
                        ' each padded to two characters.
                        monthText = MonthAktu + 1
                        If Len(Trim(monthText)) < 2 Then monthText = " " & monthText
                        dayText = dofm + 1
                        If Len(Trim(dayText)) < 2 Then dayText = " " & dayText
                        hourText = hi + 1
                        If Len(Trim(hourText)) < 2 Then hourText = " " & hourText
                        ' dateKey begins with "0", which fills the change-number position named
                        ' first in the parameter order printed above.
                        dateKey = "0" & dayText & monthText & hourText
                        windDirText = Format(dd(dofy, hi), "0")
                        ' Wind direction is right-aligned to 3 characters: 5 becomes "  5" and 45
                        ' becomes " 45".
                        If Len(windDirText) < 2 Then windDirText = "  " & windDirText
                        If Len(windDirText) < 3 Then windDirText = " " & windDirText
                        windSpeedText = KoTrm(ff(dofy, hi), 1)
                        If Len(windSpeedText) < 4 Then windSpeedText = " " & windSpeedText
                        ' The vector-mean wind speed is written as 0.97 times the scalar speed,
                        ' the same factor TRYMonsave uses.
                        windVectorText = KoTrm(ff(dofy, hi) * 0.97, 1)
                        If Len(windVectorText) < 4 Then windVectorText = " " & windVectorText
                        precipText = KoTrm(ppt(dofy, hi), 1)
                        If Len(precipText) < 4 Then precipText = " " & precipText
                        pressureText = KoTrm(prs(dofy, hi), 1)
                        If Len(pressureText) < 6 Then pressureText = " " & pressureText
                        airTempText = KoTrm(ta(dofy, hi), 1)
                        If Len(airTempText) < 4 Then airTempText = "  " & airTempText
                        If Len(airTempText) < 5 Then airTempText = " " & airTempText
                        ' The cascaded checks right-align to 4 characters: a 1-character value
                        ' gains 3 spaces, a 2-character value 2, and a 3-character value 1.
                        beamText = Format(bkz(dofy, hi), "0")
                        If Len(beamText) < 2 Then beamText = "   " & beamText
                        If Len(beamText) < 3 Then beamText = "  " & beamText
                        If Len(beamText) < 4 Then beamText = " " & beamText
                        ' When SHF is set, the diffuse column comes from Dkh instead of dh.
                        If SHF Then
                            diffuseText = Format(Dkh(dofy, hi), "0")
                        Else
                            diffuseText = Format(dh(dofy, hi), "0")
                        End If
                        If Len(diffuseText) < 2 Then diffuseText = "   " & diffuseText
                        If Len(diffuseText) < 3 Then diffuseText = "  " & diffuseText
                        If Len(diffuseText) < 4 Then diffuseText = " " & diffuseText
                        ' The same cascade right-aligns ghlum to 7 characters, so "850" becomes "
                        ' 850".
                        ZahTT1 = Format(ghlum(dofy, hi), "0")
                        If Len(ZahTT1) < 2 Then ZahTT1 = "      " & ZahTT1
                        If Len(ZahTT1) < 3 Then ZahTT1 = "     " & ZahTT1
                        If Len(ZahTT1) < 4 Then ZahTT1 = "    " & ZahTT1
                        If Len(ZahTT1) < 5 Then ZahTT1 = "   " & ZahTT1
                        If Len(ZahTT1) < 6 Then ZahTT1 = "  " & ZahTT1
                        If Len(ZahTT1) < 7 Then ZahTT1 = " " & ZahTT1
                        ' iru is written with its sign reversed.
                        ZahTT2 = Format(-iru(dofy, hi), "0")
                        If Len(ZahTT2) < 2 Then ZahTT2 = "   " & ZahTT2
                        If Len(ZahTT2) < 3 Then ZahTT2 = "  " & ZahTT2
                        If Len(ZahTT2) < 4 Then ZahTT2 = " " & ZahTT2
                        ZahTT4 = Format(ird(dofy, hi), "0")
                        If Len(ZahTT4) < 2 Then ZahTT4 = "   " & ZahTT4
                        If Len(ZahTT4) < 3 Then ZahTT4 = "  " & ZahTT4
                        If Len(ZahTT4) < 4 Then ZahTT4 = " " & ZahTT4
                        ' TAB(n) moves to print column n before each field. bew is divided by 8
                        ' and rh by 100, which fits the 0.0 to 1.0 ranges given for cover and
                        ' humidity in the header.
                        PrintLine(handle, TAB(0), dateKey, TAB(9), KoTrm(bew(dofy, hi) / 8, 2), TAB(14), windDirText, TAB(18), windSpeedText, TAB(23), windVectorText, TAB(31), precipText, TAB(36), _
                        pressureText, TAB(43), airTempText, TAB(49), KoTrm(rh(dofy, hi) / 100, 2), TAB(54), beamText, TAB(59), diffuseText, TAB(64), ZahTT1, TAB(72), ZahTT2, TAB(77), ZahTT4)
                    Next
                Next
            Next
            FileClose(handle)
        Catch ex As Exception
            FileClose(handle)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the station name, a comma-separated line of location values, a tab-separated header
    ''' and then one row per hour of the year with air temperature, global radiation, wind speed and
    ''' relative humidity.
    ''' </summary>
    Sub TPVSolOutput(ByVal HourSaveName As String)
        Dim handle, MyMonth As Short
        Dim dummy As String
        Dim Trennz As String = Chr(9)
        Try
            handle = FreeFile()
            FileOpen(handle, HourSaveName, OpenMode.Output)
            ' WriteLine, unlike PrintLine, writes the name as a quoted string.
            WriteLine(handle, SName)
            ' Latitude and longitude are converted from radians with RadToDeg. Longitude and
            ' IZZone are written with their signs reversed, and IZRM is written as it is.
            dummy = KoTrm(RadToDeg(latrad), 3) & "," & KoTrm(-RadToDeg(lonrad), 3) & "," & Format(altitude, "0") & "," & Format(-IZZone, "0") & "," & Format(IZRM, "0")
            PrintLine(handle, dummy)
            PrintLine(handle, "")
            dummy = "Ta" & Trennz & "Gh" & Trennz & "FF" & Trennz & "RH"
            PrintLine(handle, dummy)
            ' The choice of Gkh or Gh is made once for the whole file, so every row takes the same
            ' source.
            If SHF Then
                For MyMonth = 0 To 11
                    For dofm = 0 To (Sonne.DaysPerMonth(MyMonth) - 1)
                        dofy = dofm + tnr(MyMonth + 1, sy(MyMonth + 1))
                        ' No Sonne calls are made here, because each row reads only stored arrays.
                        For hi = 0 To 23
                            dummy = KoTrm(ta(dofy, hi), 1) & Trennz & Format(Gkh(dofy, hi), "0") & Trennz & KoTrm(ff(dofy, hi), 1) & Trennz & _
                                KoTrm(rh(dofy, hi), 1)
                            PrintLine(handle, dummy)
                        Next
                    Next
                Next
            Else
                For MyMonth = 0 To 11
                    For dofm = 0 To (Sonne.DaysPerMonth(MyMonth) - 1)
                        dofy = dofm + tnr(MyMonth + 1, sy(MyMonth + 1))
                        For hi = 0 To 23
                            dummy = KoTrm(ta(dofy, hi), 1) & Trennz & Format(Gh(dofy, hi), "0") & Trennz & KoTrm(ff(dofy, hi), 1) & Trennz & _
                                KoTrm(rh(dofy, hi), 1)
                            PrintLine(handle, dummy)
                        Next
                    Next
                Next
            End If
            FileClose(handle)
        Catch ex As Exception
            FileClose(handle)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one tab-separated row per minute of the year. Each row holds a shifted date and time
    ''' stamp, minute radiation from ghmi, dhmi, gkmi and dkmi, the sun height, an extraterrestrial
    ''' value, a derived beam value, and temperature and wind speed interpolated from the hourly
    ''' series.
    ''' </summary>
    Sub output_minu(ByVal savename As String)
        Dim strDummy As String
        Dim minTaO, minFF As Single
        Dim TaO, TaU, ffO, ffU As Single
        Dim minBn, I0Value As Single
        Dim dofm_t, monat_t, hi_l1 As Short
        Dim monat, minu, dofy_t, mi_l1 As Short
        Dim fs As FileStream = Nothing
        Try
            ' A FileStream with FileMode.Create replaces any existing file of that name.
            fs = New FileStream(savename, FileMode.Create, FileAccess.Write, FileShare.Write)
            Dim sw As New StreamWriter(fs)
            Trennz = Chr(9)
            strDummy = SName
            sw.WriteLine(strDummy)
            strDummy = KoTrm(RadToDeg(latrad), 3) & "," & KoTrm(-RadToDeg(lonrad), 3) & "," & Format(altitude, "0") & "," & Format(-IZZone, "0") & "," & Format(IZRM, "0")
            sw.WriteLine(strDummy)
            strDummy = "m" & Trennz & "dm" & Trennz & "dy" & Trennz & "h" & Trennz & "mi" & Trennz & "G_Gh" & Trennz & "hs" & Trennz & "G_Gex" & Trennz & "G_Gh_hr" & Trennz & "G_Dh" & Trennz & "G_Gk" & Trennz & _
                "G_Dk" & Trennz & "G_Bn" & Trennz & "Ta" & Trennz & "FF"
            sw.WriteLine(strDummy)
            For monat = 0 To 11
                dpm = Sonne.DaysPerMonth(monat)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monat + 1, sy(monat + 1))
                    ' Declination is set once per day, before the minute-level Sonnenwinkel calls
                    ' that depend on it.
                    Sonne.Declination(dofy)
                    I0Value = Sonne.I0(dofy)
                    For hi = 0 To 23
                        ' TaO and ffO take the next hour. After hour 23 they take hour 0 of the
                        ' next day, except on the last day of the year, which has no next day and
                        ' reuses the current hour.
                        If hi < 23 Then
                            TaO = ta(dofy, hi + 1)
                            ffO = ff(dofy, hi + 1)
                        Else
                            If dofy < tnr(13, sy(13)) - 1 Then
                                TaO = ta(dofy + 1, 0)
                                ffO = ff(dofy + 1, 0)
                            Else
                                TaO = ta(dofy, hi)
                                ffO = ff(dofy, hi)
                            End If
                        End If
                        ' TaU and ffU take the previous hour in the same way; day 0 hour 0 reuses
                        ' itself.
                        If hi > 0 Then
                            TaU = ta(dofy, hi - 1)
                            ffU = ff(dofy, hi - 1)
                        Else
                            If dofy > 0 Then
                                TaU = ta(dofy - 1, 23)
                                ffU = ff(dofy - 1, 23)
                            Else
                                TaU = ta(dofy, hi)
                                ffU = ff(dofy, hi)
                            End If
                        End If
                        For minu = 0 To 59
                            ' Sonnenwinkel receives the fractional hour, so minute 30 of hour 9 is
                            ' 9.5.
                            Sonne.Sonnenwinkel(hi + minu / 60, False)
                            ' A sun below the horizon forces sinhs to 0, which makes the beam
                            ' value and the extraterrestrial column below both 0.
                            If hs < 0 Then sinhs = 0
                            ' Minute data sits in the second index at hi × 60 + minu, from 0 to
                            ' 1439 for each day.
                            If ghmi(dofy, hi * 60 + minu) > 0 And sinhs > 0 Then
                                ' Beam normal is the horizontal beam (global minus diffuse)
                                ' divided by sinhs: 600 global and 200 diffuse at a sinhs of 0.5
                                ' give 800.
                                minBn = (ghmi(dofy, hi * 60 + minu) - dhmi(dofy, hi * 60 + minu)) / sinhs
                            Else
                                minBn = 0
                            End If
                            ' Each hourly value is treated as the value at minute 30. Minutes from
                            ' 30 on move toward the next hour, and minute 59 lies 29/60 of the way
                            ' there.
                            If minu >= 30 Then
                                minTaO = ((minu - 30) / 60) * (TaO - ta(dofy, hi)) + ta(dofy, hi)
                                ' minFF carries wind speed, not temperature, and is written as
                                ' the last column under FF.
                                minFF = ((minu - 30) / 60) * (ffO - ff(dofy, hi)) + ff(dofy, hi)
                            Else
                                ' Before minute 30 the factor is negative, so minute 0 gives cur −
                                ' 0.5 × (cur − prev), the midpoint between the previous hour and
                                ' this one.
                                minTaO = ((minu - 30) / 60) * (ta(dofy, hi) - TaU) + ta(dofy, hi)
                                minFF = ((minu - 30) / 60) * (ff(dofy, hi) - ffU) + ff(dofy, hi)
                            End If
                            ' Each stamp marks the end of its minute, so minute index 0 is
                            ' labelled minute 1 and minute 59 rolls over to minute 0 of the next
                            ' hour.
                            monat_t = monat + 1
                            dofm_t = dofm + 1
                            dofy_t = dofy + 1
                            hi_l1 = hi
                            mi_l1 = minu + 1
                            If mi_l1 = 60 Then
                                mi_l1 = 0
                                hi_l1 = hi_l1 + 1
                                ' A rollover past hour 23 starts hour 0 of the next day, and a day
                                ' past dpm starts day 1 of the next month.
                                If hi_l1 = 24 Then
                                    hi_l1 = 0
                                    dofm_t = dofm_t + 1
                                    dofy_t = dofy_t + 1
                                    ' At the very last minute of December, where the day of year
                                    ' would become 366 or 367 and the day of month 32, the stamp
                                    ' stays on the last day as hour 24, minute 0, and does not
                                    ' roll into a new year.
                                    If dofy_t = 366 And dofm_t = 32 Or dofy_t = 367 And dofm_t = 32 Then
                                        dofy_t = dofy_t - 1
                                        dofm_t = dofm_t - 1
                                        hi_l1 = 24
                                        mi_l1 = 0
                                    ElseIf dofm_t > dpm Then
                                        dofm_t = 1
                                        monat_t = monat_t + 1
                                    End If
                                End If
                            End If
                            ' hs is in radians; RDTODG converts it to degrees. The hourly Gh
                            ' value is repeated on all 60 minute rows.
                            strDummy = Format(monat_t, "0") & Chr(9) & Format(dofm_t, "0") & Chr(9) & Format(dofy_t, "0") & Chr(9) & Format(hi_l1, "0") & Chr(9) & Format(mi_l1, "0") & Chr(9) & Format(ghmi(dofy, hi * 60 + minu), "0") & Chr(9) & _
                                KoTrm(hs * RDTODG, 1) & Chr(9) & Format(I0Value * sinhs * sunpart, "0") & Chr(9) & Format(Gh(dofy, hi), "0") & Chr(9) & Format(dhmi(dofy, hi * 60 + minu), "0") & Chr(9) & _
                                Format(gkmi(dofy, hi * 60 + minu), "0") & Chr(9) & Format(dkmi(dofy, hi * 60 + minu), "0") & Chr(9) & Format(minBn, "0") & Chr(9) & KoTrm(minTaO, 1) & Chr(9) & _
                                KoTrm(minFF, 1)
                            sw.WriteLine(strDummy)
                        Next
                    Next
                Next
            Next
            sw.Flush()
            sw.Close()
        Catch ex As Exception
            ' NotPossFlag is set to -1 before the error is passed on.
            NotPossFlag = -1
            ' The file is closed; a second failure while closing is not passed on.
            Try
                If fs IsNot Nothing Then fs.Close()
            Catch
            End Try
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a comma-separated hourly weather file. It begins with header records for location,
    ''' design conditions, periods, monthly ground temperatures, holidays, comments and data period,
    ''' followed by one record per hour of the year built from several field groups.
    ''' </summary>
    Sub FENNOVO_OutputA(ByVal outname2 As String)
        Dim TRYmonth2, TRYday, TRYhour As String
        Dim globalHoriz, extraHoriz, extraNormal, diffuseHoriz, beamNormal, QLLC, QLLV, Wind, cloudCover, weatherFields, Druck, TAkt As String
        Dim Summe, SummeAnfang, SummeEnde, Gg6 As String
        Dim Gg8 As Short
        Dim FuchtTemp(12) As Single
        Dim i, j As Short
        Dim Cirle As String
        ' For STyp 1, 4, 5, 6 or 7 the station identifier is "999"; for any other type it is the
        ' first 7 characters of SIndex.
        If STyp = 1 Or STyp = 4 Or STyp = 5 Or STyp = 6 Or STyp = 7 Then Cirle = "999" Else Cirle = Left(SIndex, 7)
        ' The file is opened before the Try block, so an error while opening reaches the caller as
        ' raised and not as "-16".
        Dim fs As New FileStream(outname2, FileMode.Create, FileAccess.Write, FileShare.Write)
        Dim sw As New StreamWriter(fs)
        For i = 0 To 11
            ' j shifts the month index: months 0–4 map to 7–11 and months 5–11 map to 0–6.
            If i < 5 Then j = i + 7 Else j = i - 5
            ' The ground temperature is tti(12) plus 0.6 × half of (tti(7) − tti(1)) times
            ' sin(πj/6). Month 8 (j = 3) receives the full amplitude, month 2 the full negative
            ' one, and months 5 and 11 stay at tti(12).
            FuchtTemp(i) = tti(12) + (tti(7) - tti(1)) / 2 * 0.6 * Math.Sin(Math.PI * j / 6)
        Next
        Try
            ' When the third-to-last character of SName is a space, the last two characters become
            ' the region field and the rest becomes the name. Otherwise the region is "-".
            Gg6 = Right(SName, 3)
            If Left(Gg6, 1) = Chr(32) Then
                Gg6 = Right(Gg6, 2)
                SummeAnfang = Left(SName, Len(SName) - 3)
            Else
                SummeAnfang = SName
                Gg6 = "-"
            End If
            If Len(SummeAnfang) > 21 Then SummeAnfang = Left(SummeAnfang, 21)
            Gg8 = InStr(SummeAnfang, ",")
            ' Every comma is removed from the name, so "A,B" becomes "AB" and the name cannot
            ' shift the fields of the comma-separated LOCATION record.
            While Gg8 > 0
                SummeEnde = Left(SummeAnfang, Gg8 - 1) & Right(SummeAnfang, Len(SummeAnfang) - Gg8)
                Gg8 = InStr(SummeEnde, ",")
                SummeAnfang = SummeEnde
            End While
            SummeAnfang = "LOCATION," & SummeAnfang & "," & Gg6 & ",-,MN6," & Cirle & ","
            SummeEnde = KoTrm(latitude, 3) & "," & KoTrm(longitude, 3) & "," & IZZone & "," & altitude
            Summe = SummeAnfang & SummeEnde
            sw.WriteLine(Summe)
            Summe = "DESIGN CONDITIONS,0"
            sw.WriteLine(Summe)
            Summe = "TYPICAL/EXTREME PERIODS,0"
            sw.WriteLine(Summe)
            Summe = "GROUND TEMPERATURES,1,1.0,,,,"
            ' The twelve monthly ground temperatures follow the fixed depth fields, separated by
            ' commas and with no comma after the last one.
            For i = 0 To 11
                Summe = Summe & KoTrm(FuchtTemp(i), 1)
                If i < 11 Then Summe = Summe & ","
            Next
            sw.WriteLine(Summe)
            Summe = "HOLIDAYS/DAYLIGHT SAVINGS,No,0,0,0"
            sw.WriteLine(Summe)
            Summe = "COMMENTS 1, MELDARIA DLL based on METEONORM Version 6.1"
            sw.WriteLine(Summe)
            Summe = "COMMENTS 2,"
            sw.WriteLine(Summe)
            Summe = "DATA PERIODS,1,1,Data,Sunday,1/1,12/31"
            sw.WriteLine(Summe)
            Dim sourceFlags As String = "*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?,"
            For MyMonth As Short = 0 To 11
                For dofm = 0 To (Sonne.DaysPerMonth(MyMonth) - 1)
                    dofy = dofm + tnr(MyMonth + 1, sy(MyMonth + 1))
                    Sonne.SetDay(dofy)
                    For hi = 0 To 23
                        Sonne.SetHour(hi, True)
                        TRYmonth2 = MyMonth + 1
                        ' Month, day and hour are zero-padded to two digits, and hours are written
                        ' from 01 to 24.
                        If Len(Trim(TRYmonth2)) < 2 Then TRYmonth2 = "0" & TRYmonth2
                        TRYday = dofm + 1
                        If Len(Trim(TRYday)) < 2 Then TRYday = "0" & TRYday
                        TRYhour = hi + 1
                        If Len(Trim(TRYhour)) < 2 Then TRYhour = "0" & TRYhour
                        SummeEnde = yearx & "," & TRYmonth2 & "," & TRYday & "," & TRYhour & ",60,"
                        TAkt = KoTrm(ta(dofy, hi), 1) & "," & KoTrm(tatp(dofy, hi), 1) & "," & Format(rh(dofy, hi), "0") & ","
                        ' The extraterrestrial horizontal and normal values are written only while
                        ' hs is positive; at night both are "0". This depends on SetHour having
                        ' updated hs and sinhs for this hour.
                        If hs > 0 Then extraHoriz = Format(Sonne.I0(dofy) * sinhs, "0") : extraNormal = Format(Sonne.I0(dofy), "0") Else extraHoriz = "0" : extraNormal = "0"
                        ' prs is multiplied by 100, so 1013.2 is written as 101320.
                        Druck = Format(prs(dofy, hi) * 100, "0") & "," & extraHoriz & "," & extraNormal & "," & Format(ird(dofy, hi), "0") & ","
                        ' SHF selects which set of global, beam and diffuse arrays feeds the
                        ' record; the other set is ignored.
                        If SHF Then globalHoriz = Format(Gkh(dofy, hi), "0") : beamNormal = Format(BMh(dofy, hi), "0") : diffuseHoriz = Format(Dkh(dofy, hi), "0") Else globalHoriz = Format(Gh(dofy, hi), "0") : beamNormal = Format(Bm(dofy, hi), "0") : diffuseHoriz = Format(dh(dofy, hi), "0")
                        globalHoriz = globalHoriz & "," & beamNormal & "," & diffuseHoriz & ","
                        If hs > 0 Then
                            ' Direct normal illuminance is (ghlum − dhlum) / sinhs, divided by 100
                            ' like the other illuminance fields. It is written only when the sun
                            ' is up and global exceeds diffuse, which keeps the division away from
                            ' a zero sinhs and the result away from negative values.
                            If ghlum(dofy, hi) > dhlum(dofy, hi) Then QLLC = LnTrm0(Format((ghlum(dofy, hi) - dhlum(dofy, hi)) / (sinhs * 100), "0"), 4) Else QLLC = "0"
                        Else
                            QLLC = "0"
                        End If
                        QLLV = Format(ghlum(dofy, hi) / 100, "0") & "," & QLLC & "," & Format(dhlum(dofy, hi) / 100, "0") & ",9999,"
                        Wind = Format(dd(dofy, hi), "0") & "," & KoTrm(ff(dofy, hi), 1) & ","
                        ' Both cover fields scale bew, so a bew of 8 gives 10 and 5.
                        cloudCover = Format(bew(dofy, hi) * 1.25, "0") & "," & Format(bew(dofy, hi) * 0.625, "0") & ",9999,99999,"
                        ' The weather string is chosen from ppt bands (zero, below 0.27, below
                        ' 0.76, larger), with one set of strings when tatp is above 0 and another
                        ' set otherwise.
                        If tatp(dofy, hi) > 0 Then
                            If ppt(dofy, hi) = 0 Then weatherFields = "9,999999999," Else If ppt(dofy, hi) < 0.27 Then weatherFields = "9,909999999," Else If ppt(dofy, hi) < 0.76 Then weatherFields = "9,919999999," Else weatherFields = "9,929999999,"
                        Else
                            If ppt(dofy, hi) = 0 Then weatherFields = "9,999999999," Else If ppt(dofy, hi) < 0.27 Then weatherFields = "9,999099999," Else If ppt(dofy, hi) < 0.76 Then weatherFields = "9,999199999," Else weatherFields = "9,999299999,"
                        End If
                        ' The next field is 10 × exp(−0.075 + 0.07 × tatp): a tatp of 10 gives 10
                        ' × e^0.625 ≈ 18.7, written as "19".
                        weatherFields &= Format(10 * (Math.Exp(-0.075 + 0.07 * tatp(dofy, hi))), "0") & ","
                        ' Cirle is reused to hold the fixed text that closes each hourly record.
                        Cirle = "999,999,99"
                        Summe = SummeEnde & sourceFlags & TAkt & Druck & globalHoriz & QLLV & Wind & cloudCover & weatherFields & Cirle
                        sw.WriteLine(Summe)
                    Next
                Next
            Next ' mo
            sw.Flush()
            sw.Close()
        Catch ex As Exception
            ' Any failure while writing reaches the caller only as "-16", with the file closed.
            Try
                ' Closing the stream is wrapped separately so that a second failure here cannot
                ' replace the "-16" code.
                fs.Close()
            Catch
            End Try
            Throw New Exception("-16")
        End Try
    End Sub
End Module
