' Estimates monthly and annual global radiation for the site held in the module fields latitude,
' longitude and altitude, and writes the results to ghi. Stations within a lat/lon box are read
' from a database table, and the box widens step by step until enough stations lie within a
' distance limit. Each station's monthly value, after an optional factor from station_hhor3.txt,
' is divided by Sonne.GetGhex at the station. An inverse distance weighted mean of these ratios is
' multiplied by GetGhex at the site. Far from stations the result is blended with GhInt_Sat
' values. A station at distance 1 or less takes a separate single-station path, and failures fall
' back to ZonalMean_GH.
Imports System.Data.OleDb

Partial Module InterPolation

    Sub GhInterPolGeo()
        'global radiation interpolation as inverse distance weighted mean
        Dim sqlstr_all As String
        Dim sqlstr_sort As String
        Dim strsel_daily As String
        Dim filterstringgh As String

        Dim icol As Short, irow As Short
        Dim rown As Short, colk As Short
        Dim i As Short, j As Short, k As Short, imon As Short
        Dim irec As Integer
        Dim lat0, lon0 As Single
        Dim sinlat0, coslat0, sinlon0, coslon0 As Single
        Dim sinlatk, coslatk, sinlonk, coslonk As Single
        Dim dista As Single
        Dim nstat As Short
        Dim lonHalfWidth As Single
        Dim dist_limit As Single
        Dim stationIndex As Short
        Dim count As Short, ghexit As Short
        Dim jstat As Short, nsum As Short
        Dim strIDX() As DataRow
        ' Candidate buffers hold indices 0 to 120, which is why a station is only added while
        ' nstat is below 121.
        Dim flag(120) As Short
        Dim wmonrgh(120) As String
        Dim latgh(120) As Single
        Dim altgh(120) As Short
        Dim distgh(120), longh(120) As Single
        Dim flaggh(120) As Short
        Dim name0str(120) As String
        Dim sort_dist0(120), latsort0(120) As Single
        Dim altsort0(120), flaggh0(120) As Short
        Dim lonsort0(120) As Single
        ' Per-station arrays for the monthly loop; k runs below nstat, and nstat is at most 6 by
        ' then, so indices 0 to 5 are enough.
        Dim ghinGHz0(6) As Single 'ghi's in GHz from GHex
        Dim dist(120), alt(120) As Single
        Dim dista0 As Single 'distance from geogr. coordinates
        Dim flinGHz0(5) As Single
        Dim filename As String = datadir & "dat2005pwv.mdb" ' database file for period of application
        Dim adodb As String = "Provider=Microsoft.Jet.OleDb.4.0" _
                   + ";Data Source=" + filename _
                   + ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"
        ' flRed is indexed by month and then by selected station; it holds the per-month factors
        ' read from station_hhor3.txt, with -999 meaning no factor.
        Dim flRedGHz(11, 10), flRed(12, 6), flinGHz(12) As Single
        Dim distance As Single
        Dim ghfac As Object
        Dim NearG As Single  'minimum distance to near neighbour (correct distance)
        Dim altdif As Single
        Dim ghinGHz As Single
        Dim ghinGHzlow, ghinGHzup, ghinGHzlon As Single
        Dim ghinGHzint, ghinGHzmix As Single
        Dim weightSum As Single
        Dim ghinGHface As Single
        Dim wmofile As Double
        Dim testnorth As Single
        Dim intpolfact As Single
        Dim sort_distgh0() As Single

        NotPossFlag = 0
        Try

            Dim TABLE_daily As OleDbDataAdapter, TABLE_mn60 As OleDbDataAdapter
            Dim DS_daily As Object, DS_mn60 As Object

            ' Both tables are loaded into memory before the connection closes; every later Select
            ' filters those DataTables, not the database.
            Dim con As New OleDbConnection(adodb)
            con.Open()

            ' Format 25 reads one of two period-specific tables chosen by Period_AdaptionR; other
            ' formats read the plain radiation table.
            If Formattyp = 25 Then
                If Period_AdaptionR = 1 Then
                    strsel_daily = "SELECT * FROM " & "radiation_8100"
                Else
                    strsel_daily = "SELECT * FROM " & "radiation_6190"
                End If
            Else
                strsel_daily = "SELECT * FROM " & "radiation"
            End If
            TABLE_daily = New OleDbDataAdapter(strsel_daily, con)
            DS_daily = New DataTable("data")
            TABLE_daily.Fill(DS_daily)

            strsel_daily = "SELECT * FROM " & "mn60_stations"
            TABLE_mn60 = New OleDbDataAdapter(strsel_daily, con)
            DS_mn60 = New DataTable("stations")
            TABLE_mn60.Fill(DS_mn60)
            con.Close()

            ' ghi(12) collects the sum of the monthly values and becomes their mean after the
            ' month loop.
            ghi(12) = 0

            ' First search step: a box of plus or minus 2 degrees of latitude and a 200 distance
            ' limit. Later steps use 3, 5, 10 and 20 degrees with limits of 300, 500, 1000 and
            ' 2000.
            dist_limit = 200
            irow = System.Math.Round(latitude - 2, 0)
            colk = System.Math.Round(latitude + 2, 0)
            ' The longitude half-width is the latitude half-width divided by cos(latitude), so the
            ' box keeps a similar east-west extent. For latitude 48, 2/0.669 rounds to 3, and
            ' longitude 10 gives the filter lat > 46 and lat < 50 and lon > 7 and lon < 13. Near
            ' the poles, where the cosine is 0.01 or less, the width is capped at 179.
            If System.Math.Cos(latrad) > 0.01 Then
                lonHalfWidth = System.Math.Round(2.0 / System.Math.Cos(latrad), 0)
                If lonHalfWidth > 179 Then lonHalfWidth = 179
            Else
                lonHalfWidth = 179
            End If
            icol = System.Math.Round(longitude - lonHalfWidth, 0)
            rown = System.Math.Round(longitude + lonHalfWidth, 0)
            If rown > 180 Then
                rown = rown - 360
            End If
            If icol < -180 Then
                icol = icol + 360
            End If
            ' When the east bound has wrapped past 180 or the west bound past -180, the box
            ' crosses the antimeridian and lon must match either side. For longitude 178 and
            ' width 4: lon > 174 or lon < -178; for -178: lon > 178 or lon < -174.
            If (icol > rown) Then
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and (lon > " + CStr(icol) + " or lon < " + CStr(rown) + ")"
            Else
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and lon > " + CStr(icol) + " and lon < " + CStr(rown)
            End If
            sqlstr_all = filterstringgh
            sqlstr_sort = "wmonr DESC"
            strIDX = DS_daily.Select(sqlstr_all, sqlstr_sort, DataViewRowState.CurrentRows)
            ' With one row or none, the 3-degree step is skipped and the search goes straight to 5
            ' degrees. With more than 10 rows it goes straight to station selection. Each step
            ' below does the same test and moves to the next wider box only when 10 or fewer rows
            ' match.
            If strIDX.Length <= 1 Then
                GoTo 200
            End If
            If strIDX.Length > 10 Then
                GoTo 220
            End If

