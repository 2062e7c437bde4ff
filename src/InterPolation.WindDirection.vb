' Estimates the wind direction at the point given by the module's latitude, longitude, latrad,
' lonrad and altitude for twelve slots, ddi(0) to ddi(11), plus a combined value in ddi(12).
' Candidate stations come from an in-memory copy of the winddirection table, searched in boxes
' that widen in steps from 200 to 3000 km until enough stations lie within the current radius. Up
' to six stations are then blended for each slot by averaging their directions as unit vectors,
' weighted by inverse distance. A station within 1 km of the point is used on its own instead. The
' combined value is a mean of vectors weighted by the speeds in ffi(0) to ffi(12), and -999 marks
' every missing result.
Imports System.Math

Partial Module InterPolation
    ''' <summary>
    ''' Every exit path sets all of ddi(0) to ddi(12): the normal paths compute them, while the
    ''' Catch block and jf404 fill them with -999.
    ''' </summary>
    Public Sub DDInterPolGeo()

        Dim sqlstring As String
        Dim i(120) As Short
        ' Candidate stations that pass the distance test, stored side by side at index km-1: id,
        ' distance, latitude, altitude, longitude.
        Dim wmonr(120) As String
        Dim pla(120) As Single
        Dim alm(120) As Short
        Dim dfm(120) As Single
        Dim pln(120) As Single
        ' pld and dfc hold the ids and distances of the chosen stations (at most six); only slots
        ' 0 to km-1 are read, and they are nearest-first only when more than five candidates were
        ' found.
        Dim pld(120) As String
        Dim dfc(6) As Single
        Dim plt(6) As Single
        Dim alt(120) As Short
        Dim plo(6) As Single
        Dim dd(120) As Single
        Dim dff(120) As Single
        Dim vinc As Single
        Dim vxc As Single
        Dim vyc As Single
        Dim vrad As Single
        Dim sdf1, cdf1, pldr, pltr As Single
        Dim sjf, cjf, sjf1, cjf1 As Single
        Dim sdf, cdf, chord, centralAngle, latFactor, stationDistance, qo As Single
        ' Direction of each chosen station for the current slot, or -999 when it has none; six
        ' slots match the cap of six stations.
        Dim ft(5) As Single
        Dim i0, wmos, pls, dda, ddc As Single
        Dim l, km, k, j, m, d As Short
        Dim latSouth, latNorth, dvxc0, dvxc1 As Short
        Dim nk As Integer
        Dim npa As Short
        Dim stationTable As Object
        Dim con_string As String
        Dim conna0 As System.Data.OleDb.OleDbConnection
        Dim qr2005dd As System.Data.OleDb.OleDbDataAdapter
        Dim dat2005dd As Object
        Dim selstringr2005dd As String
        Dim filterr2005dd As Object
        Dim sortcolr2005dd As String
        Dim selectr2005dd() As DataRow

        Dim dbPath As String

        dbPath = DataDir & "dat2005pwv.mdb"
        con_string = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & dbPath & ";Jet OLEDB:Database Password=<database-password>;"

        Try

            ' Both tables are read fully into memory and the connection closed at once, so every
            ' later query is a DataTable.Select on the in-memory wind table.
            conna0 = New System.Data.OleDb.OleDbConnection(con_string)
            conna0.Open()

            'WIND DATA
            selstringr2005dd = "SELECT * FROM winddirection"
            qr2005dd = New System.Data.OleDb.OleDbDataAdapter(selstringr2005dd, conna0)
            dat2005dd = New DataTable("data")
            qr2005dd.Fill(dat2005dd)

            'Station data from mn60_stations
            selstringr2005dd = "SELECT * FROM mn60_stations"
            qr2005dd = New System.Data.OleDb.OleDbDataAdapter(selstringr2005dd, conna0)
            stationTable = New DataTable("stations")
            qr2005dd.Fill(stationTable)

            conna0.Close()

            ' ddi(12) starts at 0, and the combined step later keeps 0 when ffi(12) is not
            ' positive or when both vector sums are zero.
            ddi(12) = 0
            ' Search radius in km. The retry Select Case blocks after the station loop branch on
            ' this value, so each trial's radius must keep matching those Case values.
            vrad = 200
            ' Math.Round rounds halves to even, and the filter bounds are strict. For example,
            ' latitude 52.3 gives lat > 50 and lat < 54, which leaves out a station at exactly
            ' 50.0.
            latSouth = Round(latitude - 2, 0)
            latNorth = Round(latitude + 2, 0)
            ' The east-west half-width is scaled by 1/cos(latitude) so it covers about the same
            ' distance as the north-south one. At latitude 60, cos is 0.5, giving 4 degrees. Near
            ' the poles the division is skipped and 179 is used.
            If Cos(latrad) > 0.01 Then
                vinc = Round(2 / Cos(latrad), 0)
                If vinc > 179 Then
                    vinc = 179
                End If
            Else
                vinc = 179
            End If

            dvxc0 = Round(longitude - vinc, 0)
            dvxc1 = Round(longitude + vinc, 0)

            ' An east edge past 180 is wrapped negative (a west edge past -180 positive), which
            ' makes dvxc0 exceed dvxc1; the OR filter then matches both sides of the date line.
            ' Example: longitude 178, vinc 4 gives lon > 174 or lon < -178.
            If dvxc1 > 180 Then
                dvxc1 = dvxc1 - 360
            End If
            If dvxc0 < -180 Then
                dvxc0 = dvxc0 + 360
            End If

            If dvxc0 > dvxc1 Then
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and (lon > " & CStr(dvxc0) & " or lon < " & CStr(dvxc1) & ")"
            Else
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and lon > " & CStr(dvxc0) & " and lon < " & CStr(dvxc1)
            End If
            sqlstring = CStr(filterr2005dd)
            sortcolr2005dd = "wmonr DESC"

            ' Rows come back sorted by station id in descending order. When five or fewer stations
            ' qualify, this order, not distance, decides which station sits in slot 0.
            selectr2005dd = dat2005dd.Select(sqlstring, sortcolr2005dd, DataViewRowState.CurrentRows)

            ' More than 10 rows go straight to the distance step. Two to ten rows try the 300 km
            ' box. Zero or one row skips that box and goes to the 500 km trial.
            If selectr2005dd.Length > 1 Then
                If selectr2005dd.Length > 10 Then GoTo klar

                'Second trial, after first trial failed to find sufficient number
                '   of stations
