' Estimates monthly and annual air temperature at the site held in the module's latitude,
' longitude and altitude values, using stations from the MN60_stations table of stn2005v.mdb. The
' whole table is loaded into memory once, and stations are then searched in ever wider latitude
' and longitude boxes (radius 200, 300, 500, 1000, 2000, 3000) until enough fall within the
' weighted distance. Up to six of them are weighted by distance and corrected for local setting
' through the TT_B_Na table. If one station lies within distance 1, its values are copied
' directly. Results go to tti(0..11) with the annual mean in tti(12); -999 marks a missing value,
' and when nothing usable is found ZonalMean_TT is called.
Imports System.Data.OleDb
Partial Module InterPolation

    Sub TaInterPolGeo_rdm()

        ' crfloat first marks whether the current row passed the distance test (-999 means it did
        ' not), and is later reused to hold each month's result.
        Dim dista, crfloat As Single
        Dim j As Short
        Dim coslon, cosSiteLon, cos_lat, cosSiteLat As Single
        Dim m As Short
        Dim CL, chord, radiusShare, n2, latFactor As Single
        Dim rows() As DataRow, rows1() As DataRow
        Dim loeh, loel As Short
        Dim bulo As Single
        Dim ii, jj As Short
        ' The seven-slot arrays (vstat, Abstand, lo, Lokaldb) and the six-slot TaStat hold the
        ' final stations, which are capped at six before use.
        Dim vstat(6) As Short
        Dim lobl, lobh As Short
        Dim bula As Single
        Dim FullQueryString, conka As String
        Dim m2, imon, u, ndd As Short
        Dim buf3, radius As Single
        Dim irow As Integer
        Dim sinlon, sinSiteLon, br1, breitef As Single
        Dim ka1, sitein1 As String
        ' These 121-slot arrays collect every station inside the radius in row order, before the
        ' nearest six are chosen.
        Dim altstat(120) As Short
        Dim wmstat(120) As String
        Dim Ylat(120) As Single
        Dim allsta(120) As Short
        Dim radist(120) As Single
        Dim Ylon(120) As Single
        Dim wmonr(120) As String
        Dim Abstand(6) As Single
        Dim la(120) As Single
        Dim altista(120) As Short
        Dim lo(6) As Single
        Dim Lokaldb(6) As Single
        Dim buf1(120) As Single
        Dim datasta(120) As Single
        Dim dist As Single
        Dim TaStat(5) As Single
        Dim conFile As String = datadir & "stn2005v.mdb"
        Dim conString As String = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & conFile
        ' Working copy of the corrections for the current month. It is a fresh local array on each
        ' call, so any cell never written, including all of column 0, stays 0.
        Dim TT_B_Mat(11, 10) As Single
        ' Corrections for 12 months (rows, northern-hemisphere order) by 11 setting classes
        ' (columns). Column 0 is all zero, so class 0 gets no correction. Although Static, every
        ' cell is rewritten on each call.
        Static TT_B_Na(11, 10) As Single

        TT_B_Na(0, 0) = 0
        TT_B_Na(1, 0) = 0
        TT_B_Na(2, 0) = 0
        TT_B_Na(3, 0) = 0
        TT_B_Na(4, 0) = 0
        TT_B_Na(5, 0) = 0
        TT_B_Na(6, 0) = 0
        TT_B_Na(7, 0) = 0
        TT_B_Na(8, 0) = 0
        TT_B_Na(9, 0) = 0
        TT_B_Na(10, 0) = 0
        TT_B_Na(11, 0) = 0
        TT_B_Na(0, 1) = 1.8
        TT_B_Na(1, 1) = 1.5
        TT_B_Na(2, 1) = 1.2
        TT_B_Na(3, 1) = 1.0
        TT_B_Na(4, 1) = 0.8
        TT_B_Na(5, 1) = 0.6
        TT_B_Na(6, 1) = 0.8
        TT_B_Na(7, 1) = 0.8
        TT_B_Na(8, 1) = 1.1
        TT_B_Na(9, 1) = 1.4
        TT_B_Na(10, 1) = 1.7
        TT_B_Na(11, 1) = 1.7
        TT_B_Na(0, 2) = 0.3
        TT_B_Na(1, 2) = 0.3
        TT_B_Na(2, 2) = 0.2
        TT_B_Na(3, 2) = 0.2
        TT_B_Na(4, 2) = 0.2
        TT_B_Na(5, 2) = 0.2
        TT_B_Na(6, 2) = 0.1
        TT_B_Na(7, 2) = 0.1
        TT_B_Na(8, 2) = 0.1
        TT_B_Na(9, 2) = 0.2
        TT_B_Na(10, 2) = 0.2
        TT_B_Na(11, 2) = 0.2
        TT_B_Na(0, 3) = -1.6
        TT_B_Na(1, 3) = -0.7
        TT_B_Na(2, 3) = -0.5
        TT_B_Na(3, 3) = -0.4
        TT_B_Na(4, 3) = -0.4
        TT_B_Na(5, 3) = -0.3
        TT_B_Na(6, 3) = -0.3
        TT_B_Na(7, 3) = -0.2
        TT_B_Na(8, 3) = -0.2
        TT_B_Na(9, 3) = -0.4
        TT_B_Na(10, 3) = -0.7
        TT_B_Na(11, 3) = -1.2
        TT_B_Na(0, 4) = 1.2
        TT_B_Na(1, 4) = 0.8
        TT_B_Na(2, 4) = 0.0
        TT_B_Na(3, 4) = -0.5
        TT_B_Na(4, 4) = -0.7
        TT_B_Na(5, 4) = -0.7
        TT_B_Na(6, 4) = -0.4
        TT_B_Na(7, 4) = -0.1
        TT_B_Na(8, 4) = 0.4
        TT_B_Na(9, 4) = 0.6
        TT_B_Na(10, 4) = 0.7
        TT_B_Na(11, 4) = 1.1
        TT_B_Na(0, 5) = 1.1
        TT_B_Na(1, 5) = 1.0
        TT_B_Na(2, 5) = 0.8
        TT_B_Na(3, 5) = 0.8
        TT_B_Na(4, 5) = 0.8
        TT_B_Na(5, 5) = 0.8
        TT_B_Na(6, 5) = 0.8
        TT_B_Na(7, 5) = 0.9
        TT_B_Na(8, 5) = 0.9
        TT_B_Na(9, 5) = 0.9
        TT_B_Na(10, 5) = 1.1
        TT_B_Na(11, 5) = 1.2

        TT_B_Na(0, 6) = 3.4
        TT_B_Na(1, 6) = 2.9
        TT_B_Na(2, 6) = 1.9
        TT_B_Na(3, 6) = 1.3
        TT_B_Na(4, 6) = 1.3
        TT_B_Na(5, 6) = 1.3
        TT_B_Na(6, 6) = 1.5
        TT_B_Na(7, 6) = 1.7
        TT_B_Na(8, 6) = 1.8
        TT_B_Na(9, 6) = 2.1
        TT_B_Na(10, 6) = 2.8
        TT_B_Na(11, 6) = 3.7

        TT_B_Na(0, 7) = 1.8
        TT_B_Na(1, 7) = 1.6
        TT_B_Na(2, 7) = 1.1
        TT_B_Na(3, 7) = 1.0
        TT_B_Na(4, 7) = 1.0
        TT_B_Na(5, 7) = 0.7
        TT_B_Na(6, 7) = 0.9
        TT_B_Na(7, 7) = 1.0
        TT_B_Na(8, 7) = 1.0
        TT_B_Na(9, 7) = 1.2
        TT_B_Na(10, 7) = 1.6
        TT_B_Na(11, 7) = 2.1

        TT_B_Na(0, 8) = 0.9
        TT_B_Na(1, 8) = 0.8
        TT_B_Na(2, 8) = 0.6
        TT_B_Na(3, 8) = 0.5
        TT_B_Na(4, 8) = 0.4
        TT_B_Na(5, 8) = 0.4
        TT_B_Na(6, 8) = 0.3
        TT_B_Na(7, 8) = 0.4
        TT_B_Na(8, 8) = 0.4
        TT_B_Na(9, 8) = 0.6
        TT_B_Na(10, 8) = 0.7
        TT_B_Na(11, 8) = 0.9

        TT_B_Na(0, 9) = 1.7
        TT_B_Na(1, 9) = 0.5
        TT_B_Na(2, 9) = 1.0
        TT_B_Na(3, 9) = 0.7
        TT_B_Na(4, 9) = 0.7
        TT_B_Na(5, 9) = 0.7
        TT_B_Na(6, 9) = 0.8
        TT_B_Na(7, 9) = 0.9
        TT_B_Na(8, 9) = 0.9
        TT_B_Na(9, 9) = 1.1
        TT_B_Na(10, 9) = 1.4
        TT_B_Na(11, 9) = 1.9

        TT_B_Na(0, 10) = -3.9
        TT_B_Na(1, 10) = -2.8
        TT_B_Na(2, 10) = -1.7
        TT_B_Na(3, 10) = -0.4
        TT_B_Na(4, 10) = -0.4
        TT_B_Na(5, 10) = -0.3
        TT_B_Na(6, 10) = -0.3
        TT_B_Na(7, 10) = -0.2
        TT_B_Na(8, 10) = -0.2
        TT_B_Na(9, 10) = -1.0
        TT_B_Na(10, 10) = -2.2
        TT_B_Na(11, 10) = -3.8

        ' Reset on each call; only the monthly loop's no-station branch sets it to -1.
        NotPossFlag = 0

        Dim mycon2 As OleDbConnection
        Dim myda2 As OleDbDataAdapter
        Dim dat As Object
        Dim unsortedIndex As Short
        Dim sortdist() As Single
        Dim sortlist() As String

        Try

            mycon2 = New OleDbConnection(conString)

            mycon2.Open()

            FullQueryString = "SELECT * FROM " & "MN60_stations"

            myda2 = New OleDbDataAdapter(FullQueryString, mycon2)

            ' All later searches, including the Lokaldb lookup, filter this in-memory table with
            ' DataTable.Select, which is why the connection can be closed right after Fill.
            dat = New DataTable("stations")
            myda2.Fill(dat)

            mycon2.Close()

            ' tti(12) accumulates the twelve monthly values and is divided by 12 at the end.
            tti(12) = 0

            ' Radius uses the same units as dista below, with distance in km from an earth radius
            ' of 6378.
            radius = 200

            ' lobh is the lower latitude bound and lobl the upper, both exclusive. Example:
            ' latitude 47.6 gives 46 < lat < 50.
            lobh = Math.Round(latitude - 2, 0)

            lobl = Math.Round(latitude + 2, 0)

            ' Widens the longitude half-width as meridians converge. At 47.6 degrees, cos is 0.674
            ' and 2/0.674 = 2.97 rounds to 3. Near the poles, cos <= 0.01 and the cap of 179 spans
            ' almost every longitude.
            If Math.Cos(latrad) > 0.01 Then

                CL = Math.Round(2 / Math.Cos(latrad), 0)

                If CL > 179 Then

                    CL = 179

                End If

            Else

                CL = 179

            End If

            loel = Math.Round(longitude - CL, 0)

            loeh = Math.Round(longitude + CL, 0)

            ' The box is wrapped across the dateline. At longitude 178 with CL 4, loeh 182 becomes
            ' -178, and since loel 174 > -178 the filter uses "or"; at -178, loel -182 becomes 178.
            If loeh > 180 Then

                loeh = loeh - 360
            End If
            If loel < -180 Then

                loel = loel + 360
            End If

            If loel > loeh Then

                ' Period_Adaption selects which availability flag column, yn_ta1 or yn_ta2, a
                ' station must have set to 1.
                If Period_Adaption = 0 Then

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta1 = 1)"

                Else

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta2 = 1)"

                End If

            ElseIf Period_Adaption = 0 Then

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta1 = 1)"

            Else

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta2 = 1)"

            End If

            ka1 = conka

            sitein1 = "wmonr DESC"

            ' Matching rows are returned ordered by wmonr descending, and that order decides which
            ' stations are kept when the list is not sorted later.
            rows = dat.Select(ka1, sitein1, DataViewRowState.CurrentRows)

            ' More than 10 stations in the 200 box go straight to the scan. From 2 to 10 trigger
            ' the 300 box, and if that still holds 10 or fewer, control falls through to the 500
            ' box. With 0 or 1 stations the 300 box is skipped.
            If rows.Length > 1 Then

                If rows.Length > 10 Then GoTo 5

                radius = 300

                lobh = Math.Round(latitude - 3, 0)

                lobl = Math.Round(latitude + 3, 0)

                If Math.Cos(latrad) > 0.01 Then

                    CL = Math.Round(3 / Math.Cos(latrad), 0)

                    If CL > 179 Then

                        CL = 179

                    End If

                Else

                    CL = 179

                End If

                loel = Math.Round(longitude - CL, 0)

                loeh = Math.Round(longitude + CL, 0)

                If loeh > 180 Then

                    loeh = loeh - 360
                End If
                If loel < -180 Then

                    loel = loel + 360
                End If

                If loel > loeh Then

                    If Period_Adaption = 0 Then

                        conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta1 = 1)"

                    Else

                        conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta2 = 1)"

                    End If

                ElseIf Period_Adaption = 0 Then

                    conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta1 = 1)"

                Else

                    conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta2 = 1)"

                End If

                ka1 = conka

                sitein1 = "wmonr DESC"

                rows = dat.Select(ka1, sitein1, DataViewRowState.CurrentRows)

                If rows.Length > 10 Then GoTo 5

            End If

