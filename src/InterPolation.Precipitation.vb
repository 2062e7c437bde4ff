' Computes twelve monthly precipitation values and their annual total for the current site. It
' interpolates them by inverse-distance weighting of station rows read from an OLE DB database.
' The search widens a lat/lon preselection box over the radii 200, 300, 500, 1000, 2000 and 3000
' until it finds enough rows, then keeps the rows whose latitude- and altitude-adjusted distance
' lies inside the current radius. When more than six stations qualify, the six nearest feed a
' monthly weighted mean; a station within 1 distance unit of the site is copied directly instead.
' When no station turns up at the wide radii and Period_Adaption is 1, the search restarts on the
' other precipitation table and the flag is set back to 1 afterwards.
Imports System.Math
Imports System.Data.OleDb

Partial Module InterPolation
    ''' <summary>
    ''' Fills globaldefinitions.rri(0..11) with interpolated monthly precipitation for the current
    ''' site and rri(12) with their sum, or -999 when a month is missing. It also sets NStatRRFlag
    ''' to the number of stations used (at most 6), to 99 when one station sits at the site, or to 0
    ''' when the zonal mean is used.
    ''' </summary>
    Public Sub RRInterPolGeo()


        '//     PROGRAM NAME : RRINTERPOLGEO.FOR
        '//     VERSION      : 1.0
        '//     DATE         : 23.10.2002
        '//     CHANGES      :
        '//     Revised to get 12 monthly averages per year instead of days
        '//     In addition, rri(12) = sum of the monthly values
        '//     Interpolation uses data from nearby precipitation recording stations
        '//         Tasks :
        '//                 Find up to 6 nearest stations
        '//                 Compute interpolated precipitation data based on inverse distance weighting
        Dim distance As Single
        ' Set only when Period_Adaption was switched from 1 to 0 for a restart, so that every exit
        ' path can set it back to 1.
        Dim NewAdaptionFlag As Boolean
        Dim pvalint As Single
        Dim nsort As Int16
        '//     Auxiliary variables
        Dim clon, clonr, clat, clatr As Single
        '//     Index
        Dim m As Int16
        Dim lonHalfWidth, axdist, bval, statweight, latFactor As Single
        Dim recs As DataRow()
        Dim boxRows As DataRow()
        '//         Longitude range
        Dim lond, lono As Int16
        Dim xlon As Single
        Dim m2 As Int16
        Dim q As Int16
        '//         Latitude range
        Dim latd, lato As Int16
        Dim xlat As Single
        Dim dbstat As String
        '//     Index for monthly averages
        Dim iav As Int16
        Dim ny As Int16
        Dim rmin1 As Single
        Dim nval As Int16
        Dim zaehler As Single
        Dim searchRadius As Single
        Dim lout As Integer
        Dim slon, slonr, slat, slatr As Single
        ' Candidate arrays with 121 slots filled in the order stations are found; a 122nd
        ' candidate raises an index exception, which the Catch handles.
        Dim altsort(120) As Int16
        Dim wmoarr(120) As String
        Dim latarr(120) As Single
        Dim altarr(120) As Int16
        Dim distarr(120) As Single
        Dim lonarr(120) As Single
        Dim wmolist(120) As String
        ' The *sort arrays and wmolist hold the stations actually used for weighting, at most six.
        Dim distsort(6) As Single
        Dim alatsort(6) As Single
        Dim alonsort(6) As Single
        Dim winkel As Single
        ' Six slots, matching the cap of six stations applied at label 44.
        Dim pvaleval(5) As Single
        Dim dbfn As String = globaldefinitions.datadir & "dat2005pwv.mdb"
        Dim dbconf As String = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & dbfn & ";Jet OLEDB:Database Password=DB_PASSWORD;"
        Dim dbsel As Object
        Dim k As Int16
        Dim nnsort() As Single
        Dim wmolistal() As String
        Dim rstr As String
        Dim sortstr As String

        ' Any exception in this block, from opening the database to a failed cast of a row value,
        ' goes to the Catch, which fills rri with -999.
        Try
            '//         Distance radius limitations for precipitation interpolation (effective radius < searchRadius)
            NewAdaptionFlag = False
