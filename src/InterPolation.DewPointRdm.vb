' Fills the monthly dew points tdi(0..11), their annual mean tdi(12) and the matching rhi values
' for the site given by the shared latitude, longitude, latrad, lonrad and altitude. It loads the
' mn60_stations table once from an Access file and then filters it in memory. The filter is a
' latitude/longitude box that widens in steps of 2, 3, 5, 10, 20 and 30 degrees of latitude, each
' paired with a distance limit d_max from 200 to 3000. Each candidate gets a weighted distance
' built from ground distance, altitude difference and latitude difference, and up to six of the
' nearest are passed to readsta_td. Their values, read back from Tdi2, are blended with weights
' that fall to zero at d_max. A station within 1 of the site is used alone, while finding no
' usable station at 3000, or any exception, leaves -999 in every output slot.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Partial Module InterPolation
    ''' <summary>
    ''' Reads the shared site coordinates and Period_Adaption; its own lines write tdi, rhi and
    ''' NotPossFlag. After each readsta_td call, Tdi2 is read by month and by station slot, in
    ''' NamStnArt order.
    ''' </summary>
    Public Sub TdInterPolGeo_rdm()

        Dim dist As Single, i As Short
        Dim stationLatRad As Single
        Dim tdValue As Single
        Dim j, k, z As Short
        Dim y1, y2, y3, xud As Single
        Dim chord As Single
        Dim latFactor As Object
        Dim d1() As DataRow, drstn() As DataRow
        Dim ii As Integer
        Dim d_ts As Single, d_max As Single
        Dim nsta As Short
        Dim ipi, ind1, j1, j2, npi As Short
        Dim larad, c1, c2 As Single
        Dim lhy, k3, k4, k5, k6 As Single
        Dim num As Short
        Dim Md_Path, sqlstring As String
        Dim SQLstring1, Functionreturnvalue As String


        ' The per-candidate arrays hold 121 entries. If more than 121 stations are accepted, the
        ' index error is caught by the Catch, which marks all outputs -999.
        Dim AltStn(120) As Short
        Dim NamStn(120) As String
        Dim LatStn(120) As Single
        Dim NhStn(120) As Short
        Dim DistStn(120) As Single
        Dim LonStn(120) As Single
        Dim NamStnArt(120) As String
        ' The ...Area arrays hold the final selection, of which at most six entries are used, and
        ' slot 0 doubles as the single-station slot. AltStnarea is sized like the candidate arrays
        ' because it is filled for every sorted candidate before the cut to six.
        Dim DistStnarea(6) As Single, LatStnArea(6) As Single, AltStnarea(120) As Short, LonStnArea(6) As Single, LokStnArea(6) As Single
        Dim PotdiffIteration(120) As Single
        Dim LokStn(120) As Single
        Dim LonAngleGeo As Single
        Dim ORT As String
        ' Holds one dew point per selected station for the current month; its six slots match the
        ' cap of six stations.
        Dim stationTd(5) As Single

        Md_Path = datadir & "stn2005v.mdb"
        ' The file name is joined straight onto datadir, so datadir must end with a path
        ' separator.
        ORT = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & Md_Path & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"
        ' Cleared on entry; no line below sets it again.
        NotPossFlag = 0


        Try ' to open database

            Dim Conn As New OleDbConnection(ORT)
            Dim sqlwhere As Object
            Conn.Open()


            '' Then query the source 
            sqlstring = "SELECT * FROM mn60_stations"
            Dim da As New OleDb.OleDbDataAdapter(sqlstring, Conn)
            ' Declared Object, so Fill and the later Select calls bind late, which Option Strict
            ' Off permits.
            Dim DataSet1 As Object = New DataTable("stations")
            da.Fill(DataSet1)

            ' The connection is needed only for this load; every later query filters the in-memory
            ' table.
            Conn.Close()

            ' tdi(12) collects the sum of the monthly values in the loops below, so it must start
            ' at zero.
            tdi(12) = 0.0F
            ' The first stage pairs d_max 200 with a box of ±2 degrees latitude; the later stages
            ' pair 300 with 3, 500 with 5, 1000 with 10, 2000 with 20 and 3000 with 30.
            d_max = 200
            ' Box edges are rounded to whole degrees and the filter uses strict inequalities, so a
            ' station lying exactly on a rounded edge is excluded.
            ind1 = CShort(System.Math.Round(latitude - 2, 0))
            j2 = CShort(System.Math.Round(latitude + 2, 0))

            ' The longitude half-width is the latitude half-width divided by cos(latitude), so the
            ' box keeps a similar ground width; at latitude 60, 2 / 0.5 = 4 degrees. It is held at
            ' 179 when the cosine is 0.01 or less or when the result exceeds 179.
            If System.Math.Cos(CDbl(latrad)) > 0.01 Then
                larad = CSng(System.Math.Round(2 / System.Math.Cos(CDbl(latrad)), 0))
                If larad > 180 - 1 Then larad = 180 - 1
            Else
                larad = 180 - 1
            End If

            j1 = CShort(System.Math.Round(longitude - larad, 0))
            z = CShort(System.Math.Round(longitude + larad, 0))

            ' Wraps the east and west edges. For longitude 178 and larad 4, z = 182 becomes -178 and
            ' j1 = 174; for longitude -178, j1 = -182 becomes 178.
            If (z > 180) Then z = z - 360
            If (j1 < -180) Then j1 = j1 + 360

            ' After wrapping, j1 > z means the box straddles the ±180 meridian, so the longitude
            ' test becomes an OR of the two sides.
            If (j1 > z) Then
                ' Period_Adaption picks the flag a station must carry: yn_td1 when it is 0, yn_td2
                ' otherwise.
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td2 = 1)"
                End If
            Else
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td2 = 1)"
                End If
            End If

            SQLstring1 = sqlwhere
            Functionreturnvalue = "wmonr DESC"
            ' Rows are ordered by wmonr descending. This order fixes the candidate slots, and with
            ' five or fewer stations it is also the final order.
            drstn = DataSet1.Select(SQLstring1, Functionreturnvalue, DataViewRowState.CurrentRows)

            ' One row or none skips straight to the 5-degree stage, and more than ten goes to the
            ' distance checks with d_max 200. Two to ten rows fall through to the 3-degree stage
            ' rather than being used.
            If drstn.Length <= 1 Then GoTo l_112
            If drstn.Length > 10 Then GoTo l_110

l_111:

            d_max = 300
            ind1 = CShort(System.Math.Round(latitude - 3, 0))
            j2 = CShort(System.Math.Round(latitude + 3, 0))

            If System.Math.Cos(CDbl(latrad)) > 0.01 Then
                larad = CSng(System.Math.Round(3 / System.Math.Cos(CDbl(latrad)), 0))
                If larad > 180 - 1 Then larad = 180 - 1
            Else
                larad = 180 - 1
            End If

            j1 = CShort(System.Math.Round(longitude - larad, 0))
            z = CShort(System.Math.Round(longitude + larad, 0))

            If (z > 180) Then z = z - 360
            If (j1 < -180) Then j1 = j1 + 360

            If (j1 > z) Then
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td2 = 1)"
                End If
            Else
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td2 = 1)"
                End If
            End If

            SQLstring1 = sqlwhere
            Functionreturnvalue = "wmonr DESC"
            drstn = DataSet1.Select(SQLstring1, Functionreturnvalue, DataViewRowState.CurrentRows)

            ' Ten rows or fewer fall through into the 5-degree stage.
            If drstn.Length > 10 Then GoTo l_110

l_112:

            d_max = 500
            ind1 = CShort(System.Math.Round(latitude - 5, 0))
            j2 = CShort(System.Math.Round(latitude + 5, 0))

            If System.Math.Cos(CDbl(latrad)) > 0.01 Then
                larad = CSng(System.Math.Round(5 / System.Math.Cos(CDbl(latrad)), 0))
                If larad > 180 - 1 Then larad = 180 - 1
            Else
                larad = 180 - 1
            End If

            j1 = CShort(System.Math.Round(longitude - larad, 0))
            z = CShort(System.Math.Round(longitude + larad, 0))

            If (z > 180) Then z = z - 360
            If (j1 < -180) Then j1 = j1 + 360

            If (j1 > z) Then
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td2 = 1)"
                End If
            Else
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td2 = 1)"
                End If
            End If
            SQLstring1 = sqlwhere
            Functionreturnvalue = "wmonr DESC"
            drstn = DataSet1.Select(SQLstring1, Functionreturnvalue, DataViewRowState.CurrentRows)

            If drstn.Length > 10 Then GoTo l_110
l_113:

            d_max = 1000
            ind1 = CShort(System.Math.Round(latitude - 10, 0))
            j2 = CShort(System.Math.Round(latitude + 10, 0))

            If System.Math.Cos(CDbl(latrad)) > 0.01 Then
                larad = CSng(System.Math.Round(10 / System.Math.Cos(CDbl(latrad)), 0))
                If larad > 180 - 1 Then larad = 180 - 1
            Else
                larad = 180 - 1
            End If

            j1 = CShort(System.Math.Round(longitude - larad, 0))
            z = CShort(System.Math.Round(longitude + larad, 0))

            If (z > 180) Then z = z - 360
            If (j1 < -180) Then j1 = j1 + 360

            If (j1 > z) Then
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td2 = 1)"
                End If
            Else
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td2 = 1)"
                End If
            End If

            SQLstring1 = sqlwhere
            Functionreturnvalue = "wmonr DESC"
            drstn = DataSet1.Select(SQLstring1, Functionreturnvalue, DataViewRowState.CurrentRows)

            If drstn.Length > 10 Then GoTo l_110
l_114:


            d_max = 2000
            ind1 = CShort(System.Math.Round(latitude - 20, 0))
            j2 = CShort(System.Math.Round(latitude + 20, 0))

            If System.Math.Cos(CDbl(latrad)) > 0.01 Then
                larad = CSng(System.Math.Round(20 / System.Math.Cos(CDbl(latrad)), 0))
                If larad > 180 - 1 Then larad = 180 - 1
            Else
                larad = 180 - 1
            End If

            j1 = CShort(System.Math.Round(longitude - larad, 0))
            z = CShort(System.Math.Round(longitude + larad, 0))

            If (z > 180) Then z = z - 360
            If (j1 < -180) Then j1 = j1 + 360

            If (j1 > z) Then
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td2 = 1)"
                End If
            Else
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td2 = 1)"
                End If
            End If

            SQLstring1 = sqlwhere
            Functionreturnvalue = "wmonr DESC"
            drstn = DataSet1.Select(SQLstring1, Functionreturnvalue, DataViewRowState.CurrentRows)

            If drstn.Length > 10 Then GoTo l_110
l_115:

            d_max = 3000
            ind1 = CShort(System.Math.Round(latitude - 30, 0))
            j2 = CShort(System.Math.Round(latitude + 30, 0))

            If System.Math.Cos(CDbl(latrad)) > 0.01 Then
                larad = CSng(System.Math.Round(30 / System.Math.Cos(CDbl(latrad)), 0))
                If larad > 180 - 1 Then larad = 180 - 1
            Else
                larad = 180 - 1
            End If

            j1 = CShort(System.Math.Round(longitude - larad, 0))
            z = CShort(System.Math.Round(longitude + larad, 0))

            If (z > 180) Then z = z - 360
            If (j1 < -180) Then j1 = j1 + 360

            If (j1 > z) Then
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and (lon > " & j1 & " or lon < " & z & ") and (yn_td2 = 1)"
                End If
            Else
                If Period_Adaption = 0 Then
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td1 = 1)"
                Else
                    sqlwhere = "lat > " & ind1 & " and lat < " & j2 & " and lon > " & j1 & " and lon < " & z & " and (yn_td2 = 1)"
                End If
            End If

            SQLstring1 = sqlwhere
            Functionreturnvalue = "wmonr DESC"
            ' The 30-degree stage is the last, so its rows go to the distance checks whatever
            ' their number.
            drstn = DataSet1.Select(SQLstring1, Functionreturnvalue, DataViewRowState.CurrentRows)


' Entered with the rows and d_max of whichever stage stopped the search, and entered again after
' each widening triggered below when no row passes.
l_110:

            nsta = 0

            If drstn.Length > 0 Then

                ii = -1
                Do While ii <> drstn.Length - 1
                    ii = ii + 1

                    ' Rows with a null in column 4 get no new distance and keep tdValue at
                    ' -999, so neither test below takes them.
                    tdValue = -999
                    If Not IsDBNull(drstn(ii)(4)) Then

                        ' The station and site positions become unit vectors (cos lat·sin lon, cos
                        ' lat·cos lon, sin lat), and chord is the straight-line distance between
                        ' them.
                        stationLatRad = DGTORD * CSng(drstn(ii)("lat"))
                        LonAngleGeo = DGTORD * CSng(drstn(ii)("lon"))

                        c2 = CSng(System.Math.Sin(LonAngleGeo))
                        c1 = CSng(System.Math.Cos(LonAngleGeo))

                        k5 = CSng(System.Math.Sin(lonrad))
                        k6 = CSng(System.Math.Cos(lonrad))

                        k3 = CSng(System.Math.Sin(stationLatRad))
                        k4 = CSng(System.Math.Cos(stationLatRad))

                        lhy = CSng(System.Math.Sin(latrad))
                        xud = CSng(System.Math.Cos(latrad))

                        chord = CSng(System.Math.Sqrt(System.Math.Pow((k4 * c2 - xud * k5), 2) _
                            + System.Math.Pow((k4 * c1 - xud * k6), 2) + System.Math.Pow((k3 - lhy), 2)))

                        ' 2·asin(chord/2) turns the chord into the central angle in radians, and
                        ' multiplying by 6378 below gives kilometres on a sphere of that radius. A
                        ' chord of 0.01 gives about 63.8 km.
                        dist = CSng(2 * System.Math.Asin(chord / 2))
                        If dist < 0 Then dist = -dist

                        If dist > 1.5707963267948966 Then dist = CSng(dist - 1.5707963267948966)

                        ' The factor grows with the absolute latitude difference, scaled by
                        ' RDTODG, and grows more steeply when the mean sine of the two latitudes
                        ' is positive. For two points near the equator whose scaled difference is
                        ' 1, it is 1 + 0.3 = 1.3.
                        latFactor = 1 + 0.3 * System.Math.Abs(latrad - stationLatRad) * RDTODG * (1 + (k3 + lhy) / 2)

                        ' Combines ground km with 0.4 times the altitude difference. For 10 km
                        ' apart and 100 higher: sqrt(100 + 1600) ≈ 41.2, then times latFactor.
                        d_ts = CSng(latFactor * System.Math.Sqrt(System.Math.Pow(dist * 6378, 2) + (0.4 * (drstn(ii)("alt") - altitude)) ^ 2))

                        ' Only candidates strictly inside d_max are marked usable, and since d_max
                        ' rises with each stage, wider boxes also accept farther stations.
                        If d_ts < d_max Then
                            tdValue = 1
                        End If

                    End If

                    ' A usable station within 1 of the site is taken alone. It goes into slot 0
                    ' and control leaves the loop for the single-station path, without checking
                    ' the rows not yet reached.
                    If d_ts <= 1 And tdValue > -990 Then
                        NamStnArt(0) = drstn(ii)("wmonr")
                        DistStnarea(0) = d_ts
                        LatStnArea(0) = drstn(ii)("lat")
                        AltStnarea(0) = drstn(ii)("alt")
                        LonStnArea(0) = drstn(ii)("lon")
                        nsta = 1

                        GoTo l_100
                    End If

                    ' Accepted candidates are stored in query order, and nsta counts them.
                    If d_ts < d_max And tdValue > -990 Then
                        nsta = nsta + 1
                        NamStn(nsta - 1) = drstn(ii)("wmonr")
                        DistStn(nsta - 1) = d_ts
                        LatStn(nsta - 1) = drstn(ii)("lat")
                        NhStn(nsta - 1) = drstn(ii)("alt")
                        LonStn(nsta - 1) = drstn(ii)("lon")
                    End If
                Loop

            End If

            'no stations found: widen the search area

            If nsta = 0 Then
                ' With no usable station, the next wider stage is tried: both the 200 and 300
                ' stages go to 500, then 1000, 2000 and 3000, and at 3000 the outputs are set
                ' missing.
                Select Case d_max
                    Case 200 To 300
                        GoTo l_112
                    Case 500
                        GoTo l_113
                    Case 1000
                        GoTo l_114
                    Case 2000
                        GoTo l_115
                    Case 3000
                        GoTo l_280
                End Select
            End If

            'select maximum 6 nearest stations

            Dim StnIndex As Short

            ' Six or more candidates are sorted by distance and cut to six, while fewer keep their
            ' unsorted query order.
            If nsta > 5 Then
                Dim DistCopy(nsta - 1) As Single    'copy position table
                Dim NamStnCopy(nsta - 1) As String
                System.Array.Copy(DistStn, DistCopy, nsta)
                System.Array.Copy(NamStn, NamStnCopy, nsta)
                ' Sorting the distance copy reorders the name copy in step, so NamStnCopy(k) names
                ' the k-th nearest candidate.
                System.Array.Sort(DistCopy, NamStnCopy)


                For k = 0 To nsta - 1
                    ' Altitude is found again by name. IndexOf returns the first matching entry,
                    ' so two candidates with the same wmonr both take the first one's altitude.
                    StnIndex = System.Array.IndexOf(NamStn, NamStnCopy(k))
                    AltStnarea(k) = NhStn(StnIndex)
                Next

                If nsta > 6 Then nsta = 6
                ' Only the first six sorted distances and names are kept; AltStnarea already holds
                ' altitudes for all sorted candidates in the same order.
                System.Array.Copy(DistCopy, DistStnarea, nsta)
                System.Array.Copy(NamStnCopy, NamStnArt, nsta)
            ElseIf nsta > 0 Then
                System.Array.Copy(DistStn, DistStnarea, nsta)
                System.Array.Copy(NamStn, NamStnArt, nsta)
                System.Array.Copy(NhStn, AltStnarea, nsta)
            End If

            For k = 0 To nsta - 1

                ' Looks up each chosen station again to fetch its Lokaldb column. The filter
                ' compares wmonr without quotes, so it relies on wmonr being numeric.
                SQLstring1 = "wmonr =" & NamStnArt(k)
                Functionreturnvalue = "wmonr DESC"
                d1 = DataSet1.Select(SQLstring1, Functionreturnvalue, DataViewRowState.CurrentRows)
                If d1.Length > 0 Then
                    LokStnArea(k) = d1(0)("Lokaldb")
                End If
            Next

            ' Slots at or past nsta in NamStnArt were never set and are Nothing.
            readsta_td(nsta, NamStnArt(0), NamStnArt(1), NamStnArt(2), NamStnArt(3), NamStnArt(4), NamStnArt(5))


            For i = 0 To 11
                'Calc.Interpolation Geo
                ipi = 0
                y2 = 0
                For j = 0 To nsta - 1
                    stationTd(j) = -999
                    ' Values of -100 or below count as missing, and the -999 marker keeps that
                    ' station out of both sums.
                    If Tdi2(i, j) > -100 Then
                        stationTd(j) = Tdi2(i, j)
                    Else
                        stationTd(j) = -999
                    End If
                    ' y3 is the distance as a fraction of d_max and is below 1 for every stored
                    ' station; the weight (1 − y3)²/y3² falls to 0 at d_max. With d_max 500, a
                    ' station at 100 gets 0.64/0.04 = 16 and one at 250 gets 1.
                    y3 = DistStnarea(j) / d_max
                    If stationTd(j) > -100 And y3 > 0 Then
                        y2 = y2 + ((1 - y3) ^ 2) / (y3 ^ 2)
                    End If
                Next j

                Dim nearestDist As Single
                nearestDist = 10000
                For k = 0 To nsta - 1
                    If DistStnarea(k) > 0 And DistStnarea(k) < nearestDist Then nearestDist = DistStnarea(k)
                Next k

                y1 = 0
                npi = 0

                For k = 0 To nsta - 1
                    y3 = DistStnarea(k) / d_max
                    If stationTd(k) > -100 And y3 > 0 Then
                        ' Each station's dew point is shifted by 0.002 per unit of altitude
                        ' difference (station minus site) before weighting. With weights 16 and 1,
                        ' values 10 and 4 and no altitude difference, the result is (160 + 4) / 17
                        ' ≈ 9.647, which becomes 9.6 after rounding.
                        y1 = y1 + (stationTd(k) + (CSng(AltStnarea(k)) - altitude) * 0.002) * (((1 - y3) ^ 2) / (y3 ^ 2))
                    End If
                Next k

                ' Uses slot 0 directly when its distance is under 1 and its value is above -80.
                ' Otherwise it takes the weighted mean, or -999 if no station had a value for the
                ' month.
                If DistStnarea(0) < 1 And stationTd(0) > -80 Then
                    tdValue = stationTd(0)
                ElseIf y2 > 0 Then
                    tdValue = y1 / y2
                Else
                    tdValue = -999
                End If

                ' Rounded to one decimal. -999 stays exactly -999, which the IndexOf test after
                ' the loop depends on.
                tdi(i) = CSng(System.Math.Round(tdValue, 1))

                'End Calc.Interpolation Geo

                num = nsta

                ' rhi(i) is derived from this month's rounded dew point and tti(i), so tti must
                ' already hold the month's value.
                rhi(i) = rhcalc(tdi(i), tti(i))
                ' Missing months add -999 to the sum, and the test after the loop then overrides
                ' the mean.
                tdi(12) = CSng(tdi(12) + tdi(i))

            Next

            ' The annual dew point is the plain mean of the twelve stored monthly values, or -999
            ' when a month is missing.
            tdi(12) = CSng(tdi(12) / 12)
            ' The test compares floats for exact equality and looks only at indexes 0 to 11.
            If Array.IndexOf(tdi, -999.0F, 0, 12) >= 0 Then tdi(12) = -999
            rhi(12) = rhcalc(tdi(12), tti(12))
            ' Returns before reaching the single-station path below.
            Exit Sub

l_100:

            ' On this path only slot 0 of NamStnArt was filled; the other names are Nothing.
            readsta_td(1, NamStnArt(0), NamStnArt(1), NamStnArt(2), NamStnArt(3), NamStnArt(4), NamStnArt(5))

            For i = 0 To 11

                ' j is still 0 here because the For j loop is never reached on this path. The
                ' month values therefore come from station slot 0, with no altitude shift or
                ' weighting.
                If Tdi2(i, j) > -100 Then
                    tdValue = Tdi2(i, j)
                Else
                    tdValue = -999
                End If

                tdi(i) = CSng(System.Math.Round(tdValue, 1))

                tdi(12) = CSng(tdi(12) + tdi(i))
                rhi(i) = rhcalc(tdi(i), tti(i))
            Next

            ' Applies the same annual mean and missing-month rule as the main path.
            tdi(12) = CSng(tdi(12) / 12)
            If Array.IndexOf(tdi, -999.0F, 0, 12) >= 0 Then tdi(12) = -999
            rhi(12) = rhcalc(tdi(12), tti(12))

        Catch e As Exception

            ' Every output is marked missing.

            For i = 0 To 12
                ' Reached on any exception inside the Try, such as a failed open or an index
                ' beyond an array's bounds.
                tdi(i) = -999
                rhi(i) = -999
            Next i
            tdi(12) = -999
            rhi(12) = -999

        End Try
        ' Keeps the single-station path and the Catch from falling into l_280.
        Exit Sub

l_280:
        ' Reached only when no usable station is found even at d_max 3000, and it marks the
        ' outputs missing in the same way as the Catch.
        For i = 0 To 12
            tdi(i) = -999
            rhi(i) = -999
        Next i

    End Sub
End Module