1:
            ' Each further ring pairs a radius with a half-width in degrees (500/5, 1000/10,
            ' 2000/20, 3000/30) and jumps to the scan once more than 10 rows match.
            radius = 500

            lobh = Math.Round(latitude - 5, 0)

            lobl = Math.Round(latitude + 5, 0)

            If Math.Cos(latrad) > 0.01 Then

                CL = Math.Round(5 / Math.Cos(latrad), 0)

                If CL > 179 Then

                    CL = 179

                End If

            Else

                CL = 179

            End If

            loel = Math.Round(longitude - CL, 0)

            loeh = Math.Round(longitude + CL, 0)

            If loeh > 180 Then

                loeh = loeh - 360
            End If
            If loel < -180 Then

                loel = loel + 360
            End If

            If loel > loeh Then

                If Period_Adaption = 0 Then

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta1 = 1)"

                Else

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta2 = 1)"

                End If

            ElseIf Period_Adaption = 0 Then

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta1 = 1)"

            Else

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta2 = 1)"

            End If

            ka1 = conka

            sitein1 = "wmonr DESC"

            rows = dat.Select(ka1, sitein1, DataViewRowState.CurrentRows)

            If rows.Length > 10 Then GoTo 5

2:
            radius = 1000

            lobh = Math.Round(latitude - 10, 0)

            lobl = Math.Round(latitude + 10, 0)

            If Math.Cos(latrad) > 0.01 Then

                CL = Math.Round(10 / Math.Cos(latrad), 0)

                If CL > 179 Then

                    CL = 179

                End If

            Else

                CL = 179

            End If

            loel = Math.Round(longitude - CL, 0)

            loeh = Math.Round(longitude + CL, 0)

            If loeh > 180 Then

                loeh = loeh - 360
            End If
            If loel < -180 Then

                loel = loel + 360
            End If

            If loel > loeh Then

                If Period_Adaption = 0 Then

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta1 = 1)"

                Else

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta2 = 1)"

                End If

            ElseIf Period_Adaption = 0 Then

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta1 = 1)"

            Else

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta2 = 1)"

            End If

            ka1 = conka

            sitein1 = "wmonr DESC"

            rows = dat.Select(ka1, sitein1, DataViewRowState.CurrentRows)

            If rows.Length > 10 Then GoTo 5