10:
            ' Label 10 is the restart point, so a restart reopens the connection, reloads the
            ' tables and begins again at radius 200.
            Dim conn As New OleDbConnection(dbconf)
            conn.Open()
            '//             Open data Base for precipitation
            If globaldefinitions.Period_Adaption = 1 Then
                dbstat = "SELECT * FROM precipitation_9605"
            Else
                dbstat = "SELECT * FROM precipitation_6190"
            End If

            Dim adp As New OleDbDataAdapter(dbstat, conn)
            ' Declared As Object, so dts.Select below is late-bound; the DataTable holds every row
            ' of the chosen table, and both the box search and the monthly lookups filter it in
            ' memory.
            Dim dts As Object = New DataTable("data")
            adp.Fill(dts)
            '//             Open data base with coordinates of stations
            dbstat = "SELECT * FROM mn60_stations"
            Dim adpstat As New OleDbDataAdapter(dbstat, conn)
            Dim dtsst As Object = New DataTable("stations")
            adpstat.Fill(dtsst)
            '//             Close data base
            conn.Close()
            ' Resets the annual sum before the monthly loop adds to it, including after a restart
            ' through label 10.
            globaldefinitions.rri(12) = 0
            searchRadius = 200
            ' Each stage pairs a radius in searchRadius with a lat/lon box around the site; the box
            ' only preselects rows, and the distance test below decides.
            lato = CShort(Round(globaldefinitions.latitude - 2, 0))
            latd = CShort(Round(globaldefinitions.latitude + 2, 0))
            ' The longitude half-width grows as cos(latitude) shrinks, so the box spans similar
            ' ground east-west: at 60° latitude, 2 / 0.5 = 4 degrees; at 45°, 2 / 0.707 = 2.83
            ' rounds to 3; near the poles it is capped at 179.
            If Cos(globaldefinitions.latrad) > 0.01 Then
                lonHalfWidth = CSng(Round(2 / Cos(globaldefinitions.latrad), 0))
                If lonHalfWidth > 179 Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If
            lono = CShort(Round(globaldefinitions.longitude - lonHalfWidth, 0))
            lond = CShort(Round(globaldefinitions.longitude + lonHalfWidth, 0))
            ' Edges past ±180 are wrapped, e.g. 178 + 4 = 182 becomes -178 and -178 - 4 = -182
            ' becomes 178.
            If lond > 180 Then
                lond = lond - 360
            End If
            If lono < -180 Then
                lono = lono + 360
            End If
            ' lono can exceed lond only after one edge has wrapped, so the box then crosses the
            ' ±180 meridian and the test becomes an OR, e.g. lon > 174 or lon < -178.
            If lono > lond Then
                dbsel = "lat > " & lato & " and lat < " & latd & " and (lon > " & lono & " or lon < " & lond & ")"
            Else
                dbsel = "lat > " & lato & " and lat < " & latd & " and lon > " & lono & " and lon < " & lond
            End If
            rstr = dbsel
            sortstr = "wmonr DESC"
            ' The wmonr sort only fixes the row order; distance ordering happens later at label
            ' 44.
            boxRows = dts.Select(rstr, sortstr, DataViewRowState.CurrentRows)
            ' With 0 or 1 rows in the 200 box, the 300 stage is skipped and control falls through
            ' to the 500 stage; with more than 10 rows, the distance pass runs at radius 200.
            If boxRows.Length > 1 Then
                If boxRows.Length > 10 Then
                    GoTo 40
                End If
                searchRadius = 300
                lato = CShort(Round(globaldefinitions.latitude - 3, 0))
                latd = CShort(Round(globaldefinitions.latitude + 3, 0))
                If Cos(globaldefinitions.latrad) > 0.01 Then
                    lonHalfWidth = CSng(Round(3 / Cos(globaldefinitions.latrad), 0))
                    If lonHalfWidth > 179 Then
                        lonHalfWidth = 179
                    End If
                Else
                    lonHalfWidth = 179
                End If
                lono = CShort(Round(globaldefinitions.longitude - lonHalfWidth, 0))
                lond = CShort(Round(globaldefinitions.longitude + lonHalfWidth, 0))
                If lond > 180 Then
                    lond = lond - 360
                End If
                If lono < -180 Then
                    lono = lono + 360
                End If
                If lono > lond Then
                    dbsel = "lat > " & lato & " and lat < " & latd & " and (lon > " & lono & " or lon < " & lond & ")"
                Else
                    dbsel = "lat > " & lato & " and lat < " & latd & " and lon > " & lono & " and lon < " & lond
                End If
                rstr = dbsel
                sortstr = "wmonr DESC"
                boxRows = dts.Select(rstr, sortstr, DataViewRowState.CurrentRows)
                ' With 10 or fewer rows, control falls through to the 500 stage at label 24.
                If boxRows.Length > 10 Then
                    GoTo 40
                End If
            End If
