' Estimates twelve monthly rainy-day values for the current site, plus an annual total, from
' nearby stations in a Jet database. The routine loads the rainydays table, then widens a
' latitude/longitude box step by step (radius 200, 300, 500, 1000, 2000, 3000) until enough rows
' fall inside. It measures each row's adjusted distance to the site and keeps those inside the
' current radius. A station at distance 1 or less is copied straight through; otherwise up to six
' nearest stations are blended with weights that fall to zero at the radius. Results go to the
' shared rdi array and NStatRDFlag, and on failure every entry becomes -999 and zonalmean_rd is
' called.
Option Strict Off
Option Explicit On

Partial Module InterPolation

    ''' <summary>
    ''' Reads latitude, longitude, latrad, lonrad and altitude from module state and writes rdi(0)
    ''' to rdi(12) plus NStatRDFlag, so rdi needs at least 13 entries. NStatRDFlag ends as the
    ''' number of stations blended (1 to 6), 99 for a single station used directly, or 0 when
    ''' nothing usable was found.
    ''' </summary>
    Sub RDInterPolGeo()

        Dim cosLatStation, cosLonSite, centralAngle, sinLatSite, cosLonStation, cosLatSite, sinLonStation, latFactor, chord, sinLonSite, sinLatStation, rim As Single
        Dim weightSum, wsum As Single
        Dim monthIndex, i0, rd2m, pr, kk, numstatc As Short
        Dim ind(120), inde As Short
        Dim d As Short
        Dim sqlText As String
        Dim dranic, drgenc As Single
        Dim lat2, lonr As Single
        Dim lon1, lon2 As Short
        Dim bred1, bred2 As Short

        Dim distp As Single
        ' wi and be are only filled at index 0, with the longitude and latitude of a station close
        ' enough to be used directly.
        Dim wi(6) As Single
        Dim be(6) As Single
        ' templ, tempw, templat, templi and templon are parallel lists of stations accepted in
        ' Stage2: distance, wmonr id, latitude, altitude and longitude at the same index.
        Dim templ(120) As Single
        Dim templat(120) As Single
        Dim templon(120) As Single
        Dim templi(120) As Short
        Dim templd(120) As Single
        Dim templ18d(120) As Single
        Dim tempw(120) As String
        ' mtab holds one month's value per chosen station; its six slots match the cap of six
        ' stations applied before the monthly loop.
        Dim mtab(5) As Single

        Dim tempwstr() As String
        Dim templstr() As Single

        Dim durb As Single

        Dim tempw1(120) As String
        ' templ1, tempw1 and numli1 hold the final chosen stations (distance, id, altitude),
        ' nearest first when more than five were found.
        Dim templ1(6) As Single
        Dim numli1(120) As Short


        Dim minw As Object
        Dim wque As String
        Dim rq As String
        Dim databasename As String = datadir & "dat2005pwv.mdb"
        Dim ConnString As String = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & databasename & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;"

        Dim conn As OleDb.OleDbConnection
        '
        ' New Conditionare
        '
        Dim wkdb As OleDb.OleDbDataAdapter
        Dim wmonndb As OleDb.OleDbDataAdapter
        Dim dPwv As Object
        Dim mn60_stations As Object


        Try
            conn = New OleDb.OleDbConnection(ConnString)
            conn.Open()

            '
            ' Connect to the database and retrieve the data
            '

            ' Rainy  days
            sqlText = "SELECT * FROM rainydays"
            wkdb = New OleDb.OleDbDataAdapter(sqlText, conn)
            ' Only this table is searched below; its rows carry lat, lon, alt, wmonr and the
            ' monthly columns rd1 to rd12.
            dPwv = New DataTable("data")
            wkdb.Fill(dPwv)

            ' Stations
            sqlText = "SELECT * FROM mn60_stations"
            wmonndb = New OleDb.OleDbDataAdapter(sqlText, conn)
            mn60_stations = New DataTable("stations")
            wmonndb.Fill(mn60_stations)

            ' Both tables are already filled in memory, so the connection can close before any
            ' filtering.
            conn.Close()

            Dim dRec(), wmon() As DataRow


            '
            ' End of Conditionare
            '

            rdi(12) = 0

            Dim rIn As Single
            ' rIn is the search radius in the same units as the computed distances; each box's
            ' half-height in degrees is rIn divided by 100.
            rIn = 200
            '
            '    Find the stations within a certain radly from actual position
            '
            bred1 = Math.Round(latitude - 2, 0)
            bred2 = Math.Round(latitude + 2, 0)
            If Math.Cos(latrad) > 0.01 Then
                ' Degrees of longitude shrink with cos(latitude), so the half-width is divided by
                ' it. At latitude 60, 2 / 0.5 gives rim 4; where the cosine is 0.01 or less the
                ' box spans nearly all longitudes through the 179 cap.
                rim = Math.Round(2 / Math.Cos(latrad), 0)
                If rim > 179 Then rim = 179
            Else
                rim = 179
            End If
            lon1 = Math.Round(longitude - rim, 0)
            lon2 = Math.Round(longitude + rim, 0)
            If lon2 > 180 Then lon2 = lon2 - 360
            If lon1 < -180 Then lon1 = lon1 + 360

            ' lon1 > lon2 only after lon2 has wrapped past 180 or lon1 past -180, which means the
            ' box crosses the antimeridian. For example, longitude 179 with rim 4 gives lon1 175
            ' and lon2 -177, so the filter becomes lon > 175 or lon < -177.
            If lon1 > lon2 Then
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and (lon > " & lon1 & " or lon < " & lon2 & ")"
            Else
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and lon > " & lon1 & " and lon < " & lon2
            End If

            wque = minw
            rq = "wmonr DESC"
            ' The filter uses strict inequalities, so a row exactly on a box edge is left out;
            ' rows come ordered by wmonr descending.
            wmon = dPwv.Select(wque, rq, DataViewRowState.CurrentRows)

            ' At radius 200, one or no row jumps straight to the 500 box, more than ten goes to
            ' the distance checks, and two to ten falls through to the 300 box.
            If wmon.Length <= 1 Then GoTo Stage1
            If wmon.Length > 10 Then GoTo Stage2