1:
                ' Each trial rebuilds the same box with a larger half-width and radius. A row
                ' inside the box is only a candidate, because the distance test below still
                ' applies vrad.
                vrad = 300
                latSouth = Round(latitude - 3, 0)
                latNorth = Round(latitude + 3, 0)
                If Cos(latrad) > 0.01 Then
                    vinc = Round(3 / Cos(latrad), 0)
                    If vinc > 179 Then
                        vinc = 179
                    End If
                Else
                    vinc = 179
                End If
                dvxc0 = Round(longitude - vinc, 0)
                dvxc1 = Round(longitude + vinc, 0)
                If dvxc1 > 180 Then
                    dvxc1 = dvxc1 - 360
                End If
                If dvxc0 < -180 Then
                    dvxc0 = dvxc0 + 360
                End If
                If dvxc0 > dvxc1 Then
                    filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                        & " and (lon > " & CStr(dvxc0) & " or lon < " & CStr(dvxc1) & ")"
                Else
                    filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                        & " and lon > " & CStr(dvxc0) & " and lon < " & CStr(dvxc1)
                End If
                sqlstring = CStr(filterr2005dd)
                sortcolr2005dd = "wmonr DESC"

                selectr2005dd = dat2005dd.Select(sqlstring, sortcolr2005dd, DataViewRowState.CurrentRows)

                ' With 10 or fewer rows here, execution falls through into the 500 km trial.
                If selectr2005dd.Length > 10 Then GoTo klar
            End If

2:
            ' third trial, after second trial failed to find sufficient number
            '   of stations
            vrad = 500
            latSouth = Round(latitude - 5, 0)
            latNorth = Round(latitude + 5, 0)
            If Cos(latrad) > 0.01 Then
                vinc = Round(5 / Cos(latrad), 0)
                If vinc > 179 Then
                    vinc = 179
                End If
            Else
                vinc = 179
            End If
            dvxc0 = Round(longitude - vinc, 0)
            dvxc1 = Round(longitude + vinc, 0)
            If dvxc1 > 180 Then
                dvxc1 = dvxc1 - 360
            End If
            If dvxc0 < -180 Then
                dvxc0 = dvxc0 + 360
            End If
            If dvxc0 > dvxc1 Then
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and (lon > " & CStr(dvxc0) & " or lon < " & CStr(dvxc1) & ")"
            Else
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and lon > " & CStr(dvxc0) & " and lon < " & CStr(dvxc1)
            End If
            sqlstring = CStr(filterr2005dd)
            sortcolr2005dd = "wmonr DESC"

            selectr2005dd = dat2005dd.Select(sqlstring, sortcolr2005dd, DataViewRowState.CurrentRows)

            If selectr2005dd.Length > 10 Then GoTo klar