3:
            radius = 2000

            lobh = Math.Round(latitude - 20, 0)

            lobl = Math.Round(latitude + 20, 0)

            If Math.Cos(latrad) > 0.01 Then

                CL = Math.Round(20 / Math.Cos(latrad), 0)

                If CL > 179 Then

                    CL = 179

                End If

            Else

                CL = 179

            End If

            loel = Math.Round(longitude - CL, 0)

            loeh = Math.Round(longitude + CL, 0)

            If loeh > 180 Then

                loeh = loeh - 360
            End If
            If loel < -180 Then

                loel = loel + 360
            End If

            If loel > loeh Then

                If Period_Adaption = 0 Then

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta1 = 1)"

                Else

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta2 = 1)"

                End If

            ElseIf Period_Adaption = 0 Then

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta1 = 1)"

            Else

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta2 = 1)"

            End If

            ka1 = conka

            sitein1 = "wmonr DESC"

            rows = dat.Select(ka1, sitein1, DataViewRowState.CurrentRows)

            If rows.Length > 10 Then GoTo 5

4:
            radius = 3000

            lobh = Math.Round(latitude - 30, 0)

            lobl = Math.Round(latitude + 30, 0)

            If Math.Cos(latrad) > 0.01 Then

                CL = Math.Round(30 / Math.Cos(latrad), 0)

                If CL > 179 Then

                    CL = 179

                End If

            Else

                CL = 179

            End If

            loel = Math.Round(longitude - CL, 0)

            loeh = Math.Round(longitude + CL, 0)

            If loeh > 180 Then

                loeh = loeh - 360
            End If
            If loel < -180 Then

                loel = loel + 360
            End If

            If loel > loeh Then

                If Period_Adaption = 0 Then

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta1 = 1)"

                Else

                    conka = "lat > " & lobh & " and lat < " & lobl & " and (lon > " & loel & " or lon < " & loeh & ") and (yn_ta2 = 1)"

                End If

            ElseIf Period_Adaption = 0 Then

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta1 = 1)"

            Else

                conka = "lat > " & lobh & " and lat < " & lobl & " and lon > " & loel & " and lon < " & loeh & " and (yn_ta2 = 1)"

            End If

            ka1 = conka

            sitein1 = "wmonr DESC"

            ' The 3000 box is the last one, so its rows are scanned whatever their count.
            rows = dat.Select(ka1, sitein1, DataViewRowState.CurrentRows)