100:
            dist_limit = 300
            irow = System.Math.Round(latitude - 3, 0)
            colk = System.Math.Round(latitude + 3, 0)
            If System.Math.Cos(latrad) > 0.01 Then
                lonHalfWidth = System.Math.Round(3.0 / System.Math.Cos(latrad), 0)
                If lonHalfWidth > 179 Then lonHalfWidth = 179
            Else
                lonHalfWidth = 179
            End If
            icol = System.Math.Round(longitude - lonHalfWidth, 0)
            rown = System.Math.Round(longitude + lonHalfWidth, 0)
            If rown > 180 Then
                rown = rown - 360
            End If
            If icol < -180 Then
                icol = icol + 360
            End If
            If (icol > rown) Then
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and (lon > " + CStr(icol) + " or lon < " + CStr(rown) + ")"
            Else
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and lon > " + CStr(icol) + " and lon < " + CStr(rown)
            End If
            sqlstr_all = filterstringgh
            sqlstr_sort = "wmonr DESC"
            strIDX = DS_daily.Select(sqlstr_all, sqlstr_sort, DataViewRowState.CurrentRows)
            If strIDX.Length > 10 Then
                GoTo 220
            End If

200:
            dist_limit = 500
            irow = System.Math.Round(latitude - 5, 0)
            colk = System.Math.Round(latitude + 5, 0)
            If System.Math.Cos(latrad) > 0.01 Then
                lonHalfWidth = System.Math.Round(5.0 / System.Math.Cos(latrad), 0)
                If lonHalfWidth > 179 Then lonHalfWidth = 179
            Else
                lonHalfWidth = 179
            End If
            icol = System.Math.Round(longitude - lonHalfWidth, 0)
            rown = System.Math.Round(longitude + lonHalfWidth, 0)
            If rown > 180 Then
                rown = rown - 360
            End If
            If icol < -180 Then
                icol = icol + 360
            End If
            If (icol > rown) Then
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and (lon > " + CStr(icol) + " or lon < " + CStr(rown) + ")"
            Else
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and lon > " + CStr(icol) + " and lon < " + CStr(rown)
            End If
            sqlstr_all = filterstringgh
            sqlstr_sort = "wmonr DESC"
            strIDX = DS_daily.Select(sqlstr_all, sqlstr_sort, DataViewRowState.CurrentRows)
            If strIDX.Length > 10 Then
                GoTo 220
            End If