24:         searchRadius = 500
            lato = CShort(Round(globaldefinitions.latitude - 5, 0))
            latd = CShort(Round(globaldefinitions.latitude + 5, 0))
            If Cos(globaldefinitions.latrad) > 0.01 Then
                lonHalfWidth = CSng(Round(5 / Cos(globaldefinitions.latrad), 0))
                If lonHalfWidth > 179 Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If
            lono = CShort(Round(globaldefinitions.longitude - lonHalfWidth, 0))
            lond = CShort(Round(globaldefinitions.longitude + lonHalfWidth, 0))
            If lond > 180 Then
                lond = lond - 360
            End If
            If lono < -180 Then
                lono = lono + 360
            End If
            If lono > lond Then
                dbsel = "lat > " & lato & " and lat < " & latd & " and (lon > " & lono & " or lon < " & lond & ")"
            Else
                dbsel = "lat > " & lato & " and lat < " & latd & " and lon > " & lono & " and lon < " & lond
            End If
            rstr = dbsel
            sortstr = "wmonr DESC"
            boxRows = dts.Select(rstr, sortstr, DataViewRowState.CurrentRows)
            ' Every stage from 500 on follows the same rule: more than 10 rows in the box goes to
            ' the distance pass, otherwise the next wider stage runs.
            If boxRows.Length > 10 Then
                GoTo 40
            End If
25:         searchRadius = 1000
            lato = CShort(Round(globaldefinitions.latitude - 10, 0))
            latd = CShort(Round(globaldefinitions.latitude + 10, 0))
            If Cos(globaldefinitions.latrad) > 0.01 Then
                lonHalfWidth = CSng(Round(10 / Cos(globaldefinitions.latrad), 0))
                If lonHalfWidth > 179 Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If
            lono = CShort(Round(globaldefinitions.longitude - lonHalfWidth, 0))
            lond = CShort(Round(globaldefinitions.longitude + lonHalfWidth, 0))
            If lond > 180 Then
                lond = lond - 360
            End If
            If lono < -180 Then
                lono = lono + 360
            End If
            If lono > lond Then
                dbsel = "lat > " & lato & " and lat < " & latd & " and (lon > " & lono & " or lon < " & lond & ")"
            Else
                dbsel = "lat > " & lato & " and lat < " & latd & " and lon > " & lono & " and lon < " & lond
            End If
            rstr = dbsel
            sortstr = "wmonr DESC"
            boxRows = dts.Select(rstr, sortstr, DataViewRowState.CurrentRows)

            If boxRows.Length > 10 Then
                GoTo 40
            End If
26:         searchRadius = 2000
            lato = CShort(Round(globaldefinitions.latitude - 20, 0))
            latd = CShort(Round(globaldefinitions.latitude + 20, 0))
            If Cos(globaldefinitions.latrad) > 0.01 Then
                lonHalfWidth = CSng(Round(20 / Cos(globaldefinitions.latrad), 0))
                If lonHalfWidth > 179 Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If
            lono = CShort(Round(globaldefinitions.longitude - lonHalfWidth, 0))
            lond = CShort(Round(globaldefinitions.longitude + lonHalfWidth, 0))
            If lond > 180 Then
                lond = lond - 360
            End If
            If lono < -180 Then
                lono = lono + 360
            End If
            If lono > lond Then
                dbsel = "lat > " & lato & " and lat < " & latd & " and (lon > " & lono & " or lon < " & lond & ")"
            Else
                dbsel = "lat > " & lato & " and lat < " & latd & " and lon > " & lono & " and lon < " & lond
            End If
            rstr = dbsel
            sortstr = "wmonr DESC"
            boxRows = dts.Select(rstr, sortstr, DataViewRowState.CurrentRows)
            If boxRows.Length > 10 Then
                GoTo 40
            End If
