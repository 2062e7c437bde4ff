' Estimates twelve monthly sunshine values for the site held in globaldefinitions by interpolating
' from nearby stations in the sunshine table of an Access database. SdInterPolGeo loads the table
' once. It then searches latitude/longitude boxes of growing size around the site until enough
' stations lie within a matching radius, and falls back to zonalmean_sd when none do even at the
' widest step. A station within 1 distance unit is copied directly; otherwise up to six stations
' are blended with distance weights, plus monthly corrections from sdkorr.txt when a matching
' record exists. Results go to globaldefinitions.sdi with the yearly total in sdi(12), and
' NStatSDFlag records how they were obtained.
Partial Module InterPolation

    ''' <summary>
    ''' Control moves by GoTo through labels l0 to l4, each a wider search step, to kundi for
    ''' candidate selection. From there it goes either to weighted interpolation, to skip1 for the
    ''' single-station copy, or to noeee for the zonal fallback.
    ''' </summary>
    Sub SdInterPolGeo()

        Dim i, j, m As Int16
        Dim o, stationLatRad, stationLonRad, distRatio As Single
        Dim sdsum As Single

        Dim readsdi As Boolean

        Dim centralAngle, latFactor, sinStationLat, sinStationLon As Single
        Dim chord As Single
        Dim corrStationId As Double

        Dim objconnection As OleDb.OleDbConnection
        Dim raadata, raadata2 As OleDb.OleDbDataAdapter
        Dim mdsunshine, stations As Object
        Dim dbConnString As String
        Dim latx0, latx, lonx0, lonx As Int16

        Dim dbname, StrSQL, kaand1, kaand2 As String
        Dim filtr As Object

        Dim rows(), rowsd() As DataRow
        Dim kkf As Short
        Dim stationIndex As Short
        Dim sortedDist() As Single
        Dim sortedIds() As String
        Dim kierr As Single

        Dim stationDist As Single
        Dim rad1!

        Dim nstat As Int16
        Dim nstatsd As Int16
        Dim yy, vdj As Int16
        Dim filenr As Int16
        Dim sumdis, distmin As Single

        Dim cosStationLon, sinSiteLon, cosSiteLon, cosStationLat, sinSiteLat, cosSiteLat As Single

        ' The 121-slot arrays collect candidates inside rad1 in the order the rows arrive. dist,
        ' wmostat and altsel receive the final selection of at most six, which the monthly loop
        ' reads by index.
        Dim altsel() As Int16 = New Int16(120) {}
        Dim wmostat2() As String = New String(120) {}
        Dim latind() As Single = New Single(120) {}
        Dim altind() As Int16 = New Int16(120) {}
        Dim sdnstat() As Single = New Single(120) {}
        Dim lonind() As Single = New Single(120) {}
        Dim wmostat() As String = New String(120) {}
        Dim dist() As Single = New Single(6) {}
        Dim latsel() As Single = New Single(6) {}
        Dim lonsel() As Single = New Single(6) {}

        Dim samplehigh() As Single = New Single(5) {}

        dbname = globaldefinitions.datadir & "dat2005pwv.mdb"
        dbConnString = "Provider=Microsoft.Jet.OleDb.4.0;" & _
            "Data Source=" & dbname & ";" & _
             "Jet OLEDB:Database Password=DB_PASSWORD;"

        ' Receives the twelve corrections of the last record read from sdkorr.txt, so after an
        ' unmatched search it holds the final record's values; these are only applied when readsdi
        ' is True.
        Dim dskor(12) As Single

        Try
            'connection
            objconnection = New OleDb.OleDbConnection(dbConnString)
            objconnection.Open()

            'open tables
            StrSQL = "SELECT * FROM sunshine"

            raadata = New OleDb.OleDbDataAdapter(StrSQL, objconnection)
            mdsunshine = New DataTable("data")
            raadata.Fill(mdsunshine)
            StrSQL = "SELECT * FROM mn60_stations"
            raadata2 = New OleDb.OleDbDataAdapter(StrSQL, objconnection)
            stations = New DataTable("stations")
            raadata2.Fill(stations)

            ' Both tables are filled into memory, so the connection can close before any
            ' filtering; every later Select works on the in-memory mdsunshine.
            objconnection.Close()

            globaldefinitions.sdi(12) = 0

            ' rad1 is the search radius in the same units as stationDist, and the Select Case jumps below
            ' rely on its exact values.
            rad1 = 200

            ' Each search step uses a box of plus or minus d degrees latitude with d = rad1/100 (2
            ' for 200 up to 30 for 3000), rounded to whole degrees.
            latx0 = CShort(Math.Round(globaldefinitions.latitude - 2, 0))
            latx = CShort(Math.Round(globaldefinitions.latitude + 2, 0))

            ' The longitude half-width grows by 1/cos(latitude) so the box keeps a similar
            ' east-west ground span, capped at 179 degrees near the poles. At latitude 60, cos is
            ' 0.5 and the 2-degree step gives o = 4.
            If Math.Cos(globaldefinitions.latrad) > 0.01 Then
                o = Math.Round((2 / Math.Cos(globaldefinitions.latrad)), 0)
                If o > 179 Then o = 179
            Else
                o = 179
            End If
            lonx0 = CShort(Math.Round(globaldefinitions.longitude - o, 0))
            lonx = CShort(Math.Round(globaldefinitions.longitude + o, 0))

            ' When the box crosses 180 degrees, the upper or lower bound wraps and the filter needs
            ' OR instead of AND.
            If lonx > 180 Then lonx = lonx - 360
            If lonx0 < -180 Then lonx0 = lonx0 + 360

            ' Example: longitude 178 with o = 4 gives lonx = 182, wrapped to -178, and lonx0 =
            ' 174; since 174 > -178 the filter becomes lon > 174 or lon < -178.
            If lonx0 > lonx Then
                filtr = "lat > " & latx0 & " and lat < " & latx & " and (lon > " & lonx0 & " or lon < " & lonx & ")"
            Else
                filtr = "lat > " & latx0 & " and lat < " & latx & " and lon > " & lonx0 & " and lon < " & lonx
            End If

            kaand1 = filtr
            kaand2 = "wmonr DESC"

            ' Rows come ordered by station number descending, and that order is kept in the
            ' candidate list when five or fewer stations are accepted.
            rows = mdsunshine.Select(kaand1, kaand2, DataViewRowState.CurrentRows)

            ' With at most one row at the 200 step the search jumps straight to 500, and more than
            ' ten rows go to selection. Two to ten fall through to the 300 step, and each later
            ' step likewise falls through unless it finds more than ten rows. The 3000 step always
            ' proceeds to kundi.
            If rows.Length <= 1 Then GoTo l1
            If rows.Length > 10 Then GoTo kundi
l0:         rad1 = 300

            latx0 = CShort(Math.Round(globaldefinitions.latitude - 3, 0))
            latx = CShort(Math.Round(globaldefinitions.latitude + 3, 0))

            If Math.Cos(globaldefinitions.latrad) > 0.01 Then
                o = Math.Round((3 / Math.Cos(globaldefinitions.latrad)), 0)
                If o > 179 Then o = 179
            Else
                o = 179
            End If
            lonx0 = CShort(Math.Round(globaldefinitions.longitude - o, 0))
            lonx = CShort(Math.Round(globaldefinitions.longitude + o, 0))

            If lonx > 180 Then lonx = lonx - 360
            If lonx0 < -180 Then lonx0 = lonx0 + 360

            If lonx0 > lonx Then
                filtr = "lat > " & latx0 & " and lat < " & latx & " and (lon > " & lonx0 & " or lon < " & lonx & ")"
            Else
                filtr = "lat > " & latx0 & " and lat < " & latx & " and lon > " & lonx0 & " and lon < " & lonx
            End If

            kaand1 = filtr
            kaand2 = "wmonr DESC"

            rows = mdsunshine.Select(kaand1, kaand2, DataViewRowState.CurrentRows)
            If rows.Length > 10 Then GoTo kundi
l1:         rad1 = 500

            latx0 = CShort(Math.Round(globaldefinitions.latitude - 5, 0))
            latx = CShort(Math.Round(globaldefinitions.latitude + 5, 0))

            If Math.Cos(globaldefinitions.latrad) > 0.01 Then
                o = Math.Round((5 / Math.Cos(globaldefinitions.latrad)), 0)
                If o > 179 Then o = 179
            Else
                o = 179
            End If
            lonx0 = CShort(Math.Round(globaldefinitions.longitude - o, 0))
            lonx = CShort(Math.Round(globaldefinitions.longitude + o, 0))

            If lonx > 180 Then lonx = lonx - 360
            If lonx0 < -180 Then lonx0 = lonx0 + 360

            If lonx0 > lonx Then
                filtr = "lat > " & latx0 & " and lat < " & latx & " and (lon > " & lonx0 & " or lon < " & lonx & ")"
            Else
                filtr = "lat > " & latx0 & " and lat < " & latx & " and lon > " & lonx0 & " and lon < " & lonx
            End If

            kaand1 = filtr
            kaand2 = "wmonr DESC"

            rows = mdsunshine.Select(kaand1, kaand2, DataViewRowState.CurrentRows)
            If rows.Length > 10 Then GoTo kundi
l2:         rad1 = 1000
            latx0 = CShort(Math.Round(globaldefinitions.latitude - 10, 0))
            latx = CShort(Math.Round(globaldefinitions.latitude + 10, 0))

            If Math.Cos(globaldefinitions.latrad) > 0.01 Then
                o = Math.Round((10 / Math.Cos(globaldefinitions.latrad)), 0)
                If o > 179 Then o = 179
            Else
                o = 179
            End If
            lonx0 = CShort(Math.Round(globaldefinitions.longitude - o, 0))
            lonx = CShort(Math.Round(globaldefinitions.longitude + o, 0))

            If lonx > 180 Then lonx = lonx - 360
            If lonx0 < -180 Then lonx0 = lonx0 + 360

            If lonx0 > lonx Then
                filtr = "lat > " & latx0 & " and lat < " & latx & " and (lon > " & lonx0 & " or lon < " & lonx & ")"
            Else
                filtr = "lat > " & latx0 & " and lat < " & latx & " and lon > " & lonx0 & " and lon < " & lonx
            End If

            kaand1 = filtr
            kaand2 = "wmonr DESC"

            rows = mdsunshine.Select(kaand1, kaand2, DataViewRowState.CurrentRows)
            If rows.Length > 10 Then GoTo kundi

l3:         rad1 = 2000

            latx0 = CShort(Math.Round(globaldefinitions.latitude - 20, 0))
            latx = CShort(Math.Round(globaldefinitions.latitude + 20, 0))

            If Math.Cos(globaldefinitions.latrad) > 0.01 Then
                o = Math.Round((20 / Math.Cos(globaldefinitions.latrad)), 0)
                If o > 179 Then o = 179
            Else
                o = 179
            End If
            lonx0 = CShort(Math.Round(globaldefinitions.longitude - o, 0))
            lonx = CShort(Math.Round(globaldefinitions.longitude + o, 0))

            If lonx > 180 Then lonx = lonx - 360
            If lonx0 < -180 Then lonx0 = lonx0 + 360

            If lonx0 > lonx Then
                filtr = "lat > " & latx0 & " and lat < " & latx & " and (lon > " & lonx0 & " or lon < " & lonx & ")"
            Else
                filtr = "lat > " & latx0 & " and lat < " & latx & " and lon > " & lonx0 & " and lon < " & lonx
            End If

            kaand1 = filtr
            kaand2 = "wmonr DESC"

            rows = mdsunshine.Select(kaand1, kaand2, DataViewRowState.CurrentRows)
            If rows.Length > 10 Then GoTo kundi

l4:         rad1 = 3000

            latx0 = CShort(Math.Round(globaldefinitions.latitude - 30, 0))
            latx = CShort(Math.Round(globaldefinitions.latitude + 30, 0))

            If Math.Cos(globaldefinitions.latrad) > 0.01 Then
                o = Math.Round((30 / Math.Cos(globaldefinitions.latrad)), 0)
                If o > 179 Then o = 179
            Else
                o = 179
            End If
            lonx0 = CShort(Math.Round(globaldefinitions.longitude - o, 0))
            lonx = CShort(Math.Round(globaldefinitions.longitude + o, 0))

            If lonx > 180 Then lonx = lonx - 360
            If lonx0 < -180 Then lonx0 = lonx0 + 360

            If lonx0 > lonx Then
                filtr = "lat > " & latx0 & " and lat < " & latx & " and (lon > " & lonx0 & " or lon < " & lonx & ")"
            Else
                filtr = "lat > " & latx0 & " and lat < " & latx & " and lon > " & lonx0 & " and lon < " & lonx
            End If

            kaand1 = filtr
            kaand2 = "wmonr DESC"

            rows = mdsunshine.Select(kaand1, kaand2, DataViewRowState.CurrentRows)
kundi:
            ' kkf counts accepted candidates and ends as the number of stations used.
            kkf = 0
            If rows.Length > 0 Then

                Dim ii As Integer = -1
                While ii <> rows.Length - 1
                    ii = ii + 1

                    ' A row with a null in column 4 keeps kierr at -999, so neither test below
                    ' takes it.
                    kierr = -999
                    If Not IsDBNull(rows(ii)(4)) Then

                        stationLatRad = DGTORD * CSng(rows(ii)("lat"))
                        stationLonRad = DGTORD * CSng(rows(ii)("lon"))

                        sinStationLon = Math.Sin(stationLonRad)
                        cosStationLon = Math.Cos(stationLonRad)

                        sinSiteLon = Math.Sin(globaldefinitions.lonrad)
                        cosSiteLon = Math.Cos(globaldefinitions.lonrad)

                        sinStationLat = Math.Sin(stationLatRad)
                        cosStationLat = Math.Cos(stationLatRad)

                        sinSiteLat = Math.Sin(globaldefinitions.latrad)
                        cosSiteLat = Math.Cos(globaldefinitions.latrad)

                        ' chord is the straight-line distance between the two points on a unit
                        ' sphere, built from their Cartesian coordinates; 2*asin(chord/2) turns it
                        ' into the central angle in radians.
                        chord = Math.Sqrt(((cosStationLat * sinStationLon - cosSiteLat * sinSiteLon) ^ 2) + ((cosStationLat * cosStationLon - cosSiteLat * cosSiteLon) ^ 2) + (sinStationLat - sinSiteLat) ^ 2)

                        centralAngle = 2 * Math.Asin(chord / 2)

                        If centralAngle < 0 Then centralAngle = -centralAngle
                        If centralAngle > Math.PI / 2 Then centralAngle = centralAngle - Math.PI / 2

                        ' Inflates the distance by the latitude difference in degrees, more
                        ' strongly when the mean sine of the two latitudes is positive. Site at
                        ' latitude 0 and station at 10: 1 + 0.3*10*(1 + 0.174/2) is about 4.26.
                        latFactor = 1 + 0.3 * Math.Abs(globaldefinitions.latrad - stationLatRad) * RDTODG * (1 + (sinStationLat + sinSiteLat) / 2)

                        ' The angle times 6378 and 0.4 times the altitude difference are combined
                        ' Pythagorean-style, then scaled by latFactor; the result is what rad1 is
                        ' compared against.
                        stationDist = latFactor * Math.Sqrt(((centralAngle * 6378) ^ 2) + (0.4 * (rows(ii)("alt") - globaldefinitions.altitude)) ^ 2)

                        If stationDist < rad1 Then kierr = rows(ii)("sd3")
                    End If

                    ' A station within 1 unit ends the scan: it alone is stored at index 0, and
                    ' control jumps to skip1, where NStatSDFlag becomes 99.
                    If stationDist <= 1 And kierr > -990 Then
                        wmostat(0) = rows(ii)("wmonr")
                        dist(0) = stationDist
                        latsel(0) = rows(ii)("lat")
                        altsel(0) = rows(ii)("alt")
                        lonsel(0) = rows(ii)("lon")
                        kkf = 1
                        GoTo skip1
                    ElseIf stationDist < rad1 And kierr > -990 Then
                        kkf = kkf + 1
                        wmostat2(kkf - 1) = rows(ii)("wmonr")
                        sdnstat(kkf - 1) = stationDist
                        latind(kkf - 1) = rows(ii)("lat")
                        altind(kkf - 1) = rows(ii)("alt")
                        lonind(kkf - 1) = rows(ii)("lon")
                    End If
                End While
            End If
            ' No usable station: retry with the next wider radius. At 3000 the search gives up and
            ' takes the zonal mean.
            If kkf = 0 Then
                Select Case rad1
                    Case 200 To 300
                        GoTo l1
                    Case 500
                        GoTo l2
                    Case 1000
                        GoTo l3
                    Case 2000
                        GoTo l4
                    Case 3000
                        GoTo noeee
                End Select
            End If

            ' Fewer than three candidates at the two smallest radii also triggers a wider search;
            ' from 500 upward, one or two stations are accepted.
            If kkf < 3 Then
                Select Case rad1
                    Case 200
                        GoTo l0
                    Case 300
                        GoTo l1

                End Select
            End If

            ' With more than five candidates, distances are sorted with the station ids carried
            ' alongside, altitudes are looked up again by id, and only the six nearest are kept.
            ' With one to five, the original row order is kept.
            If kkf > 5 Then
                ReDim sortedDist(kkf - 1)
                ReDim sortedIds(kkf - 1)
                Array.Copy(sdnstat, sortedDist, kkf)
                Array.Copy(wmostat2, sortedIds, kkf)
                Array.Sort(sortedDist, sortedIds)

                For i = 0 To kkf - 1
                    ' IndexOf returns the first match, so if an id appears twice, both sorted
                    ' entries take the altitude of its first occurrence.
                    stationIndex = Array.IndexOf(wmostat2, sortedIds(i))
                    altsel(i) = altind(stationIndex)
                Next i

                If kkf > 6 Then kkf = 6

                Array.Copy(sortedDist, dist, kkf)
                Array.Copy(sortedIds, wmostat, kkf)

            ElseIf kkf > 0 Then
                Array.Copy(sdnstat, dist, kkf)
                Array.Copy(wmostat2, wmostat, kkf)
                Array.Copy(altind, altsel, kkf)
            End If


            Try
                filenr = FreeFile()
                readsdi = False
                ' Each record is a station id followed by twelve monthly corrections. Reading
                ' stops at the first id equal to wmostat(yy); yy is not assigned before this
                ' point, so it is 0 and the first selected station is the one matched.
                FileOpen(filenr, globaldefinitions.datadir & "sdkorr.txt", OpenMode.Input)

                i = 0
                Do Until EOF(filenr)
                    i = i + 1
                    Input(filenr, corrStationId)
                    For j = 0 To 11
                        Input(filenr, dskor(j))
                    Next j

                    If corrStationId = wmostat(yy) Then
                        readsdi = True
                        Exit Do
                    End If

                Loop
                FileClose(filenr)
            Catch ex As Exception
                FileClose(filenr)
                ' Rethrowing sends control to the outer Catch, which sets every sdi entry to -999
                ' and NStatSDFlag to 0.
                Throw New Exception(ex.Message)
            End Try


            For vdj = 0 To 11

                nstat = 0
                sumdis = 0

                For yy = 0 To kkf - 1


                    ' -999 marks a missing month, and the > -100 tests below leave such stations
                    ' out of both sums.
                    samplehigh(yy) = -999

                    kaand1 = "wmonr = " & wmostat(yy)
                    kaand2 = "wmonr DESC"

                    rowsd = mdsunshine.Select(kaand1, kaand2, DataViewRowState.CurrentRows)

                    If rowsd.Length > 0 Then

                        ' Columns sd1 to sd12 hold the months, so vdj 0 reads sd1.
                        samplehigh(yy) = rowsd(0)("sd" & vdj + 1)

                        If readsdi Then samplehigh(yy) += dskor(vdj)

                    Else
                        samplehigh(yy) = -999
                    End If

                    ' The weight is (1-r)^2/r^2 with r = dist/rad1. At rad1 500, a station at 100
                    ' has r 0.2 and weight 16, while one at 250 has weight 1. r = 0 is skipped to
                    ' avoid dividing by zero.
                    distRatio = dist(yy) / rad1
                    If samplehigh(yy) > -100 And distRatio > 0 Then
                        sumdis = sumdis + ((1 - distRatio) ^ 2 / distRatio ^ 2)
                    End If

                Next yy

                distmin = 10000

                For i = 0 To kkf - 1
                    If dist(i) > 0 And dist(i) < distmin Then distmin = dist(i)
                Next i

                sdsum = 0
                m = 0

                For i = 0 To kkf - 1

                    distRatio = dist(i) / rad1
                    If samplehigh(i) > -100 And distRatio > 0 Then
                        ' Each station value is shifted by 0.001 per unit its altitude exceeds the
                        ' site's before weighting; 500 higher adds 0.5. sdsum/sumdis then gives
                        ' the weighted mean.
                        sdsum = sdsum + (samplehigh(i) + (altsel(i) - globaldefinitions.altitude) * 0.001) * ((1 - distRatio) ^ 2 / distRatio ^ 2)
                    End If
                Next i

                ' A first entry closer than 1 unit with a value above -80 is used as is. With no
                ' validly weighted station, the month is -999.
                If dist(0) < 1 And samplehigh(0) > -80 Then
                    kierr = samplehigh(0)
                Else
                    If sumdis > 0 Then
                        kierr = sdsum / sumdis
                    Else
                        kierr = -999
                    End If
                End If

                ' sdi(0..11) hold the monthly values and sdi(12) their running total. That total
                ' was reset to 0 before the search began; a missing month makes it -999 below.
                globaldefinitions.sdi(vdj) = Math.Round(kierr, 1)

                nstatsd = kkf

                globaldefinitions.sdi(12) += globaldefinitions.sdi(vdj)
            Next vdj
            If Array.FindIndex(globaldefinitions.sdi, 0, 12, Function(s) s <= -100) >= 0 Then globaldefinitions.sdi(12) = -999
            ' Records how many stations fed the interpolation, from 1 to 6.
            globaldefinitions.NStatSDFlag = kkf
            Exit Sub

skip1:

            Try
                filenr = FreeFile()
                readsdi = False
                FileOpen(filenr, globaldefinitions.datadir & "sdkorr.txt", OpenMode.Input)

                i = 0
                Do Until EOF(filenr)
                    i = i + 1
                    Input(filenr, corrStationId)
                    For j = 0 To 11
                        Input(filenr, dskor(j))
                    Next j

                    If corrStationId = wmostat(yy) Then
                        readsdi = True
                        Exit Do
                    End If
                Loop

                FileClose(filenr)

            Catch ex As Exception
                FileClose(filenr)

                globaldefinitions.NStatSDFlag = 0
                Throw New Exception(ex.Message)
            End Try

            For vdj = 0 To 11

                kaand1 = "wmonr = " & wmostat(0)
                kaand2 = "wmonr DESC"

                rowsd = mdsunshine.Select(kaand1, kaand2, DataViewRowState.CurrentRows)

                If rowsd.Length > 0 Then
                    kierr = rowsd(0)("sd" & vdj + 1)
                    If readsdi Then kierr = kierr + dskor(vdj)
                Else
                    kierr = -999
                End If

                globaldefinitions.sdi(vdj) = Math.Round(kierr, 1)
                globaldefinitions.sdi(12) += globaldefinitions.sdi(vdj)

            Next vdj
            If Array.FindIndex(globaldefinitions.sdi, 0, 12, Function(s) s <= -100) >= 0 Then globaldefinitions.sdi(12) = -999

            ' 99 marks values copied from one station rather than interpolated.
            globaldefinitions.NStatSDFlag = 99

        Catch ex As Exception
            ' Any failure inside the outer Try ends here, with all thirteen sdi entries at -999
            ' and the flag at 0.
            For vdj = 0 To 12
                globaldefinitions.sdi(vdj) = -999
                globaldefinitions.sdi(12) = -999

            Next
            globaldefinitions.NStatSDFlag = 0

        End Try

        Exit Sub
' Reached only from the kkf = 0 case at the 3000 step, which leaves the outer Try by GoTo. sdi is
' cleared and the flag zeroed before zonalmean_sd runs.
noeee:
        For vdj = 0 To 12
            globaldefinitions.sdi(vdj) = -999
        Next
        globaldefinitions.NStatSDFlag = 0
        zonalmean_sd()

    End Sub

End Module