210:
            dist_limit = 1000
            irow = System.Math.Round(latitude - 10, 0)
            colk = System.Math.Round(latitude + 10, 0)
            If System.Math.Cos(latrad) > 0.01 Then
                lonHalfWidth = System.Math.Round(10.0 / System.Math.Cos(latrad), 0)
                If lonHalfWidth > 179 Then lonHalfWidth = 179
            Else
                lonHalfWidth = 179
            End If
            icol = System.Math.Round(longitude - lonHalfWidth, 0)
            rown = System.Math.Round(longitude + lonHalfWidth, 0)
            If rown > 180 Then
                rown = rown - 360
            End If
            If icol < -180 Then
                icol = icol + 360
            End If
            If (icol > rown) Then
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and (lon > " + CStr(icol) + " or lon < " + CStr(rown) + ")"
            Else
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and lon > " + CStr(icol) + " and lon < " + CStr(rown)
            End If
            sqlstr_all = filterstringgh
            sqlstr_sort = "wmonr DESC"
            strIDX = DS_daily.Select(sqlstr_all, sqlstr_sort, DataViewRowState.CurrentRows)
            If strIDX.Length > 10 Then
                GoTo 220
            End If
215:
            ' The 20-degree step is the last one, so selection runs on whatever rows it returns.
            dist_limit = 2000
            irow = System.Math.Round(latitude - 20, 0)
            colk = System.Math.Round(latitude + 20, 0)
            If System.Math.Cos(latrad) > 0.01 Then
                lonHalfWidth = System.Math.Round(20.0 / System.Math.Cos(latrad), 0)
                If lonHalfWidth > 179 Then lonHalfWidth = 179
            Else
                lonHalfWidth = 179
            End If
            icol = System.Math.Round(longitude - lonHalfWidth, 0)
            rown = System.Math.Round(longitude + lonHalfWidth, 0)
            If rown > 180 Then
                rown = rown - 360
            End If
            If icol < -180 Then
                icol = icol + 360
            End If
            If (icol > rown) Then
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and (lon > " + CStr(icol) + " or lon < " + CStr(rown) + ")"
            Else
                filterstringgh = "lat > " + CStr(irow) + " and lat < " + CStr(colk) + " and lon > " + CStr(icol) + " and lon < " + CStr(rown)
            End If
            sqlstr_all = filterstringgh
            sqlstr_sort = "wmonr DESC"
            strIDX = DS_daily.Select(sqlstr_all, sqlstr_sort, DataViewRowState.CurrentRows)