27:         searchRadius = 3000
            lato = CShort(Round(globaldefinitions.latitude - 30, 0))
            latd = CShort(Round(globaldefinitions.latitude + 30, 0))
            If Cos(globaldefinitions.latrad) > 0.01 Then
                lonHalfWidth = CSng(Round(30 / Cos(globaldefinitions.latrad), 0))
                If lonHalfWidth > 179 Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If
            lono = CShort(Round(globaldefinitions.longitude - lonHalfWidth, 0))
            lond = CShort(Round(globaldefinitions.longitude + lonHalfWidth, 0))
            If lond > 180 Then
                lond = lond - 360
            End If
            If lono < -180 Then
                lono = lono + 360
            End If
            If lono > lond Then
                dbsel = "lat > " & lato & " and lat < " & latd & " and (lon > " & lono & " or lon < " & lond & ")"
            Else
                dbsel = "lat > " & lato & " and lat < " & latd & " and lon > " & lono & " and lon < " & lond
            End If
            rstr = dbsel
            sortstr = "wmonr DESC"
            ' The 3000 stage goes to the distance pass whatever the row count; the Select Case
            ' below then decides whether any fallback is needed.
            boxRows = dts.Select(rstr, sortstr, DataViewRowState.CurrentRows)

40:         ny = 0
            ' Measures every preselected station and keeps those closer than searchRadius whose rr3
            ' value is not the -999 missing marker.
            If boxRows.Length > 0 Then
                ' lout walks from 0 up to Length - 1.
                lout = -1
                Do While lout <> (boxRows.Length - 1)
                    lout = lout + 1
                    ' A row with a null in column 4 keeps pvalint at -999, so neither test below
                    ' takes it.
                    pvalint = -999
                    If Not IsDBNull(boxRows(lout).Item(4)) Then
                        ' DGTORD converts the stored degrees to radians so they match
                        ' globaldefinitions.latrad and lonrad.
                        xlat = DGTORD * CSng(boxRows(lout).Item("lat"))
                        xlon = DGTORD * CSng(boxRows(lout).Item("lon"))
                        slon = CSng(Sin(xlon))
                        clon = CSng(Cos(xlon))
                        slonr = CSng(Sin(globaldefinitions.lonrad))
                        clonr = CSng(Cos(globaldefinitions.lonrad))
                        slat = CSng(Sin(xlat))
                        clat = CSng(Cos(xlat))
                        slatr = CSng(Sin(globaldefinitions.latrad))
                        clatr = CSng(Cos(globaldefinitions.latrad))
                        ' The chord length between the two points as unit vectors on a sphere; the
                        ' next line turns it into the central angle in radians.
                        axdist = CSng(Sqrt((clat * slon - clatr * slonr) ^ 2 + (clat * clon - clatr * clonr) ^ 2 + (slat - slatr) ^ 2))
                        winkel = CSng(2 * Asin(axdist / 2))
                        If winkel < 0 Then
                            winkel = -winkel
                        End If
                        If winkel > PI / 2 Then
                            winkel = winkel - PI / 2
                        End If
                        ' Stretches distances across latitude, more strongly toward the north.
                        ' Example: site at 50°, station at 51°: 1 + 0.3 × 1 × (1 + (0.777 + 0.766)
                        ' / 2) = 1.53.
                        latFactor = 1 + 0.3 * Abs(globaldefinitions.latrad - xlat) * RDTODG * (1 + (slat + slatr) / 2)
                        ' Combines the arc length on a 6378 km sphere with 0.2 times the altitude
                        ' difference. Example: 1° of latitude gives 111.3, and with the factor
                        ' above and equal altitudes, about 170.
                        distance = CSng(latFactor * Sqrt((winkel * 6378) ^ 2 + (0.2 * (boxRows(lout).Item("alt") - globaldefinitions.altitude)) ^ 2))
                        If distance < searchRadius Then
                            pvalint = CSng(boxRows(lout).Item("rr3"))
                        End If
                    End If
                    ' A station within 1 unit with a valid value takes precedence: control jumps
                    ' to label 56 at once and ignores any stations already collected.
                    If distance <= 1 And pvalint > -990 Then
                        wmolist(0) = boxRows(lout).Item("wmonr")
                        distsort(0) = distance
                        alatsort(0) = boxRows(lout).Item("lat")
                        altsort(0) = boxRows(lout).Item("alt")
                        alonsort(0) = boxRows(lout).Item("lon")
                        ny = 1
                        GoTo 56
                    End If
                    ' Qualifying stations are appended in the order found, so index ny - 1 is the
                    ' newest.
                    If distance < searchRadius And pvalint > -990 Then
                        ny = ny + 1
                        wmoarr(ny - 1) = boxRows(lout).Item("wmonr")
                        distarr(ny - 1) = distance
                        latarr(ny - 1) = boxRows(lout).Item("lat")
                        altarr(ny - 1) = boxRows(lout).Item("alt")
                        lonarr(ny - 1) = boxRows(lout).Item("lon")
                    End If
                Loop
            End If
            ' Three or more stations go to weighting at whatever radius has been reached.
            If ny >= 3 Then GoTo 44
            ' Stages 200 and 300 always widen to 500 when fewer than three stations were found,
            ' and 500 widens to 1000. From 1000 on, one or two stations are accepted, and only
            ' zero stations triggers a restart on the other table or the next radius.
            Select Case searchRadius
                Case 200 To 300
                    GoTo 24
                Case 500
                    GoTo 25
                Case 1000
                    If ny = 0 Then
                        '//             Check if new adaption has already been done
                        If globaldefinitions.Period_Adaption = 1 Then
                            globaldefinitions.Period_Adaption = 0
                            NewAdaptionFlag = True
                            GoTo 10
                        Else
                            GoTo 26
                        End If
                    Else
                        GoTo 44
                    End If
                Case 2000
                    If ny = 0 Then
                        If globaldefinitions.Period_Adaption = 1 Then
                            globaldefinitions.Period_Adaption = 0
                            NewAdaptionFlag = True
                            GoTo 10
                        Else
                            GoTo 27
                        End If
                    Else
                        GoTo 44
                    End If
                Case 3000
                    If ny = 0 Then
                        If globaldefinitions.Period_Adaption = 1 Then
                            globaldefinitions.Period_Adaption = 0
                            NewAdaptionFlag = True
                            ' At 3000 with no station left to find and no restart possible,
                            ' control goes to label 49, outside the Try.
                            GoTo 10
                        Else
                            GoTo 49
                        End If
                    Else
                        GoTo 44
                    End If
                Case Else
                    GoTo 44
            End Select