3:
            'fourth trial, after third trial failed to find sufficient stations.
            vrad = 1000
            latSouth = Round(latitude - 10, 0)
            latNorth = Round(latitude + 10, 0)
            If Cos(latrad) > 0.01 Then
                vinc = Round(10 / Cos(latrad), 0)
                If vinc > 179 Then
                    vinc = 179
                End If
            Else
                vinc = 179
            End If
            dvxc0 = Round(longitude - vinc, 0)
            dvxc1 = Round(longitude + vinc, 0)
            If dvxc1 > 180 Then
                dvxc1 = dvxc1 - 360
            End If
            If dvxc0 < -180 Then
                dvxc0 = dvxc0 + 360
            End If
            If dvxc0 > dvxc1 Then
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and (lon > " & CStr(dvxc0) & " or lon < " & CStr(dvxc1) & ")"
            Else
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and lon > " & CStr(dvxc0) & " and lon < " & CStr(dvxc1)
            End If
            sqlstring = CStr(filterr2005dd)
            sortcolr2005dd = "wmonr DESC"

            selectr2005dd = dat2005dd.Select(sqlstring, sortcolr2005dd, DataViewRowState.CurrentRows)

            If selectr2005dd.Length > 10 Then GoTo klar

4:
            ' Fifth trial, after fourth trial failed to find sufficient stations.
            vrad = 2000
            latSouth = Round(latitude - 20, 0)
            latNorth = Round(latitude + 20, 0)
            If Cos(latrad) > 0.01 Then
                vinc = Round(20 / Cos(latrad), 0)
                If vinc > 179 Then
                    vinc = 179
                End If
            Else
                vinc = 179
            End If
            dvxc0 = Round(longitude - vinc, 0)
            dvxc1 = Round(longitude + vinc, 0)
            If dvxc1 > 180 Then
                dvxc1 = dvxc1 - 360
            End If
            If dvxc0 < -180 Then
                dvxc0 = dvxc0 + 360
            End If
            If dvxc0 > dvxc1 Then
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and (lon > " & CStr(dvxc0) & " or lon < " & CStr(dvxc1) & ")"
            Else
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and lon > " & CStr(dvxc0) & " and lon < " & CStr(dvxc1)
            End If
            sqlstring = CStr(filterr2005dd)
            sortcolr2005dd = "wmonr DESC"
            selectr2005dd = dat2005dd.Select(sqlstring, sortcolr2005dd, DataViewRowState.CurrentRows)
            If selectr2005dd.Length > 10 Then GoTo klar

' The 3000 km trial is the last one, so its rows go to the distance step however many there are.
' It is also reached from the retry logic when the 2000 km radius yields no station.
klar1:      'Sixth trial, after fifth trial failed to find sufficient stations.
            vrad = 3000
            latSouth = Round(latitude - 30, 0)
            latNorth = Round(latitude + 30, 0)
            If Cos(latrad) > 0.01 Then
                vinc = Round(30 / Cos(latrad), 0)
                If vinc > 179 Then
                    vinc = 179
                End If
            Else
                vinc = 179
            End If
            dvxc0 = Round(longitude - vinc, 0)
            dvxc1 = Round(longitude + vinc, 0)
            If dvxc1 > 180 Then
                dvxc1 = dvxc1 - 360
            End If
            If dvxc0 < -180 Then
                dvxc0 = dvxc0 + 360
            End If
            If dvxc0 > dvxc1 Then
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and (lon > " & CStr(dvxc0) & " or lon < " & CStr(dvxc1) & ")"
            Else
                filterr2005dd = "lat > " & CStr(latSouth) & " and lat < " & CStr(latNorth) _
                    & " and lon > " & CStr(dvxc0) & " and lon < " & CStr(dvxc1)
            End If
            sqlstring = CStr(filterr2005dd)
            sortcolr2005dd = "wmonr DESC"

            selectr2005dd = dat2005dd.Select(sqlstring, sortcolr2005dd, DataViewRowState.CurrentRows)