220:
            nstat = 0

            If strIDX.Length > 0 Then
                irec = -1
                Do Until irec = strIDX.Length - 1
                    irec += 1
                    ' A row with a null in column 4 keeps count at 0, so neither test below takes it.
                    count = 0
                    If Not IsDBNull(strIDX(irec).Item(4)) Then
                        ' dista is the straight chord between the two points as unit vectors.
                        ' 2*Asin(chord/2) turns it into the central angle, and multiplying by 6378
                        ' gives the surface distance. For example, 1 degree of latitude gives
                        ' 0.01745 rad, or about 111.
                        lat0 = DGTORD * CSng(strIDX(irec).Item("lat"))
                        lon0 = DGTORD * CSng(strIDX(irec).Item("lon"))
                        sinlon0 = System.Math.Sin(lon0)
                        coslon0 = System.Math.Cos(lon0)
                        sinlonk = System.Math.Sin(lonrad)
                        coslonk = System.Math.Cos(lonrad)
                        sinlat0 = System.Math.Sin(lat0)
                        coslat0 = System.Math.Cos(lat0)
                        sinlatk = System.Math.Sin(latrad)
                        coslatk = System.Math.Cos(latrad)
                        dista = System.Math.Sqrt(((coslat0 * sinlon0 - coslatk * sinlonk) ^ 2) + ((coslat0 * coslon0 - coslatk * coslonk) ^ 2) + ((sinlat0 - sinlatk) ^ 2))

                        dista0 = 2 * System.Math.Asin(dista / 2)
                        If dista0 < 0 Then dista0 = -dista0
                        If dista0 > System.Math.PI / 2 Then dista0 = dista0 - System.Math.PI / 2
                        ' ghfac is 1 when both latitudes are equal. It grows with 0.3 times the
                        ' latitude gap, scaled by RDTODG and by one plus the mean sine of the two
                        ' latitudes, so stations offset north-south count as farther away.
                        ghfac = 1 + 0.3 * System.Math.Abs(latrad - lat0) * RDTODG * (1 + (sinlat0 + sinlatk) / 2)
                        ' Altitude difference enters as a third component at 0.15 per unit. A 111
                        ' surface distance with a 1000 altitude difference gives sqrt(111^2 +
                        ' 150^2), about 187, before ghfac.
                        distance = ghfac * System.Math.Sqrt((dista0 * 6378) ^ 2 + (0.15 * (strIDX(irec).Item("alt") - altitude)) ^ 2)

                        If distance < dist_limit Then
                            count = 0
                            ' count is the number of months with a nonnegative value, so a station
                            ' qualifies only if it has more than 6 usable months.
                            If strIDX(irec).Item("gh1") >= 0 Then count += 1
                            If strIDX(irec).Item("gh2") >= 0 Then count += 1
                            If strIDX(irec).Item("gh3") >= 0 Then count += 1
                            If strIDX(irec).Item("gh4") >= 0 Then count += 1
                            If strIDX(irec).Item("gh5") >= 0 Then count += 1
                            If strIDX(irec).Item("gh6") >= 0 Then count += 1
                            If strIDX(irec).Item("gh7") >= 0 Then count += 1
                            If strIDX(irec).Item("gh8") >= 0 Then count += 1
                            If strIDX(irec).Item("gh9") >= 0 Then count += 1
                            If strIDX(irec).Item("gh10") >= 0 Then count += 1
                            If strIDX(irec).Item("gh11") >= 0 Then count += 1
                            If strIDX(irec).Item("gh12") >= 0 Then count += 1
                        End If

                    End If
                    ' A station at distance 1 or less is treated as the site itself. It needs all
                    ' 12 months at absolute latitude 65 or less, but only more than 6 months above
                    ' that. It becomes the only station, and control goes to the single-station
                    ' path at label 300.
                    If distance <= 1 And ((count > 6 And System.Math.Abs(latitude) > 65) Or (count = 12 And System.Math.Abs(latitude) <= 65)) Then
                        name0str(0) = strIDX(irec).Item("wmonr")
                        sort_dist0(0) = distance
                        latsort0(0) = strIDX(irec).Item("lat")
                        altsort0(0) = strIDX(irec).Item("alt")
                        lonsort0(0) = strIDX(irec).Item("lon")
                        flaggh(0) = 0
                        nstat = 1
                        GoTo 300
                    ElseIf distance < dist_limit And count > 6 And nstat < 121 Then
                        nstat += 1
                        wmonrgh(nstat - 1) = strIDX(irec).Item("wmonr")
                        distgh(nstat - 1) = distance
                        latgh(nstat - 1) = strIDX(irec).Item("lat")
                        altgh(nstat - 1) = strIDX(irec).Item("alt")
                        longh(nstat - 1) = strIDX(irec).Item("lon")
                        flaggh(nstat - 1) = 0
                    End If
                Loop

            End If

            ' If no station qualified, the search restarts one box wider: 200 and 300 go to 500,
            ' 500 goes to 1000, and 1000 goes to 2000. At 2000 there is no further step, so the
            ' code goes on with no stations.
            If nstat = 0 Then
                Select Case dist_limit
                    Case 200 To 300
                        GoTo 200
                    Case 500
                        GoTo 210
                    Case 1000
                        GoTo 215
                End Select
            End If
            ' One or two stations at the 200 or 300 limits also trigger a wider search; at 500 and
            ' above, even a single station is accepted.
            If nstat < 3 Then
                Select Case dist_limit
                    Case 200
                        GoTo 100
                    Case 300
                        GoTo 200
                End Select
            End If

            Dim Sortdist() As Single
            Dim Sortnam() As String

            If nstat > 5 Then

                ' Array.Sort orders the station numbers by distance. IndexOf then finds each
                ' station's original slot to fetch its altitude, latitude and longitude. A
                ' duplicated station number would map to its first slot. Only the nearest 6 are
                ' kept.
                ReDim Sortdist(nstat - 1)
                ReDim Sortnam(nstat - 1)
                Array.Copy(distgh, Sortdist, nstat)
                Array.Copy(wmonrgh, Sortnam, nstat)

                Array.Sort(Sortdist, Sortnam)

                For j = 0 To nstat - 1
                    stationIndex = Array.IndexOf(wmonrgh, Sortnam(j))
                    altsort0(j) = altgh(stationIndex)
                    flaggh0(j) = flaggh(stationIndex)
                    latsort0(j) = latgh(stationIndex)
                    lonsort0(j) = longh(stationIndex)

                Next
                If nstat > 6 Then nstat = 6
                Array.Copy(Sortdist, sort_dist0, nstat)
                Array.Copy(Sortnam, name0str, nstat)
                'segment of code above added January 16, 2012
            ElseIf nstat > 0 Then
                ' With 1 to 5 stations the candidates are copied in the order found, without
                ' sorting.
                Array.Copy(distgh, sort_dist0, nstat)
                Array.Copy(wmonrgh, name0str, nstat)
                Array.Copy(altgh, altsort0, nstat)
                Array.Copy(latgh, latsort0, nstat)
                Array.Copy(longh, lonsort0, nstat)
                Array.Copy(flaggh, flaggh0, nstat)
            ElseIf System.Math.Abs(latitude) >= 62 Then
                GoTo 400
            End If


            Try
                ghexit = FreeFile()

                ' Each record in station_hhor3.txt is a station number followed by 12 monthly
                ' factors. Rows for stations not selected are read and discarded. Selected
                ' stations missing from the file keep -999, and the positive test later skips
                ' their factor.
                FileOpen(ghexit, datadir & "station_hhor3.txt", OpenMode.Input)
                j = 0
                For k = 0 To nstat - 1
                    For i = 0 To 11
                        flRed(i, k) = -999.0
                    Next i
                Next k

                Do While Not EOF(ghexit)
                    j = j + 1
                    Input(ghexit, wmofile)
                    For i = 0 To 11
                        Input(ghexit, flinGHz(i))
                    Next i
                    For k = 0 To nstat - 1
                        If wmofile = name0str(k) Then
                            For i = 0 To 11
                                flRed(i, k) = flinGHz(i)
                            Next i
                        End If
                    Next k
                Loop
                FileClose(ghexit)


            Catch ex As Exception
                FileClose(ghexit)
                ' The file is closed before the error is rethrown as a new exception that carries
                ' only the message.
                Throw New Exception(ex.Message)
            End Try

            For imon = 0 To 11
                jstat = 0
                weightSum = 0
                For k = 0 To nstat - 1
                    flinGHz0(k) = -999.0

                    ' Each station value is turned into a ratio to GetGhex at the station's own
                    ' position. For example, a monthly value of 120 with a factor of 1.05 and
                    ' GetGhex 200 gives 126/200 = 0.63. If GetGhex is 2 or less, the ratio is 0. A
                    ' value of 0 or less with GetGhex above 2 is marked missing as -999.
                    ghinGHz0(k) = Sonne.GetGhex(imon, latsort0(k), lonsort0(k))

                    sqlstr_all = "wmonr = " + name0str(k)
                    sqlstr_sort = "wmonr DESC"
                    Dim FILTER() As DataRow
                    FILTER = DS_daily.Select(sqlstr_all, sqlstr_sort, DataViewRowState.CurrentRows)
                    If (FILTER.Length > 0) Then
                        With FILTER(0)
                            flinGHz0(k) = .Item("gh" & CStr(imon + 1))
                            If flinGHz0(k) > 0 Then
                                If flRed(imon, k) > 0 Then flinGHz0(k) = flRed(imon, k) * flinGHz0(k)
                                If ghinGHz0(k) > 2 Then
                                    flinGHz0(k) = flinGHz0(k) / ghinGHz0(k)
                                Else
                                    flinGHz0(k) = 0.0
                                End If
                            ElseIf ghinGHz0(k) <= 2 Then
                                flinGHz0(k) = 0.0
                            Else
                                flinGHz0(k) = -999
                            End If
                        End With
                    Else
                        flinGHz0(k) = -999
                    End If
                    ' The weight is (1 - f)^2 / f^2, with f = distance / dist_limit. Stations are
                    ' kept only below the limit, so f < 1. For example, f = 0.2 gives 16 and f =
                    ' 0.5 gives 1. A station at distance 0, where f is 0, gets no weight.
                    intpolfact = sort_dist0(k) / dist_limit
                    If flinGHz0(k) > -100 And intpolfact > 0 Then
                        weightSum = weightSum + (1 - intpolfact) ^ 2 / intpolfact ^ 2
                    End If
                Next k

                ' NearG is the smallest distance among the selected stations, and NearestStationGh
                ' lists them nearest first. With 1 to 5 stations they are sorted here; with 6 they
                ' were already sorted above.
                If nstat < 6 And nstat > 0 Then
                    ReDim sort_distgh0(nstat - 1)

                    Array.Copy(name0str, NearestStationGh, nstat)
                    Array.Copy(sort_dist0, sort_distgh0, nstat)

                    Array.Sort(sort_distgh0, NearestStationGh)
                    NearG = sort_distgh0(0)
                ElseIf nstat > 0 Then
                    NearG = sort_dist0(0)
                    For j = 0 To 5
                        NearestStationGh(j) = name0str(j)
                    Next j

                Else
                    ' With no station, NearG is 10000, which forces the satellite blend below.
                    NearG = 10000
                    NearestStationGh(0) = ""
                    NearestStationGh(1) = ""
                    NearestStationGh(2) = ""
                End If

                nearestGh = NearG
                ' altdif compares the site altitude with AltitudeX_mr at the same coordinates and
                ' later sets how much the blend leans back to the station value.
                altdif = System.Math.Abs(altitude - AltitudeX_mr(latitude, longitude))
                If nstat > 0 Then
                    ghinGHface = 0.0
                    nsum = 0
                    For j = 0 To nstat - 1
                        intpolfact = sort_dist0(j) / dist_limit

                        If flinGHz0(j) > -100 And intpolfact > 0 Then
                            ghinGHface = ghinGHface + flinGHz0(j) * ((1 - intpolfact) ^ 2 / intpolfact ^ 2)

                        End If
                    Next j
                    ' If the first station is under 1 away, its own value (ratio times its
                    ' GetGhex) is used directly. Otherwise the weighted mean ratio is scaled by
                    ' GetGhex at the site. For example, ratios 0.6 with weight 16 and 0.7 with
                    ' weight 1 give 10.3/17, about 0.606.
                    If sort_dist0(0) < 1 And flinGHz0(0) > -100 Then
                        ghinGHz = flinGHz0(0) * ghinGHz0(0)
                    ElseIf weightSum > 0 Then
                        ghinGHz = (ghinGHface / weightSum) * Sonne.GetGhex(imon, latitude, longitude)
                    Else
                        ghinGHz = -999.0
                    End If

                Else
                    ghinGHz = -999
                    ghi(imon) = -999.0
                End If
                ' The satellite blend applies only below absolute latitude 62, and only when the
                ' nearest station is more than 50 away or no station value could be formed.
                If (NearG > 50 Or ghinGHz < -99) And System.Math.Abs(latitude) < 62 Then 'interpolate with GhEx in latitude and longitude

                    ' Inside latitude 28 to 62 and longitude -18 to 27, GhInt_Sat_hr is used, with
                    ' a value of 0 replaced by GhInt_Sat. In the one-degree band around that area,
                    ' the two are mixed linearly. At latitude 27.4, for example, the mix is 0.4 of
                    ' GhInt_Sat_hr and 0.6 of GhInt_Sat. When both latitude and longitude fall in
                    ' the band, the two mixes are averaged.
                    If (latitude > 27 And latitude < 63 And longitude > -19 And longitude < 28) Then    'make latitude dependent intergradation
                        testnorth = GhInt_Sat_hr(imon)
                        If testnorth > 0 Then 'points for sat correlation available North
                            If (latitude >= 28 And latitude <= 62 And longitude >= -18 And longitude <= 27) Then
                                ghinGHzlow = testnorth 'we have possibly data, satellite corr factor, from upper range
                                If ghinGHzlow = 0 Then ghinGHzlow = GhInt_Sat(imon)

                            Else
                                If latitude < 28 Then
                                    ghinGHzup = testnorth * (latitude - 27) + GhInt_Sat(imon) * (28 - latitude)

                                End If
                                If latitude > 62 Then
                                    ghinGHzup = testnorth * (63 - latitude) + GhInt_Sat(imon) * (latitude - 62)

                                End If
                                If longitude < -18 Then
                                    ghinGHzlon = testnorth * (longitude + 19) + GhInt_Sat(imon) * (-longitude - 18)
                                End If
                                If longitude > 27 Then
                                    ghinGHzlon = testnorth * (-longitude + 28) + GhInt_Sat(imon) * (longitude - 27)
                                End If
                                If (latitude < 28 Or latitude > 62) And (longitude < -18 Or longitude > 27) Then
                                    ghinGHzlow = (ghinGHzlon + ghinGHzup) / 2
                                Else
                                    If latitude < 28 Or latitude > 62 Then
                                        ghinGHzlow = ghinGHzup
                                    End If
                                    If longitude < -18 Or longitude > 27 Then
                                        ghinGHzlow = ghinGHzlon
                                    End If
                                End If
                            End If

                        Else 'intergradation cross border between operational splines and static splines

                            ghinGHzlow = GhInt_Sat(imon)
                        End If
                    Else
                        ghinGHzlow = GhInt_Sat(imon)
                    End If

                    ' Beyond 300 the satellite value stands alone, unless it is negative.
                    If NearG > 300 Then

                        If ghinGHzlow >= 0 Then
                            ghi(imon) = ghinGHzlow
                        Else
                            ghi(imon) = System.Math.Round(ghinGHz, 1)
                        End If
                    Else


                        If ghinGHzlow >= 0 Then
                            ghinGHzint = System.Math.Round(ghinGHz, 1)
                            If ghinGHzint >= 0 And ghinGHzlow >= 0 Then
                                ' The satellite share is (NearG - 50) / 300; NearG = 200 gives
                                ' half each. For altdif between 200 and 600, the mix is pulled
                                ' linearly back toward the station value: altdif 400 is half mix,
                                ' half station value.
                                ghinGHzmix = ghinGHzint * (1 - (NearG - 50) / 300) + ghinGHzlow * ((NearG - 50) / 300)
                                NotPossFlag = 0
                                If altdif < 200 Then
                                    ghi(imon) = ghinGHzmix
                                ElseIf altdif < 600 Then
                                    ghi(imon) = ghinGHzmix * (1 - (altdif - 200) / 400) + ghinGHzint * ((altdif - 200) / 400)
                                Else
                                    ghi(imon) = ghinGHzmix
                                End If
                            ElseIf ghinGHzint >= 0 Then
                                ghi(imon) = ghinGHzint
                                NotPossFlag = 0
                            ElseIf ghinGHzlow >= 0 Then
                                ghi(imon) = ghinGHzlow
                                NotPossFlag = 0
                            Else
                                ' With neither source usable the month is -999, and ghi(12) is set
                                ' so low that the annual mean ends negative.
                                ghi(imon) = -999.0
                                ghi(12) = -11988
                            End If
                        Else
                            ghi(imon) = System.Math.Round(ghinGHz, 1)
                            NotPossFlag = 0
                        End If

                    End If
                Else
                    ghi(imon) = System.Math.Round(ghinGHz, 1)
                End If
                ' Missing months are left out of the sum; with any of them the annual value is
                ' -999.
                If ghi(imon) > -99 Then
                    ghi(12) = ghi(12) + ghi(imon)
                End If
            Next imon
            ' The month sum becomes the annual mean, which the next line replaces with -999 if any
            ' month is negative.
            ghi(12) = ghi(12) / 12
            If Array.FindIndex(ghi, 0, 12, Function(g) g < 0) >= 0 Then ghi(12) = -999
            ' NStatGhFlag is normally the station count. Below absolute latitude 62, a nearest
            ' station beyond 133 gives 98 minus the count, and one beyond 300 gives 90.
            NStatGhFlag = nstat
            If NearG > 133 And System.Math.Abs(latitude) < 62 Then
                NStatGhFlag = 98 - nstat
                If NearG > 300 Then NStatGhFlag = 90
            End If
            ' At high latitude, if both the third and ninth monthly values are missing, all
            ' results are discarded in favour of the fallback at label 400.
            If ghi(2) < 0 And ghi(8) < 0 And System.Math.Abs(latitude) >= 62 Then
                GoTo 400
            End If
            ' The multi-station path ends here, so the checks after the outer Try are reached only
            ' from the single-station path.
            Exit Sub