44:         If ny > 5 Then
                ' With more than five stations, copies of the distances and station numbers are
                ' sorted together by distance; with five or fewer, they stay in found order.
                ReDim nnsort(ny - 1)
                ReDim wmolistal(ny - 1)
                Array.Copy(distarr, nnsort, ny)
                Array.Copy(wmoarr, wmolistal, ny)
                ' Array.Sort with keys and items reorders wmolistal alongside nnsort, so both stay
                ' paired nearest first.
                Array.Sort(nnsort, wmolistal)
                For m2 = 0 To ny - 1
                    ' Looks up each station's altitude by station number; if a number occurs
                    ' twice, IndexOf returns its first slot.
                    k = CShort(Array.IndexOf(wmoarr, wmolistal(m2)))
                    altsort(m2) = altarr(k)
                Next
                ' Keeps only the six nearest after sorting.
                If ny > 6 Then
                    ny = 6
                End If
                Array.Copy(nnsort, distsort, ny)
                Array.Copy(wmolistal, wmolist, ny)
            ElseIf ny > 0 Then
                ' One to five stations are used as found, without sorting.
                Array.Copy(distarr, distsort, ny)
                Array.Copy(wmoarr, wmolist, ny)
                Array.Copy(altarr, altsort, ny)
            End If
            '//             Calculate interpolation values
            '//             The following calculations have to be done for all months individually
            iav = 0
            ' One pass per month; iav 0..11 reads columns rr1..rr12.
            Do
                m = 0
                statweight = 0
                For q = 0 To ny - 1
                    pvaleval(q) = -999
                    ' Rereads each station's row in the full table by its number and takes the
                    ' first match; a station with no row contributes -999.
                    rstr = "wmonr = " & wmolist(q)
                    sortstr = "wmonr DESC"
                    recs = dts.Select(rstr, sortstr, DataViewRowState.CurrentRows)
                    If recs.Length > 0 Then
                        pvaleval(q) = CSng(recs(0).Item("rr" & CStr(iav + 1)))
                    Else
                        pvaleval(q) = -999
                    End If
                    '//                     Statistical weight
                    bval = distsort(q) / searchRadius
                    '//                     Compute sum of valid statistical weights for nearby precipitation stations
                    If pvaleval(q) > -100 And bval > 0 Then
                        ' The weight ((1 - b) / b)^2, with b = distance / searchRadius, falls to 0
                        ' at the radius. Example at radius 500: d = 100 gives b = 0.2 and weight
                        ' 16; d = 250 gives weight 1. Values above -100 count, so -999 markers are
                        ' left out.
                        statweight = statweight + (1 - bval) ^ 2 / bval ^ 2
                    End If
                Next
                rmin1 = 10000
                For m2 = 0 To ny - 1
                    If distsort(m2) > 0 And distsort(m2) < rmin1 Then
                        rmin1 = distsort(m2)
                    End If
                Next
                zaehler = 0
                nsort = 0
                For m2 = 0 To ny - 1
                    bval = distsort(m2) / searchRadius
                    If pvaleval(m2) > -100 And bval > 0 Then
                        ' Weighted numerator. Example continued: values 60 and 90 give (16 × 60 +
                        ' 1 × 90) / 17 = 61.76.
                        zaehler = zaehler + pvaleval(m2) * ((1 - bval) ^ 2 / bval ^ 2)
                    End If
                Next

                '//                 Compute interpolated value
                If distsort(0) < 1 And pvaleval(0) > -80 Then
                    pvalint = pvaleval(0)
                ElseIf statweight > 0 Then
                    ' statweight stays 0 when every station has a missing value for the month, so
                    ' the month becomes -999.
                    pvalint = zaehler / statweight
                Else
                    pvalint = -999
                End If
                ' rri holds Int16, so CShort rounds the one-decimal value to a whole number: 61.76
                ' becomes 61.8, then 62.
                globaldefinitions.rri(iav) = CShort(Round(pvalint, 1))
                nval = ny
                ' Missing months add -999 to the sum here; the check after the loop then replaces
                ' the total.
                globaldefinitions.rri(12) = globaldefinitions.rri(12) + globaldefinitions.rri(iav)
                iav = iav + 1
            Loop Until iav > 11
            ' Searches only rri(0..11) for -999; one missing month marks the annual total missing.
            If Array.IndexOf(globaldefinitions.rri, -999S, 0, 12) >= 0 Then globaldefinitions.rri(12) = -999
            ' Restores Period_Adaption before this early exit, which skips the restore after End
            ' Try.
            If NewAdaptionFlag = True Then
                globaldefinitions.Period_Adaption = 1
            End If
            ' The number of stations used, from 1 to 6 (0 if no station qualified).
            globaldefinitions.NStatRRFlag = ny
            Exit Sub