klar:
            ' km counts the stations that pass the distance test, or is set to 1 when a station
            ' lies at the point itself.
            km = 0

            If selectr2005dd.Length > 0 Then
                nk = -1

                While ((nk <> selectr2005dd.Length - 1))
                    nk += 1
                    ' The null check reads the fifth column by position, so the column order of
                    ' winddirection matters. A row with a null there keeps i0 at -999, so neither
                    ' test below takes it.
                    i0 = -999
                    If Not (IsDBNull(selectr2005dd(nk).Item(4))) Then
                        pltr = DGTORD * CSng(selectr2005dd(nk)("lat"))
                        pldr = DGTORD * CSng(selectr2005dd(nk)("lon"))
                        sdf = Sin(pldr)
                        cdf = Cos(pldr)
                        sjf = Sin(lonrad)
                        cjf = Cos(lonrad)
                        sdf1 = Sin(pltr)
                        cdf1 = Cos(pltr)
                        sjf1 = Sin(latrad)
                        cjf1 = Cos(latrad)
                        ' The chord is the straight-line distance between the two points as unit
                        ' vectors (cos lat·sin lon, cos lat·cos lon, sin lat). The central angle
                        ' is 2·asin(chord/2), and multiplying it by 6378 km gives the surface
                        ' distance.
                        chord = Sqrt((cdf1 * sdf - cjf1 * sjf) ^ 2 + (cdf1 * cdf - cjf1 * cjf) ^ 2 + (sdf1 - sjf1) ^ 2)
                        centralAngle = 2 * Asin(chord / 2)
                        If centralAngle < 0 Then centralAngle = -centralAngle
                        If centralAngle > (PI / 2) Then
                            centralAngle = centralAngle - (PI / 2)
                        End If

                        ' Latitude difference in degrees stretches the distance. For a station 1
                        ' degree north of latitude 45: 1 + 0.3·1·(1 + (0.719 + 0.707)/2) ≈ 1.51,
                        ' so 111 km along the surface counts as about 168 km, still inside 200 km.
                        latFactor = 1 + 0.3 * Abs((latrad - pltr)) * RDTODG * (1 + (sdf1 + sjf1) / 2)
                        ' The altitude difference, scaled by 0.1, is combined with the surface
                        ' distance as a second right-angle component before the latitude factor is
                        ' applied.
                        stationDistance = latFactor * Sqrt(((centralAngle * 6378) ^ 2 + (0.1 * (selectr2005dd(nk)("alt") - altitude)) ^ 2))
                        If (stationDistance < vrad) Then ' this to select only stations within the limiting radius
                            i0 = selectr2005dd(nk)("dd3")
                        End If
                    End If

                    ' A station within 1 km is treated as the point itself. It goes into slot 0
                    ' and the code jumps to 680, which copies its own directions and skips any
                    ' weighting.
                    If stationDistance <= 1 And i0 > -990 Then
                        pld(0) = selectr2005dd(nk)("wmonr")
                        dfc(0) = stationDistance
                        plt(0) = selectr2005dd(nk)("lat")
                        alt(0) = selectr2005dd(nk)("alt")
                        plo(0) = selectr2005dd(nk)("lon")
                        km = 1
                        GoTo 680
                    End If

                    ' A station with a valid value inside the radius is appended. It keeps the
                    ' descending-id order of the selection.
                    If stationDistance < vrad And i0 > -990 Then
                        km += 1
                        wmonr(km - 1) = selectr2005dd(nk)("wmonr")
                        dfm(km - 1) = stationDistance
                        pla(km - 1) = selectr2005dd(nk)("lat")
                        alm(km - 1) = selectr2005dd(nk)("alt")
                        pln(km - 1) = selectr2005dd(nk)("lon")
                    End If
                End While
            End If

            ' Check if enough stations has been found in search above.
            If (km = 0) Then
                ' With no station found, the search restarts at the next wider trial after the
                ' current one. Case 200 To 300 covers both the first and second trials. After 3000
                ' km, jf404 sets every output to -999.
                Select Case vrad
                    Case 200 To 300
                        GoTo 2
                    Case 500
                        GoTo 3
                    Case 1000
                        GoTo 4
                    Case 2000
                        GoTo klar1
                    Case 3000
                        GoTo jf404
                End Select

            End If
            ' Fewer than three stations also retries wider, but only after the 200 and 300 km
            ' trials. From 500 km up, one or two stations are accepted.
            If (km < 3) Then
                Select Case vrad
                    Case 200
                        GoTo 1
                    Case 300
                        GoTo 2
                End Select
            End If

            Dim k0() As Single
            Dim k2() As String
            If km > 5 Then
                ReDim k0(km - 1)
                ReDim k2(km - 1)
                Array.Copy(dfm, k0, km)
                Array.Copy(wmonr, k2, km)
                ' Array.Sort(keys, items) moves each id together with its distance, so k2 ends up
                ' in ascending distance order.
                Array.Sort(k0, k2)
                Dim k1 As Short
                For k = 0 To (km - 1)
                    ' The altitude is found again by looking up the id in the unsorted list. With
                    ' duplicate ids, IndexOf returns the first match.
                    k1 = Array.IndexOf(wmonr, k2(k))
                    alt(k) = alm(k1)
                Next

                ' Only the six nearest are kept after sorting; this matches the six slots of ft.
                If km > 6 Then
                    km = 6
                End If
                Array.Copy(k0, dfc, km)
                Array.Copy(k2, pld, km)

            Else
                ' With one to five stations there is no sorting, so they keep the descending-id
                ' order from the selection.
                If km > 0 Then
                    Array.Copy(dfm, dfc, km)
                    Array.Copy(wmonr, pld, km)
                    Array.Copy(alm, alt, km)
                End If
            End If
            'Stations are placed in order of nearest stations using the nearest real data observation

            l = 0
            ' One pass for each slot l = 0 to 11, reading columns dd1 to dd12 of each chosen
            ' station.
            Do
                m = 0
                wmos = 0.00

                For j = 0 To (km - 1)
                    ft(j) = -999
                    ' The station's row is found again by id. The first row of the result supplies
                    ' the slot's direction.
                    sqlstring = "wmonr = " & pld(j)
                    sortcolr2005dd = "wmonr DESC"
                    selectr2005dd = dat2005dd.Select(sqlstring, sortcolr2005dd, DataViewRowState.CurrentRows)
                    If selectr2005dd.Length > 0 Then
                        ft(j) = selectr2005dd(0).Item("dd" & CStr(l + 1))
                    Else
                        ft(j) = -999
                    End If

                    ' The weight is ((1-p)/p)^2 with p = distance/radius. At radius 200, 100 km
                    ' gives p = 0.5 and weight 1, while 50 km gives p = 0.25 and weight 9. A
                    ' station at the radius edge gets weight 0.
                    pls = dfc(j) / vrad
                    ' Values of -100 or below, such as -999, are missing and are left out of both
                    ' the weight sum and the vector sums.
                    If ft(j) > -100 And pls > 0 Then
                        wmos += (1 - pls) ^ 2 / pls ^ 2
                    End If
                Next

                qo = 10000
                For j = 0 To (km - 1)
                    If (dfc(j) > 0 And dfc(j) < qo) Then qo = dfc(j)
                Next

                ' Directions are averaged as weighted unit vectors (east in dda, north in ddc), so
                ' 350 and 10 give 0, not 180.
                dda = 0.00
                ddc = 0.00
                d = 0
                For j = 0 To (km - 1)
                    pls = dfc(j) / vrad
                    If ft(j) > -100 And pls > 0 Then
                        ' The sine sum is the east component and the cosine sum the north
                        ' component, so Atan2(dda, ddc) gives a compass bearing.
                        dda += Sin(ft(j) * DGTORD) * ((1 - pls) ^ 2 / pls ^ 2)
                        ddc += Cos(ft(j) * DGTORD) * ((1 - pls) ^ 2 / pls ^ 2)
                    End If
                Next

                ' Special for situation that obs station is present.
                If ((dfc(0) < 1) And (ft(0) > -80)) Then
                    i0 = ft(0)
                Else

                    ' wmos > 0 means at least one station had a valid value and a positive weight.
                    ' Example: 90 degrees with weight 9 and 180 with weight 1 give dda = 9 and ddc
                    ' = -1, so Atan2 gives about 96.3 degrees.
                    If wmos > 0 Then
                        i0 = (Atan2(dda, ddc) * RDTODG + 360) Mod 360
                    Else
                        i0 = -999
                    End If
                End If

                ' ddi holds Short values, as the -999S search below shows. The one-decimal result
                ' is therefore rounded again to a whole degree when it is stored.
                ddi(l) = Round(i0, 1)

                ' Section to calculate the average direction from each hour
                ' scalar average of vectors.
                vyc = ffi(l) * Cos(ddi(l) * DGTORD) + vyc
                ' The components are weighted by the slot's speed ffi(l). A -999 direction still
                ' adds a term here, but the check after the loop then sets ddi(12) to -999.
                vxc = ffi(l) * Sin(ddi(l) * DGTORD) + vxc
                l += 1
                npa = km
            Loop While (l <= 11)
            'calculation of Global wind direction
            If ffi(12) > 0 Then
                ' The vector components are turned into a compass bearing through the quadrant of
                ' vxc. For example, vxc = 1 and vyc = 1 give 90 - 45 = 45, and vxc = -1 with vyc =
                ' 1 gives 270 - (-45) = 315.
                If vxc > 0 Then
                    ddi(12) = Round(90 - RDTODG * Atan(vyc / vxc))
                ElseIf vxc < 0 Then
                    ddi(12) = Round(270 - RDTODG * Atan(vyc / vxc))
                ElseIf vyc > 0 Then
                    ' With no east component, north is written as 360 rather than 0. When both
                    ' sums are zero, ddi(12) keeps its earlier 0.
                    ddi(12) = 360
                ElseIf vyc < 0 Then
                    ddi(12) = 180
                End If
            Else
                ' ddi(12) still holds the 0 stored before the search, so this gives 0.
                ddi(12) = CShort(ddi(12) / 12)
            End If
            ' Any missing direction or speed in slots 0 to 11 makes the combined value -999,
            ' whatever was computed above.
            If Array.IndexOf(ddi, -999S, 0, 12) >= 0 Or Array.IndexOf(ffi, -999.0F, 0, 12) >= 0 Then ddi(12) = -999
            Exit Sub