300:
            ' Same factor file read as above; here nstat is 1, so only the single station's row is
            ' kept.
            Try

                ghexit = FreeFile()

                FileOpen(ghexit, datadir & "station_hhor3.txt", OpenMode.Input)
                j = 0
                For k = 0 To nstat - 1
                    For i = 0 To 11
                        flRed(i, k) = -999.0
                    Next i
                Next k

                Do While Not EOF(ghexit)
                    j = j + 1
                    Input(ghexit, wmofile)
                    For i = 0 To 11
                        Input(ghexit, flinGHz(i))
                    Next i
                    For k = 0 To nstat - 1
                        If wmofile = name0str(k) Then
                            For i = 0 To 11
                                flRed(i, k) = flinGHz(i)
                            Next i
                        End If
                    Next k
                Loop
                FileClose(ghexit)


            Catch ex As Exception
                FileClose(ghexit)
                Throw New Exception(ex.Message)
            End Try

            nearestGh = sort_dist0(0)
            NearestStationGh(0) = name0str(0)

            For imon = 0 To 11
                sqlstr_all = "wmonr = " + name0str(0)
                sqlstr_sort = "wmonr DESC"
                Dim FILTER() As DataRow
                FILTER = DS_daily.Select(sqlstr_all, sqlstr_sort, DataViewRowState.CurrentRows)
                If (FILTER.Length > 0) Then
                    With FILTER(0)
                        ' The station's raw monthly value is used as it is, multiplied by its
                        ' factor when one is positive. A negative value becomes 0 only where
                        ' GetGhex at the station is 0; otherwise it stays negative.
                        ghinGHz = .Item("gh" & CStr(imon + 1))
                        If ghinGHz < 0 Then
                            ghinGHz0(0) = Sonne.GetGhex(imon, latsort0(0), lonsort0(0))
                            If ghinGHz0(0) = 0 Then ghinGHz = 0.0

                        End If
                        If flRed(imon, 0) > 0 Then ghinGHz = flRed(imon, 0) * ghinGHz


                    End With
                Else
                    ghinGHz = -999
                End If
                ghi(imon) = System.Math.Round(ghinGHz, 1)
                ghi(12) = ghi(12) + ghi(imon)
            Next imon
            ghi(12) = ghi(12) / 12
            ' 99 marks a result taken from one station at the site.
            NStatGhFlag = 99

        Catch ex As Exception
            ' On any error, all 13 values become -999 and the flag 0 before the message is
            ' rethrown.
            For imon = 0 To 12
                ghi(imon) = -999.0
            Next imon

            NStatGhFlag = 0
            Throw New Exception(ex.Message)
        End Try

        ' If NotPossFlag is set or the annual value is -999, ZonalMean_GH is called and the flag
        ' is set back to the station count.
        If NotPossFlag Or ghi(12) = -999 Then
            ZonalMean_GH()
            NStatGhFlag = nstat
        End If
        ' A month missing at the station leaves no annual mean, but its other months stay.
        If Array.FindIndex(ghi, 0, 12, Function(g) g < 0) >= 0 Then ghi(12) = -999
        Exit Sub

400:
        ' Fallback for the high-latitude cases: all values are set to -999 and the nearest
        ' distance to 20000 before ZonalMean_GH is called, and the flag is 0.
        For imon = 0 To 12
            ghi(imon) = -999.0
        Next imon
        nearestGh = 20000.0                                  'corrected for ver 2.0
        NearestStationGh(0) = 0
        ZonalMean_GH()
        NStatGhFlag = 0
    End Sub

End Module