Radius300:
            rIn = 300
            '
            '    Find the stations within a certain radly from actual position
            '
            bred1 = Math.Round(latitude - 3, 0)
            bred2 = Math.Round(latitude + 3, 0)
            If Math.Cos(latrad) > 0.01 Then
                rim = Math.Round(3 / Math.Cos(latrad), 0)
                If rim > 179 Then rim = 179
            Else
                rim = 179
            End If
            lon1 = Math.Round(longitude - rim, 0)
            lon2 = Math.Round(longitude + rim, 0)
            If lon2 > 180 Then lon2 = lon2 - 360
            If lon1 < -180 Then lon1 = lon1 + 360

            If lon1 > lon2 Then
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and (lon > " & lon1 & " or lon < " & lon2 & ")"
            Else
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and lon > " & lon1 & " and lon < " & lon2
            End If

            wque = minw
            rq = "wmonr DESC"
            wmon = dPwv.Select(wque, rq, DataViewRowState.CurrentRows)

            ' Each wider box reaches Stage2 only with more than ten rows; otherwise control falls
            ' into the next label, ending at the 3000 box, which always goes on to Stage2.
            If wmon.Length > 10 Then GoTo Stage2


Stage1:
            rIn = 500
            '
            '    Find the stations within a certain radly from actual position
            '
            bred1 = Math.Round(latitude - 5, 0)
            bred2 = Math.Round(latitude + 5, 0)
            If Math.Cos(latrad) > 0.01 Then
                rim = Math.Round(5 / Math.Cos(latrad), 0)
                If rim > 179 Then rim = 179
            Else
                rim = 179
            End If
            lon1 = Math.Round(longitude - rim, 0)
            lon2 = Math.Round(longitude + rim, 0)
            If lon2 > 180 Then lon2 = lon2 - 360
            If lon1 < -180 Then lon1 = lon1 + 360

            If lon1 > lon2 Then
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and (lon > " & lon1 & " or lon < " & lon2 & ")"
            Else
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and lon > " & lon1 & " and lon < " & lon2
            End If

            wque = minw
            rq = "wmonr DESC"
            wmon = dPwv.Select(wque, rq, DataViewRowState.CurrentRows)

            If wmon.Length > 10 Then GoTo Stage2