680:
            'Direction taken from the single station at the location
            l = 0
            ' Same per-slot loop for the single station at the point: its dd1 to dd12 values are
            ' copied directly, or -999 if its row is not found.
            Do
                sqlstring = "wmonr = " & pld(0)
                sortcolr2005dd = "wmonr DESC"
                selectr2005dd = dat2005dd.Select(sqlstring, sortcolr2005dd, DataViewRowState.CurrentRows)
                If selectr2005dd.Length > 0 Then
                    i0 = selectr2005dd(0).Item("dd" & CStr(l + 1))
                Else
                    i0 = -999
                End If
                ddi(l) = Round(i0, 1)

                ' The speed-weighted vector sums feed the same combined-direction step as the
                ' multi-station path.
                vyc = ffi(l) * Cos(ddi(l) * DGTORD) + vyc
                vxc = ffi(l) * Sin(ddi(l) * DGTORD) + vxc

                l += 1
            Loop While (l <= 11)
            ' Identical conversion to the one after the multi-station loop, including the 360 and
            ' 180 cases and the 0 kept when both sums are zero.
            If ffi(12) > 0 Then
                If vxc > 0 Then
                    ddi(12) = Round(90 - RDTODG * Atan(vyc / vxc))
                ElseIf vxc < 0 Then
                    ddi(12) = Round(270 - RDTODG * Atan(vyc / vxc))
                ElseIf vyc > 0 Then
                    ddi(12) = 360
                ElseIf vyc < 0 Then
                    ddi(12) = 180
                End If
            Else
                ddi(12) = CShort(ddi(12) / 12)
            End If
            ' A missing slot direction or speed again forces the combined value to -999.
            If Array.IndexOf(ddi, -999S, 0, 12) >= 0 Or Array.IndexOf(ffi, -999.0F, 0, 12) >= 0 Then ddi(12) = -999
        Catch ex As Exception
            ' Any exception while loading or computing leaves every slot and the combined value at
            ' -999.
            l = 0
            Do
                ddi(l) = -999
                ddi(12) = -999
                l += 1
            Loop While (l <= 12)
        End Try
        Exit Sub

jf404:
        'No wind stations found
        l = 0
        Do
            ' Reached from the retry logic when even the 3000 km radius finds no station. All
            ' thirteen outputs become -999.
            ddi(l) = -999
            l += 1
        Loop While (l <= 12)

        Exit Sub
    End Sub

End Module