56:         iav = 0
            ' Single-station path: copies that station's twelve monthly values without weighting.
            Do
                rstr = "wmonr = " & wmolist(0)
                sortstr = "wmonr DESC"
                recs = dts.Select(rstr, sortstr, DataViewRowState.CurrentRows)
                If recs.Length > 0 Then
                    pvalint = CSng(recs(0).Item("rr" & CStr(iav + 1)))
                Else
                    pvalint = -999
                End If
                globaldefinitions.rri(iav) = CShort(Round(pvalint, 1))
                globaldefinitions.rri(12) = globaldefinitions.rri(12) + globaldefinitions.rri(iav)
                iav = iav + 1
            Loop Until iav > 11
            If Array.IndexOf(globaldefinitions.rri, -999S, 0, 12) >= 0 Then globaldefinitions.rri(12) = -999
            ' 99 marks a station at the site.
            globaldefinitions.NStatRRFlag = 99
        Catch RRerror As Exception
            '//         Some errors here: precipitation missing
            iav = 0
            Do
                ' Fills all 13 entries with -999, the annual total included, before the zonal-mean
                ' fallback.
                globaldefinitions.rri(iav) = -999
                iav = iav + 1
            Loop Until iav > 12
            globaldefinitions.NStatRRFlag = 0
            zonalmean_rr()
        End Try

        ' Reached after the single-station path or the Catch ends the Try block, so the
        ' Period_Adaption restore happens here for those paths.
        If NewAdaptionFlag = True Then
            globaldefinitions.Period_Adaption = 1
        End If
        Exit Sub
49:     iav = 0
        Do
            ' Reached only from the 3000 stage with no station and no restart left; it sets the
            ' same -999 values as the Catch.
            globaldefinitions.rri(iav) = -999
            iav = iav + 1
        Loop Until iav > 12
        globaldefinitions.NStatRRFlag = 0
        zonalmean_rr()
        If NewAdaptionFlag = True Then
            globaldefinitions.Period_Adaption = 1
        End If
    End Sub
End Module