5:
            ' u counts stations accepted by the distance test. A row inside the box can still be
            ' rejected, for example at a box corner or when the altitude difference or latFactor
            ' pushes dista past the radius.
            u = 0

            If rows.Length > 0 Then

                irow = -1

                Do Until irow = rows.Length - 1

                    irow = irow + 1

                    ' A row with a null in column 4 keeps crfloat at -999, so neither test below
                    ' takes it.
                    crfloat = -999

                    If IsDBNull(rows(irow).Item(4)) = False Then

                        bula = DGTORD * CSng(rows(irow).Item("lat"))

                        bulo = DGTORD * CSng(rows(irow).Item("lon"))

                        sinlon = Math.Sin(bulo)

                        coslon = Math.Cos(bulo)

                        sinSiteLon = Math.Sin(lonrad)

                        cosSiteLon = Math.Cos(lonrad)

                        br1 = Math.Sin(bula)

                        cos_lat = Math.Cos(bula)

                        breitef = Math.Sin(latrad)

                        cosSiteLat = Math.Cos(latrad)

                        ' Site and station become unit vectors on the sphere, and this is the
                        ' straight chord between them. sinSiteLon and cosSiteLon hold the sine and cosine
                        ' of the site's longitude, pairing with sinlon and coslon of the station.
                        chord = Math.Sqrt((((cos_lat * sinlon) - (cosSiteLat * sinSiteLon)) ^ 2) + (((cos_lat * coslon) - (cosSiteLat * cosSiteLon)) ^ 2) + ((br1 - breitef) ^ 2))

                        ' For unit vectors, chord/2 is at most 1, so Asin is defined and dist is
                        ' the central angle in radians, between 0 and pi.
                        dist = 2 * Math.Asin(chord / 2)

                        If dist < 0 Then

                            dist = -dist

                        End If

                        If dist > Math.PI / 2 Then

                            dist = dist - Math.PI / 2

                        End If

                        ' Latitude difference stretches the distance, scaled by one plus the mean
                        ' sine of both latitudes. Example: site at 0 and station at 2 degrees
                        ' north give 0.3*2 = 0.6 and sines 0 and 0.0349, so 1 + 0.6*1.0175 = 1.61.
                        ' Near the south pole the sine term goes toward 0 and the factor toward 1.
                        latFactor = 1 + ((0.3 * (Math.Abs(latrad - bula) * RDTODG)) * (1 + ((br1 + breitef) / 2)))

                        ' Great-circle km combined with 0.4 times the altitude difference, then
                        ' scaled by latFactor. Example: 0.01 rad (63.8 km) and 100 altitude units give
                        ' sqrt(63.8^2 + 40^2) = 75.3 before scaling.
                        dista = latFactor * Math.Sqrt(((dist * 6378) ^ 2) + (0.4 * (rows(irow).Item("alt") - altitude)) ^ 2)

                        If dista < radius Then crfloat = 1

                    End If

                    ' A station at distance 1 or less is treated as the site itself. Only it is
                    ' stored, in slot 0, the remaining rows are not scanned, and the
                    ' single-station path at 6 takes over. The crfloat test ensures dista belongs
                    ' to this row and not a previous one.
                    If dista <= 1 And crfloat > -990 Then

                        wmonr(0) = rows(irow).Item("wmonr")

                        Abstand(0) = dista

                        la(0) = rows(irow).Item("lat")

                        altista(0) = rows(irow).Item("alt")

                        lo(0) = rows(irow).Item("lon")

                        u = 1

                        GoTo 6

                    End If

                    ' The u < 121 limit matches the 121-slot arrays. Further rows are ignored, and
                    ' since rows come in wmonr order, which ones are dropped does not depend on
                    ' distance.
                    If dista < radius And crfloat > -990 And u < 121 Then

                        u = u + 1

                        wmstat(u - 1) = rows(irow).Item("wmonr")

                        radist(u - 1) = dista

                        Ylat(u - 1) = rows(irow).Item("lat")

                        allsta(u - 1) = rows(irow).Item("alt")

                        Ylon(u - 1) = rows(irow).Item("lon")

                    End If

                Loop

            End If

            ' With no station accepted, the next wider ring is tried. Example: nothing within 200
            ' or 300 jumps to 1 and retries at 500. Nothing within 3000 jumps to 7, where all
            ' values are -999 and the zonal mean is used.
            If u = 0 Then

                Select Case radius

                    Case 200 To 300

                        GoTo 1

                    Case 500

                        GoTo 2

                    Case 1000

                        GoTo 3

                    Case 2000

                        GoTo 4

                    Case 3000

                        GoTo 7

                End Select

            End If

            ' With six or more candidates, they are ordered by distance and the nearest six are
            ' kept.
            If u > 5 Then

                ReDim sortdist(u - 1)

                ReDim sortlist(u - 1)

                Array.Copy(radist, sortdist, u)

                Array.Copy(wmstat, sortlist, u)

                ' Sorts sortlist in step with its distance keys, so both stay paired in ascending
                ' distance.
                Array.Sort(sortdist, sortlist)

                For ii = 0 To u - 1

                    ' Altitude and latitude are realigned by finding each sorted id in the
                    ' unsorted list. If two candidates share an id, both get the values of the
                    ' first one.
                    unsortedIndex = Array.IndexOf(wmstat, sortlist(ii))

                    altista(ii) = allsta(unsortedIndex)

                    la(ii) = Ylat(unsortedIndex)

                Next ii

                If u > 6 Then u = 6

                Array.Copy(sortdist, Abstand, u)

                Array.Copy(sortlist, wmonr, u)

            ElseIf u > 0 Then

                Array.Copy(radist, Abstand, u)

                Array.Copy(wmstat, wmonr, u)

                Array.Copy(allsta, altista, u)

                Array.Copy(Ylat, la, u)

            End If

            ' Looks up each kept station's Lokaldb value by id in the loaded table. If no row
            ' matches, the slot keeps 0 or its earlier value.
            For ii = 0 To u - 1

                ka1 = "wmonr = " & wmonr(ii)

                sitein1 = "wmonr DESC"

                rows1 = dat.Select(ka1, sitein1, DataViewRowState.CurrentRows)

                If rows1.Length > 0 Then

                    Lokaldb(ii) = rows1(0).Item("Lokaldb")

                End If

            Next ii

            ' lokal is not local to this method, so this change outlives the call. KaTi, the
            ' site's class, indexes the correction columns and so must fall in 0..10.
            If altitude < 2 And lokal = 0 Then

                lokal = 3

            End If

            KaTi = GetLage(lokal, altitude)

            ' read all stations

            readsta_tt(u, wmonr(0), wmonr(1), wmonr(2), wmonr(3), wmonr(4), wmonr(5))

            ' TTi2 is read as month (0-11) by station slot (0-5), with slots in the same order as
            ' the ids passed to readsta_tt.
            imon = 0

            Do

                m = 0

                ' n2 sums the weights of stations that have a reading this month, and it is the
                ' divisor at the end.
                n2 = 0

                For jj = 0 To u - 1

                    TaStat(jj) = -999

                    vstat(jj) = GetLage(Lokaldb(jj), altista(jj))

                    If TTi2(imon, jj) > -100 Then

                        TaStat(jj) = TTi2(imon, jj)

                    Else

                        TaStat(jj) = -999

                    End If

                    ' The weight is ((1-s)/s)^2 with s = Abstand/radius. Example: radius 500 and
                    ' distance 100 give s = 0.2 and weight 0.64/0.04 = 16. Distance 250 gives s =
                    ' 0.5 and weight 1, so near stations dominate.
                    radiusShare = Abstand(jj) / radius

                    ' A share of 0 would divide by zero. Stations with no reading (-999) add no
                    ' weight.
                    If TaStat(jj) > -100 And radiusShare > 0 Then

                        n2 = n2 + ((1 - radiusShare) ^ 2) / (radiusShare ^ 2)

                    End If

                Next jj

                If u > 0 Then

                    buf3 = 0

                    j = 0

                    For ii = 0 To u - 1

                        radiusShare = Abstand(ii) / radius

                        ' Each station's class correction is chosen just before use, so stations
                        ' of the same class overwrite a shared cell safely within one iteration.
                        If vstat(ii) > 0 Then

                            If la(ii) >= 0 Then

                                TT_B_Mat(imon, vstat(ii)) = TT_B_Na(imon, vstat(ii))

                            Else

                                ' Southern-hemisphere stations read the row six months on.
                                ' Example: July (imon 6) uses row 0.
                                m2 = ((imon + 6) Mod 12)

                                TT_B_Mat(imon, vstat(ii)) = TT_B_Na(m2, vstat(ii))

                            End If

                            ' Class 4 stations strictly between -10 and 10 degrees latitude get no
                            ' correction. The site test below includes the bounds.
                            If vstat(ii) = 4 And (la(ii) < 10 And la(ii) > -10) Then

                                TT_B_Mat(imon, vstat(ii)) = 0

                            End If

                        End If

                        If TaStat(ii) > -100 And radiusShare > 0 Then

                            ' Each reading has its station's class correction removed and gains
                            ' 0.001 per altitude unit the station lies above the site. Example:
                            ' 500 units higher adds 0.5.
                            buf3 = buf3 + (TaStat(ii) - TT_B_Mat(imon, vstat(ii)) _
                                  + ((altista(ii) - altitude) * 0.001)) * (((1 - radiusShare) ^ 2) / (radiusShare ^ 2))

                        End If

                    Next ii

                    ' The site's own class correction uses the same hemisphere shift and tropical
                    ' rule as the stations, and it is added back to the weighted mean.
                    If KaTi > 0 Then

                        If latitude >= 0 Then

                            TT_B_Mat(imon, KaTi) = TT_B_Na(imon, KaTi)

                        Else

                            m2 = ((imon + 6) Mod 12)

                            TT_B_Mat(imon, KaTi) = TT_B_Na(m2, KaTi)

                        End If

                        If KaTi = 4 And (latitude <= 10 And latitude >= -10) Then

                            TT_B_Mat(imon, KaTi) = 0

                        End If

                    End If

                    If Abstand(0) < 1 And TaStat(0) > -80 Then

                        crfloat = TaStat(0)

                    ElseIf n2 > 0 Then

                        ' Example: weights 16 and 1 with corrected values 10 and 13 give 173/17 =
                        ' 10.18. Adding a site class 6 correction for January (3.4) gives 13.58,
                        ' stored as 13.6.
                        crfloat = buf3 / n2 + TT_B_Mat(imon, KaTi)

                    Else

                        crfloat = -999

                    End If

                    ' Rounded to one decimal, so -999 stays -999 and can be found by the exact
                    ' search below.
                    tti(imon) = System.Math.Round(CDbl(crfloat), 1)

                    ndd = u

                    tti(12) = tti(12) + tti(imon)

                Else

                    tti(imon) = -999

                    tti(12) = tti(12) + tti(imon)

                    NotPossFlag = -1

                End If

                imon = imon + 1

            Loop While imon <= 11

            ' The annual value is -999 if any month is missing. The Exit Sub returns before the
            ' code after the Try, which only the single-station path reaches.
            tti(12) = tti(12) / 12
            If Array.IndexOf(tti, -999.0F, 0, 12) >= 0 Then tti(12) = -999

            Exit Sub