Radius1000:
            rIn = 1000

            '
            '    Find the stations within a certain radly from actual position
            '
            bred1 = Math.Round(latitude - 10, 0)
            bred2 = Math.Round(latitude + 10, 0)
            If Math.Cos(latrad) > 0.01 Then
                rim = Math.Round(10 / Math.Cos(latrad), 0)
                If rim > 179 Then rim = 179
            Else
                rim = 179
            End If
            lon1 = Math.Round(longitude - rim, 0)
            lon2 = Math.Round(longitude + rim, 0)
            If lon2 > 180 Then lon2 = lon2 - 360
            If lon1 < -180 Then lon1 = lon1 + 360

            If lon1 > lon2 Then
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and (lon > " & lon1 & " or lon < " & lon2 & ")"
            Else
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and lon > " & lon1 & " and lon < " & lon2
            End If

            wque = minw
            rq = "wmonr DESC"
            wmon = dPwv.Select(wque, rq, DataViewRowState.CurrentRows)

            If wmon.Length > 10 Then GoTo Stage2

Radius2000:
            rIn = 2000

            '
            '    Find the stations within a certain radly from actual position
            '
            bred1 = Math.Round(latitude - 20, 0)
            bred2 = Math.Round(latitude + 20, 0)
            If Math.Cos(latrad) > 0.01 Then
                rim = Math.Round(20 / Math.Cos(latrad), 0)
                If rim > 179 Then rim = 179
            Else
                rim = 179
            End If
            lon1 = Math.Round(longitude - rim, 0)
            lon2 = Math.Round(longitude + rim, 0)
            If lon2 > 180 Then lon2 = lon2 - 360
            If lon1 < -180 Then lon1 = lon1 + 360

            If lon1 > lon2 Then
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and (lon > " & lon1 & " or lon < " & lon2 & ")"
            Else
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and lon > " & lon1 & " and lon < " & lon2
            End If

            wque = minw
            rq = "wmonr DESC"
            wmon = dPwv.Select(wque, rq, DataViewRowState.CurrentRows)

            If wmon.Length > 10 Then GoTo Stage2

Radius3000:
            rIn = 3000
            '
            '    Find the stations within a certain radly from actual position
            '
            bred1 = Math.Round(latitude - 30, 0)
            bred2 = Math.Round(latitude + 30, 0)
            If Math.Cos(latrad) > 0.01 Then
                rim = Math.Round(30 / Math.Cos(latrad), 0)
                If rim > 179 Then rim = 179
            Else
                rim = 179
            End If
            lon1 = Math.Round(longitude - rim, 0)
            lon2 = Math.Round(longitude + rim, 0)
            If lon2 > 180 Then lon2 = lon2 - 360
            If lon1 < -180 Then lon1 = lon1 + 360

            If lon1 > lon2 Then
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and (lon > " & lon1 & " or lon < " & lon2 & ")"
            Else
                minw = "lat > " & bred1 & " and lat < " & bred2 & " and lon > " & lon1 & " and lon < " & lon2
            End If

            wque = minw
            rq = "wmonr DESC"
            wmon = dPwv.Select(wque, rq, DataViewRowState.CurrentRows)

Stage2:
            inde = 0
            If wmon.Length > 0 Then
                Dim numj As Integer = -1
                Do Until numj = wmon.Length - 1
                    numj += 1
                    ' A row with a null in column 4 keeps drgenc at -999, so neither test below
                    ' takes it.
                    drgenc = -999
                    If Not IsDBNull(wmon(numj)(4)) Then
                        lat2 = DGTORD * CSng(wmon(numj).Item("lat"))
                        lonr = DGTORD * CSng(wmon(numj).Item("lon"))
                        sinLonStation = Math.Sin(lonr)
                        cosLonStation = Math.Cos(lonr)
                        sinLonSite = Math.Sin(lonrad)
                        cosLonSite = Math.Cos(lonrad)
                        sinLatStation = Math.Sin(lat2)
                        cosLatStation = Math.Cos(lat2)
                        sinLatSite = Math.Sin(latrad)
                        cosLatSite = Math.Cos(latrad)

                        ' Both points become unit vectors (cosLat·sinLon, cosLat·cosLon, sinLat);
                        ' chord is their straight-line separation and 2·asin(chord/2) the central
                        ' angle in radians.
                        chord = Math.Sqrt(Math.Pow((cosLatStation * sinLonStation - cosLatSite * sinLonSite), 2) + Math.Pow((cosLatStation * cosLonStation - cosLatSite * cosLonSite), 2) + Math.Pow((sinLatStation - sinLatSite), 2))
                        centralAngle = 2 * Math.Asin(chord / 2)
                        If centralAngle < 0 Then centralAngle = -centralAngle
                        If centralAngle > Math.PI / 2 Then centralAngle = centralAngle - Math.PI / 2
                        ' The penalty grows with the latitude difference in degrees. For a station
                        ' 1 degree north of a site on the equator: 1 + 0.3 × 1 × (1 + 0.00873) ≈
                        ' 1.30.
                        latFactor = 1 + 0.3 * Math.Abs(latrad - lat2) * RDTODG * (1 + (sinLatStation + sinLatSite) / 2)
                        ' Arc length uses radius 6378 and is combined with 0.3 times the altitude
                        ' difference, then stretched by latFactor. In the example above at equal
                        ' altitude, 111.3 × 1.30 gives a dranic of about 145.
                        dranic = latFactor * Math.Sqrt((Math.Pow((centralAngle * 6378), 2)) + ((0.3 * (wmon(numj).Item("alt") - altitude)) ^ 2))
                        ' Only rows inside the radius get a real drgenc, which is what makes them
                        ' eligible in the two tests below.
                        If dranic < rIn Then drgenc = wmon(numj).Item("rd3")
                    End If

                    ' The first valid row at distance 1 or less, in wmonr-descending order, ends
                    ' the scan at once, and Stage3 copies that station's months without weighting.
                    If dranic <= 1 And drgenc > -990 Then
                        tempw1(0) = wmon(numj).Item("wmonr")
                        templ1(0) = dranic
                        be(0) = wmon(numj).Item("lat")
                        numli1(0) = wmon(numj).Item("alt")
                        wi(0) = wmon(numj).Item("lon")
                        inde = 1
                        GoTo Stage3
                    End If

                    If dranic < rIn And drgenc > -990 Then
                        inde = inde + 1
                        tempw(inde - 1) = wmon(numj).Item("wmonr")
                        templ(inde - 1) = dranic
                        templat(inde - 1) = wmon(numj).Item("lat")
                        templi(inde - 1) = wmon(numj).Item("alt")
                        templon(inde - 1) = wmon(numj).Item("lon")
                    End If
                Loop
            End If

            ' With no station inside the radius, the search restarts at the next larger box; 200
            ' and 300 both go to 500, and at 3000 the routine gives up through jatta.
            If inde = 0 Then
                Select Case rIn
                    Case 200 To 300
                        GoTo Stage1
                    Case 500
                        GoTo Radius1000
                    Case 1000
                        GoTo Radius2000
                    Case 2000
                        GoTo Radius3000
                    Case 3000
                        GoTo jatta
                End Select
            End If

            ' At 200 or 300, fewer than three stations also forces a wider box; from 500 upward
            ' any nonzero count is accepted.
            If inde < 3 Then
                Select Case rIn
                    Case 200
                        GoTo Radius300
                    Case 300
                        GoTo Stage1
                End Select
            End If

            If inde > 5 Then
                ReDim templstr(inde - 1)
                ReDim tempwstr(inde - 1)
                Array.Copy(templ, templstr, inde)
                Array.Copy(tempw, tempwstr, inde)
                ' Sorting with two arrays reorders the ids along with their distances, nearest
                ' first.
                Array.Sort(templstr, tempwstr)
                For i0 = 0 To inde - 1
                    ' Altitude is found through the id's first position in the unsorted tempw, so
                    ' repeated ids all take the first one's altitude.
                    kk = Array.IndexOf(tempw, tempwstr(i0))
                    numli1(i0) = templi(kk)
                Next
                If inde > 6 Then
                    ' Only the six nearest are kept, which fits the six slots of templ1 and mtab.
                    inde = 6
                End If
                Array.Copy(templstr, templ1, inde)
                Array.Copy(tempwstr, tempw1, inde)
            ElseIf inde > 0 Then
                ' One to five stations are kept in scan order, unsorted.
                Array.Copy(templ, templ1, inde)
                Array.Copy(tempw, tempw1, inde)
                Array.Copy(templi, numli1, inde)
            End If

            For monthIndex = 0 To 11
                rd2m = 0
                weightSum = 0

                For d = 0 To inde - 1
                    mtab(d) = -999
                    wque = "wmonr = " & tempw1(d)
                    rq = "wmonr DESC"
                    ' Each chosen station's row is fetched again by wmonr; the column name is
                    ' built from the month, so month index 0 reads rd1.
                    dRec = dPwv.Select(wque, rq, DataViewRowState.CurrentRows)

                    If dRec.Length > 0 Then
                        mtab(d) = dRec(0).Item("rd" & monthIndex + 1)
                    Else
                        mtab(d) = -999
                    End If
                    durb = templ1(d) / rIn
                    If mtab(d) > -100 And durb > 0 Then
                        ' The weight is ((1 − d/r)/(d/r))²: with r 500, a station at 100 gets 16,
                        ' one at 250 gets 1, and one at the radius gets 0. Months stored as -999
                        ' are left out of both sums.
                        weightSum = weightSum + (1 - durb) ^ 2 / durb ^ 2
                    End If
                Next d

                distp = 10000
                For i0 = 0 To inde - 1
                    If templ1(i0) > 0 And templ1(i0) < distp Then distp = templ1(i0)
                Next

                wsum = 0
                pr = 0
                For i0 = 0 To inde - 1
                    durb = templ1(i0) / rIn
                    If mtab(i0) > -100 And durb > 0 Then
                        wsum = wsum + mtab(i0) * ((1 - durb) ^ 2 / durb ^ 2)
                    End If
                Next i0

                ' A first station closer than 1 with data above -80 is used unweighted; otherwise
                ' the result is the weighted mean wsum / weightSum.
                If templ1(0) < 1 And mtab(0) > -80 Then
                    drgenc = mtab(0)
                Else
                    If weightSum > 0 Then
                        drgenc = wsum / weightSum
                    Else
                        ' When no station has data for the month, -999 is stored, and rdi(12)
                        ' becomes -999 after the loop.
                        drgenc = -999
                    End If
                End If


                ' Each month is rounded to one decimal before storage, and rdi(12) sums these
                ' stored values.
                rdi(monthIndex) = Math.Round(drgenc, 1)

                numstatc = inde
                rdi(12) += rdi(monthIndex)
            Next monthIndex
            ' If any month holds -999 the total would be meaningless, so it is replaced by -999.
            If Array.IndexOf(rdi, -999S, 0, 12) >= 0 Then rdi(12) = -999
            NStatRDFlag = inde
            Exit Sub