6:
            ' Single-station path: only slot 0 is filled. readsta_tt is called with count 1 on
            ' every pass, and months at or below -100 become -999.
            imon = 0

            Do

                readsta_tt(1, wmonr(0), wmonr(1), wmonr(2), wmonr(3), wmonr(4), wmonr(5))

                If TTi2(imon, 0) > -100 Then

                    crfloat = TTi2(imon, 0)

                Else

                    crfloat = -999

                End If

                tti(imon) = System.Math.Round(CDbl(crfloat), 1)

                tti(12) = tti(12) + tti(imon)

                imon = imon + 1

            Loop While imon <= 11

            ' A -999 month is averaged in here and handled after the Try.
            tti(12) = tti(12) / 12

        Catch xcp As Exception


            ' Every slot, including the annual one, is set to -999 before rethrowing, and the
            ' caller gets an Exception that carries only the original message.
            imon = 0

            Do

                tti(imon) = -999

                imon = imon + 1

            Loop While imon <= 12

            Throw New Exception(xcp.Message)

        End Try

        ' 99 marks a station-based result, and 0 marks a fallback to the zonal mean.
        NStatTaFlag = 99

        ' The Or is bitwise on the -1/0 values. The zonal mean replaces everything only when the
        ' annual mean is exactly -999, for example when all twelve months give -11988/12.
        If NotPossFlag Or tti(12) = -999 Then

            ZonalMean_TT()

            NStatTaFlag = 0

            Exit Sub

        End If

        ' A month missing at the station leaves no annual mean, but its other months stay.
        If Array.IndexOf(tti, -999.0F, 0, 12) >= 0 Then tti(12) = -999

        Exit Sub

7:
        ' Reached when no ring up to 3000 gave a usable station. All thirteen values become -999
        ' before handing over to ZonalMean_TT.
        imon = 0

        Do

            tti(imon) = -999

            imon = imon + 1

        Loop While imon <= 12

        ZonalMean_TT()

        NStatTaFlag = 0

    End Sub

End Module