Stage3:
            ' Single-station path: each month is read straight from the one station's row, with
            ' -999 if the row is not found.
            For monthIndex = 0 To 11
                wque = "wmonr = " & tempw1(0)
                rq = "wmonr DESC"
                dRec = dPwv.Select(wque, rq, DataViewRowState.CurrentRows)

                If dRec.Length > 0 Then
                    drgenc = dRec(0).Item("rd" & monthIndex + 1)
                Else
                    drgenc = -999
                End If
                rdi(monthIndex) = Math.Round(drgenc, 1)
                rdi(12) += rdi(monthIndex)
            Next monthIndex
            If Array.IndexOf(rdi, -999S, 0, 12) >= 0 Then rdi(12) = -999
            ' 99 marks a result taken from one station without interpolation.
            NStatRDFlag = 99
            Exit Sub
        Catch ex As Exception
            ' Any exception, including database or conversion failures, sets all thirteen entries
            ' to -999, flags 0 and hands over to zonalmean_rd.
            For monthIndex = 0 To 12
                rdi(monthIndex) = -999
            Next monthIndex
            NStatRDFlag = 0
            zonalmean_rd()
            Exit Sub
        End Try
jatta:
        ' Reached only when even the 3000 box has no station inside its radius; the outcome
        ' matches the exception path.
        For monthIndex = 0 To 12
            rdi(monthIndex) = -999
        Next monthIndex
        NStatRDFlag = 0
        zonalmean_rd()
    End Sub

End Module
