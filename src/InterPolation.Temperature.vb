' Estimates twelve monthly mean temperatures and their annual mean for the current target point
' (latitude, longitude, altitude) from nearby climate stations, writing them to tti(0) through
' tti(11) and tti(12). It loads a station temperature table chosen by Period_Adaption and a
' station description table. It then widens a latitude/longitude box step by step, with search
' radii from 200 up to 3000, until enough stations fall within the radius by a distance that mixes
' great-circle range, height difference and latitude gap. Up to six nearest stations are combined
' per month with weights (1 - d/R)^2 / (d/R)^2, after each station's class offset from T2mPred is
' removed and a height correction applied; the target's own class offset is then added back. A
' station at the point itself is copied directly, and when nothing is found even at the largest
' radius, or the annual value stays missing, ZonalMean_TT is called instead.
Imports System.Math
Imports System.Data.OleDb

Partial Module InterPolation

    Public Sub TaInterPolGeo()

        Dim SortArray(120) As Short
        Dim x(120) As Single
        ' The intpolstat arrays hold the id, distance, altitude, latitude and longitude of each
        ' accepted station in row order; 121 slots match the nrStationsHU < 121 limit in the
        ' collecting loop.
        Dim intpolstat(120) As String
        Dim intpolstat_alt(120) As Short
        Dim intpolstat_wt(120) As Single
        Dim intpolstat_lat(120) As Single
        Dim intpolstat_lon(120) As Single
        Dim StatUseArray(120) As Short
        Dim SortArrayStat() As String
        Dim sortarray2() As Single

        ' NearestStation, XSmall, alt, XSmallLat and StatUseArray hold the final station set of at
        ' most six, ordered by distance when six or more stations were found and in row order
        ' otherwise.
        Dim NearestStation(120) As String
        Dim XSmall(6) As Single
        Dim alt(120) As Short
        Dim XSmallLat(120) As Single
        Dim StatUse(120) As Short
        Dim NearestStationLon(6) As Single

        Dim SlocalArr(6) As Single

        Dim index As Short

        Dim i, j, k, l As Single
        Dim y, w, u, v As Single
        Dim chord, centralAngle As Single
        Dim dist_temp, latFactor As Single

        Dim SmallDistance As Single
        Dim SearchRadius As Single

        Dim NrStatFound As Integer

        ' Class index per chosen station from GetLage, used as the second index into T2mPred and
        ' NotPossTa, so it has to stay within 0 to 10.
        Dim DKLR(6) As Short

        Dim taValue, SumOfTerms As Single

        Dim wmonrtest As Short

        Dim connectionString, connectionString2 As String

        Dim SumWeightNear, SDHNear As Single
        Dim ExchangeStation As Short

        Dim kk, ii As Short
        Dim nrStationsHU As Short
        Dim NrStatTa As Short
        Dim iShiftedMonth As Short

        ' Month-by-class offsets actually applied; being local and not Static, it starts at zero
        ' on every call, so any class never written keeps offset 0.
        Dim NotPossTa(11, 10) As Single
        Dim changed As Boolean
        Dim statLatRad, statLonRad, distRatio As Single
        Dim TaSmallest(5) As Single
        Dim Sortarraytemp() As Single

        Dim localAvgArr(120) As Single
        Dim lonHalfWidth As Single


        connectionString2 = datadir & "dat2005pwv.mdb"

        ' Both tables are read into memory through this Jet OLE DB connection and the connection
        ' is closed before any searching starts.
        connectionString = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & connectionString2 & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;"

        Dim mydataadaptertable As OleDb.OleDbDataAdapter
        Dim mydataadapterstations As OleDb.OleDbDataAdapter

        ' A 12-month by 11-class table of temperature offsets, rows by month index 0 to 11 and
        ' columns by the class returned from GetLage; it is Static but refilled on every call, and
        ' column 0 is all zero so class 0 adds no offset.
        Static T2mPred(11, 10) As Single

        T2mPred(0, 0) = 0.0#
        T2mPred(1, 0) = 0.0#
        T2mPred(2, 0) = 0.0#
        T2mPred(3, 0) = 0.0#
        T2mPred(4, 0) = 0.0#
        T2mPred(5, 0) = 0.0#
        T2mPred(6, 0) = 0.0#
        T2mPred(7, 0) = 0.0#
        T2mPred(8, 0) = 0.0#
        T2mPred(9, 0) = 0.0#
        T2mPred(10, 0) = 0.0#
        T2mPred(11, 0) = 0.0#

        T2mPred(0, 1) = 1.8
        T2mPred(1, 1) = 1.5
        T2mPred(2, 1) = 1.2
        T2mPred(3, 1) = 1.0
        T2mPred(4, 1) = 0.8
        T2mPred(5, 1) = 0.6
        T2mPred(6, 1) = 0.8
        T2mPred(7, 1) = 0.8
        T2mPred(8, 1) = 1.1
        T2mPred(9, 1) = 1.4
        T2mPred(10, 1) = 1.7
        T2mPred(11, 1) = 1.7

        T2mPred(0, 2) = 0.3
        T2mPred(1, 2) = 0.3
        T2mPred(2, 2) = 0.2
        T2mPred(3, 2) = 0.2
        T2mPred(4, 2) = 0.2
        T2mPred(5, 2) = 0.2
        T2mPred(6, 2) = 0.1
        T2mPred(7, 2) = 0.1
        T2mPred(8, 2) = 0.1
        T2mPred(9, 2) = 0.2
        T2mPred(10, 2) = 0.2
        T2mPred(11, 2) = 0.2

        T2mPred(0, 3) = -1.6
        T2mPred(1, 3) = -0.7
        T2mPred(2, 3) = -0.5
        T2mPred(3, 3) = -0.4
        T2mPred(4, 3) = -0.4
        T2mPred(5, 3) = -0.3
        T2mPred(6, 3) = -0.3
        T2mPred(7, 3) = -0.2
        T2mPred(8, 3) = -0.2
        T2mPred(9, 3) = -0.4
        T2mPred(10, 3) = -0.7
        T2mPred(11, 3) = -1.2

        T2mPred(0, 4) = 1.2
        T2mPred(1, 4) = 0.8
        T2mPred(2, 4) = 0.0
        T2mPred(3, 4) = -0.5
        T2mPred(4, 4) = -0.7
        T2mPred(5, 4) = -0.7
        T2mPred(6, 4) = -0.4
        T2mPred(7, 4) = -0.1
        T2mPred(8, 4) = 0.4
        T2mPred(9, 4) = 0.6
        T2mPred(10, 4) = 0.7
        T2mPred(11, 4) = 1.1

        T2mPred(0, 5) = 1.1
        T2mPred(1, 5) = 1.0
        T2mPred(2, 5) = 0.8
        T2mPred(3, 5) = 0.8
        T2mPred(4, 5) = 0.8
        T2mPred(5, 5) = 0.8
        T2mPred(6, 5) = 0.8
        T2mPred(7, 5) = 0.9
        T2mPred(8, 5) = 0.9
        T2mPred(9, 5) = 0.9
        T2mPred(10, 5) = 1.1
        T2mPred(11, 5) = 1.2

        T2mPred(0, 6) = 3.4
        T2mPred(1, 6) = 2.9
        T2mPred(2, 6) = 1.9
        T2mPred(3, 6) = 1.3
        T2mPred(4, 6) = 1.3
        T2mPred(5, 6) = 1.3
        T2mPred(6, 6) = 1.5
        T2mPred(7, 6) = 1.7
        T2mPred(8, 6) = 1.8
        T2mPred(9, 6) = 2.1
        T2mPred(10, 6) = 2.8
        T2mPred(11, 6) = 3.7

        T2mPred(0, 7) = 1.8
        T2mPred(1, 7) = 1.6
        T2mPred(2, 7) = 1.1
        T2mPred(3, 7) = 1.0
        T2mPred(4, 7) = 1.0
        T2mPred(5, 7) = 0.7
        T2mPred(6, 7) = 0.9
        T2mPred(7, 7) = 1.0
        T2mPred(8, 7) = 1.0
        T2mPred(9, 7) = 1.2
        T2mPred(10, 7) = 1.6
        T2mPred(11, 7) = 2.1

        T2mPred(0, 8) = 0.9
        T2mPred(1, 8) = 0.8
        T2mPred(2, 8) = 0.6
        T2mPred(3, 8) = 0.5
        T2mPred(4, 8) = 0.4
        T2mPred(5, 8) = 0.4
        T2mPred(6, 8) = 0.3
        T2mPred(7, 8) = 0.4
        T2mPred(8, 8) = 0.4
        T2mPred(9, 8) = 0.6
        T2mPred(10, 8) = 0.7
        T2mPred(11, 8) = 0.9

        T2mPred(0, 9) = 1.7
        T2mPred(1, 9) = 0.5
        T2mPred(2, 9) = 1.0
        T2mPred(3, 9) = 0.7
        T2mPred(4, 9) = 0.7
        T2mPred(5, 9) = 0.7
        T2mPred(6, 9) = 0.8
        T2mPred(7, 9) = 0.9
        T2mPred(8, 9) = 0.9
        T2mPred(9, 9) = 1.1
        T2mPred(10, 9) = 1.4
        T2mPred(11, 9) = 1.9

        T2mPred(0, 10) = -3.9
        T2mPred(1, 10) = -2.8
        T2mPred(2, 10) = -1.7
        T2mPred(3, 10) = -0.4
        T2mPred(4, 10) = -0.4
        T2mPred(5, 10) = -0.3
        T2mPred(6, 10) = -0.3
        T2mPred(7, 10) = -0.2
        T2mPred(8, 10) = -0.2
        T2mPred(9, 10) = -1.0
        T2mPred(10, 10) = -2.2
        T2mPred(11, 10) = -3.8

        ' Cleared here and tested after the Try block to decide whether the zonal fallback runs.
        NotPossFlag = 0

        Dim dbConnection As OleDb.OleDbConnection
        Dim querystring As Object
        Dim myDatatable1 As Object
        Dim myDatatableStations As Object

        Dim rowFilter As String
        Dim MSSort As String
        Dim selectSql As String

        Dim myDataViewsvar As DataRow()
        Dim myDataViewsvar1 As DataRow()

        Dim iTimePoint As Short

        Try
            ' Set when the Period_Adaption fallback is taken and stays True for the rest of the
            ' call.
            changed = False

Rep1:
            ' Rep1 is re-entered at most once, when no station is found at radius 1000 or more
            ' with Period_Adaption = 1: the flag is set to 0 and both tables are reloaded,
            ' restarting the search at radius 200.
            dbConnection = New OleDb.OleDbConnection(connectionString)

            dbConnection.Open()


            selectSql = "SELECT * FROM temperature_6190"

            ' Any Period_Adaption other than 0 or 1 keeps temperature_6190.
            If (Period_Adaption = 0) Then
                selectSql = "SELECT * FROM temperature_6190"
            ElseIf (Period_Adaption = 1) Then
                selectSql = "SELECT * FROM temperature_9605"
            End If

            mydataadaptertable = New OleDb.OleDbDataAdapter(selectSql, dbConnection)

            myDatatable1 = New DataTable("data")

            ' The whole table is loaded; every later station search runs DataTable.Select on these
            ' rows, not SQL against the database.
            mydataadaptertable.Fill(myDatatable1)

            'Read the description of quavato-stations

            selectSql = "SELECT * FROM MN60_stations"

            mydataadapterstations = New OleDb.OleDbDataAdapter(selectSql, dbConnection)
            myDatatableStations = New DataTable("stations")
            ' This table is only consulted for the Lokaldb value of a station whose StatUseArray
            ' entry is positive.
            mydataadapterstations.Fill(myDatatableStations)

            dbConnection.Close()


            ' Clears the annual accumulator; it is cleared again when control comes back through
            ' Rep1.
            tti(12) = 0.0

            ' SearchRadius is both the acceptance limit for station distances and the R in the
            ' weight d/R used later. Each widening step pairs a radius with a degree box: 200 with
            ' 2, 300 with 3, 500 with 5, 1000 with 10, 2000 with 20, 3000 with 30.
            SearchRadius = 200



            Dim SouthLat As Short
            Dim NorthLat As Short

            Dim WestLon As Short
            Dim EastLon As Short

            ' Bounds are rounded to whole degrees and compared with strict > and <; for latitude
            ' 47.6 the rows kept have lat strictly between 46 and 50.
            SouthLat = CShort(Round(latitude - 2, 0))
            NorthLat = CShort(Round(latitude + 2, 0))

            ' The longitude half-width grows as 1 / Cos(latrad) so the box covers a similar ground
            ' distance; when Cos(latrad) is 0.5 it is Round(2 / 0.5) = 4 degrees. Near the poles
            ' (cosine at or below 0.01) or when the width passes 179, 179 is used.
            If (Cos(latrad) > 0.01) Then
                lonHalfWidth = Round(2 / Cos(latrad), 0)
                If (lonHalfWidth > 179) Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If

            WestLon = CShort(Round(longitude - lonHalfWidth, 0))
            EastLon = CShort(Round(longitude + lonHalfWidth, 0))

            ' Bounds outside -180 to 180 are wrapped by 360; for longitude 178 and half-width 4,
            ' EastLon 182 becomes -178, so WestLon 174 > EastLon and the OR form below is chosen.
            If (EastLon > 180) Then
                EastLon = CShort(EastLon - 360)
            End If
            If (WestLon < -180) Then
                WestLon = CShort(WestLon + 360)
            End If


            ' When the east bound has wrapped past 180 or the west bound past -180 the box crosses
            ' the date line, so the longitude test becomes an OR of the two sides.
            If (WestLon > EastLon) Then
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and (lon > " & WestLon & " or lon < " & EastLon & ")")
            Else
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and lon > " & WestLon & " and lon < " & EastLon)
            End If

            rowFilter = querystring
            ' Rows come back in descending wmonr order, which is also the order in which stations
            ' are collected.
            MSSort = ("wmonr DESC")

            myDataViewsvar = myDatatable1.Select(rowFilter, MSSort, DataViewRowState.CurrentRows)

            ' With 0 or 1 candidate rows the 300 step is skipped and control goes straight to
            ' FaktorOkay3, the 500 step; more than 10 rows are taken at once, and 2 to 10 rows try
            ' the 300 box first.
            If (myDataViewsvar.Length <= 1) Then GoTo FaktorOkay3
            If (myDataViewsvar.Length > 10) Then GoTo FaktorOK
' ToInt is also reached after collection when radius 200 yields fewer than three stations.
ToInt:      SearchRadius = 300

            SouthLat = CShort(Round(latitude - 3, 0))
            NorthLat = CShort(Round(latitude + 3, 0))

            If (Cos(latrad) > 0.01) Then
                lonHalfWidth = Round(3 / Cos(latrad), 0)
                If (lonHalfWidth > 179) Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If

            WestLon = CShort(Round(longitude - lonHalfWidth, 0))
            EastLon = CShort(Round(longitude + lonHalfWidth, 0))

            If (EastLon > 180) Then
                EastLon = CShort(EastLon - 360)
            End If
            If (WestLon < -180) Then
                WestLon = CShort(WestLon + 360)
            End If

            If (WestLon > EastLon) Then
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and (lon > " & WestLon & " or lon < " & EastLon & ")")
            Else
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and lon > " & WestLon & " and lon < " & EastLon)
            End If

            rowFilter = querystring
            MSSort = ("wmonr DESC")

            myDataViewsvar = myDatatable1.Select(rowFilter, MSSort, DataViewRowState.CurrentRows)

            ' Each step falls through to the next wider box unless it found more than 10 rows.
            If (myDataViewsvar.Length > 10) Then GoTo FaktorOK
' FaktorOkay3 sets radius 500; it is entered from the 0-or-1-row check above and from the retries
' after collection.
FaktorOkay3: SearchRadius = 500

            SouthLat = CShort(Round(latitude - 5, 0))
            NorthLat = CShort(Round(latitude + 5, 0))

            If (Cos(latrad) > 0.01) Then
                lonHalfWidth = Round(5 / Cos(latrad), 0)
                If (lonHalfWidth > 179) Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If

            WestLon = CShort(Round(longitude - lonHalfWidth, 0))
            EastLon = CShort(Round(longitude + lonHalfWidth, 0))

            If (EastLon > 180) Then
                EastLon = CShort(EastLon - 360)
            End If
            If (WestLon < -180) Then
                WestLon = CShort(WestLon + 360)
            End If


            If (WestLon > EastLon) Then
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and (lon > " & WestLon & " or lon < " & EastLon & ")")
            Else
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and lon > " & WestLon & " and lon < " & EastLon)
            End If

            rowFilter = querystring
            MSSort = ("wmonr DESC")

            myDataViewsvar = myDatatable1.Select(rowFilter, MSSort, DataViewRowState.CurrentRows)

            If (myDataViewsvar.Length > 10) Then GoTo FaktorOK
' FaktorOkay5, FaktorOkay10 and FaktorOkay20 continue the same widening and are jump targets for
' the no-station retries below.
FaktorOkay5: SearchRadius = 1000

            SouthLat = CShort(Round(latitude - 10, 0))
            NorthLat = CShort(Round(latitude + 10, 0))

            If (Cos(latrad) > 0.01) Then
                lonHalfWidth = Round(10 / Cos(latrad), 0)
                If (lonHalfWidth > 179) Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If

            WestLon = CShort(Round(longitude - lonHalfWidth, 0))
            EastLon = CShort(Round(longitude + lonHalfWidth, 0))

            If (EastLon > 180) Then
                EastLon = CShort(EastLon - 360)
            End If
            If (WestLon < -180) Then
                WestLon = CShort(WestLon + 360)
            End If

            If (WestLon > EastLon) Then
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and (lon > " & WestLon & " or lon < " & EastLon & ")")
            Else
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and lon > " & WestLon & " and lon < " & EastLon)
            End If

            rowFilter = querystring
            MSSort = ("wmonr DESC")

            myDataViewsvar = myDatatable1.Select(rowFilter, MSSort, DataViewRowState.CurrentRows)


            If (myDataViewsvar.Length > 10) Then GoTo FaktorOK
FaktorOkay10: SearchRadius = 2000

            SouthLat = CShort(Round(latitude - 20, 0))
            NorthLat = CShort(Round(latitude + 20, 0))

            If (Cos(latrad) > 0.01) Then
                lonHalfWidth = Round(20 / Cos(latrad), 0)
                If (lonHalfWidth > 179) Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If

            WestLon = CShort(Round(longitude - lonHalfWidth, 0))
            EastLon = CShort(Round(longitude + lonHalfWidth, 0))

            If (EastLon > 180) Then
                EastLon = CShort(EastLon - 360)
            End If
            If (WestLon < -180) Then
                WestLon = CShort(WestLon + 360)
            End If

            If (WestLon > EastLon) Then
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and (lon > " & WestLon & " or lon < " & EastLon & ")")
            Else
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and lon > " & WestLon & " and lon < " & EastLon)
            End If

            rowFilter = querystring
            MSSort = ("wmonr DESC")

            myDataViewsvar = myDatatable1.Select(rowFilter, MSSort, DataViewRowState.CurrentRows)


            If (myDataViewsvar.Length > 10) Then GoTo FaktorOK
' Widest box; control continues to FaktorOK with whatever rows it finds, however few.
FaktorOkay20: SearchRadius = 3000

            SouthLat = CShort(Round(latitude - 30, 0))
            NorthLat = CShort(Round(latitude + 30, 0))

            If (Cos(latrad) > 0.01) Then
                lonHalfWidth = Round(30 / Cos(latrad), 0)
                If (lonHalfWidth > 179) Then
                    lonHalfWidth = 179
                End If
            Else
                lonHalfWidth = 179
            End If

            WestLon = CShort(Round(longitude - lonHalfWidth, 0))
            EastLon = CShort(Round(longitude + lonHalfWidth, 0))

            If (EastLon > 180) Then
                EastLon = CShort(EastLon - 360)
            End If
            If (WestLon < -180) Then
                WestLon = CShort(WestLon + 360)
            End If

            If (WestLon > EastLon) Then
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and (lon > " & WestLon & " or lon < " & EastLon & ")")
            Else
                querystring = ("lat > " & SouthLat & " and lat < " & NorthLat & " and lon > " & WestLon & " and lon < " & EastLon)
            End If

            rowFilter = querystring
            MSSort = ("wmonr DESC")

            myDataViewsvar = myDatatable1.Select(rowFilter, MSSort, DataViewRowState.CurrentRows)

FaktorOK:

            ' Reset on every pass through FaktorOK, because the retries jump back into the
            ' widening steps and collect again from index 0, overwriting earlier entries.
            nrStationsHU = 0


            If (myDataViewsvar.Length > 0) Then

                ' Starts at -1 and is incremented before use, so the loop visits rows 0 to Length
                ' - 1 once each.
                NrStatFound = -1


                Do Until NrStatFound = myDataViewsvar.Length - 1

                    NrStatFound = NrStatFound + 1

                    ' A row with a null in column 4 keeps taValue at -999, so neither test below
                    ' takes it.
                    taValue = -999
                    If Not IsDBNull(myDataViewsvar(NrStatFound).Item(4)) Then

                        ''''rechnet den Abstand vom Bodenpunkt zur jeweiligen Station
                        ''''aus und weist ihn zu

                        statLatRad = DGTORD * CSng(myDataViewsvar(NrStatFound).Item("lat"))

                        'schon inBogenmaß übergeben

                        statLonRad = DGTORD * CSng(myDataViewsvar(NrStatFound).Item("lon"))

                        ' These are the sines and cosines of the station and target longitudes and
                        ' latitudes; the chord below is the straight-line distance between the two
                        ' points on a unit sphere, built from the differences of their three
                        ' coordinates.
                        y = Sin(statLonRad)
                        i = Cos(statLonRad)
                        w = Sin(lonrad)
                        j = Cos(lonrad)
                        u = Sin(statLatRad)
                        k = Cos(statLatRad)
                        v = Sin(latrad)
                        l = Cos(latrad)

                        chord = Sqrt((k * y - l * w) ^ 2 + (k * i - l * j) ^ 2 + (u - v) ^ 2)

                        ' 2 * Asin(chord / 2) turns the chord into the central angle in radians;
                        ' for points one degree of arc apart the chord and the angle are both
                        ' about 0.01745.
                        centralAngle = 2 * Asin(chord / 2)
                        If (centralAngle < 0.0) Then
                            centralAngle = -(centralAngle) 'Absolutbetrag
                        End If
                        If (centralAngle > Pi / 2) Then
                            centralAngle = centralAngle - Pi / 2
                        End If

                        ' Grows with the latitude gap between station and target, weighted by one
                        ' plus the mean of the two latitude sines, so stations to the north or
                        ' south count as farther than ones east or west at the same range. The
                        ' weight lies between 1 and 2 in the northern hemisphere and between 0 and
                        ' 1 in the southern.
                        latFactor = 1 + (0.3 * Abs(latrad - statLatRad) * RDTODG * (1 + (u + v) / 2))

                        ' The distance blends great-circle km (central angle times 6378) with 0.4
                        ' per unit of height difference, then scales by latFactor. For example,
                        ' 100 km apart with 500 m height difference gives sqrt(100^2 + 200^2) =
                        ' 223.6 before scaling, so height can outweigh horizontal distance.
                        dist_temp = latFactor * Sqrt((centralAngle * 6378) ^ 2 + (0.4 * (myDataViewsvar(NrStatFound).Item("alt") - altitude)) ^ 2)


                        ' Only rows within SearchRadius take a value; tt3 serves here only as a
                        ' validity test, so a row whose tt3 is -990 or lower is never collected.
                        If (dist_temp < SearchRadius) Then
                            taValue = CSng(myDataViewsvar(NrStatFound).Item("tt3"))

                        End If

                    End If

                    'calculating the component of 0.4 for heightdistance

                    ''Find the nrStationsChosen smallest distances to the gridpoint



                    If (dist_temp <= 1 And taValue > -990) Then

                        'Richtig, aktueller Distanzwert im Bereich excact aber gleich zu Setzen, weil extra behandelt

                        NearestStation(0) = CStr(myDataViewsvar(NrStatFound).Item("wmonr"))
                        ' Reached for a valid row within 1 distance unit: that station alone fills
                        ' slot 0, and stations already collected are discarded.
                        XSmall(0) = dist_temp
                        XSmallLat(0) = CSng(myDataViewsvar(NrStatFound).Item("lat"))
                        alt(0) = CShort(myDataViewsvar(NrStatFound).Item("alt"))
                        NearestStationLon(0) = CSng(myDataViewsvar(NrStatFound).Item("lon"))
                        nrStationsHU = 1

                        'First array entry will be the location of the grid-point

                        StatUse(0) = 0

                        ' Leaves the row loop at once; Ende copies this station's monthly values
                        ' with no weighting.
                        GoTo Ende

                    Else

                        ' Stations are appended in row order up to 121, which keeps every index
                        ' within the 0 to 120 bounds of the intpolstat arrays.
                        If (dist_temp < SearchRadius And taValue > -990 And nrStationsHU < 121) Then

                            nrStationsHU = nrStationsHU + 1

                            ' changed on 013-13-2005 Target-point allowed at array-point 0 !!!
                            intpolstat(nrStationsHU - 1) = CStr(myDataViewsvar(NrStatFound).Item("wmonr"))

                            intpolstat_wt(nrStationsHU - 1) = dist_temp

                            intpolstat_lat(nrStationsHU - 1) = CSng(myDataViewsvar(NrStatFound).Item("lat"))
                            intpolstat_alt(nrStationsHU - 1) = CShort(myDataViewsvar(NrStatFound).Item("alt"))
                            intpolstat_lon(nrStationsHU - 1) = CSng(myDataViewsvar(NrStatFound).Item("lon"))


                            ' StatUse decides whether a station's Lokaldb class is looked up
                            ' later; each station is stored with 0 here.
                            StatUse(nrStationsHU - 1) = 0

                        End If

                    End If


                Loop

            End If

            ' With no station accepted, the search widens: radius 200 or 300 jumps to the 500
            ' step, and 500 to the 1000 step. From 1000 upward, Period_Adaption 1 is switched to 0
            ' and everything restarts at Rep1; otherwise the next wider step runs, and 3000 goes
            ' to ToNoPoss. The switched Period_Adaption is not restored before the Sub returns.
            If (nrStationsHU = 0) Then
                Select Case SearchRadius
                    Case 200 To 300
                        GoTo FaktorOkay3
                    Case 500
                        GoTo FaktorOkay5
                    Case 1000
                        If (nrStationsHU = 0) Then
                            If (Period_Adaption = 1) Then
                                Period_Adaption = 0
                                changed = True
                                GoTo Rep1
                            Else
                                GoTo FaktorOkay10
                            End If
                        End If
                    Case 2000
                        If (nrStationsHU = 0) Then
                            If (Period_Adaption = 1) Then
                                Period_Adaption = 0
                                changed = True
                                GoTo Rep1
                            Else
                                GoTo FaktorOkay20
                            End If
                        End If
                    Case 3000
                        If (nrStationsHU = 0) Then
                            If (Period_Adaption = 1) Then
                                Period_Adaption = 0
                                changed = True
                                GoTo Rep1
                            Else
                                GoTo ToNoPoss
                            End If
                        End If
                End Select
            End If

            ' One or two stations are not enough at radius 200 or 300, so the search moves on to
            ' the 300 or 500 step; from 500 upward a single station is accepted.
            If (nrStationsHU < 3) Then
                Select Case SearchRadius
                    Case 200
                        GoTo ToInt
                    Case 300
                        GoTo FaktorOkay3
                End Select
            End If


            ' With six or more stations, distances are sorted together with their ids. Altitude,
            ' latitude and StatUse are matched back by looking up each sorted id with
            ' Array.IndexOf, which returns the first match, so two rows with the same wmonr would
            ' both take the first row's values.
            If (nrStationsHU > 5) Then
                'First sort the array to nrStationsChosen nearest gridpoints
                'Then sort this array to the highest grid_neighbour

                ReDim sortarray2(nrStationsHU - 1)
                ReDim SortArrayStat(nrStationsHU - 1)

                Array.Copy(intpolstat_wt, sortarray2, nrStationsHU)
                Array.Copy(intpolstat, SortArrayStat, nrStationsHU)

                'Sort this Array to the nrStationsChosen smallest distances
                Array.Sort(Of Single, String)(sortarray2, SortArrayStat)

                'Save the order of the smallest nrStationsChosen stations


                For kk = 0 To nrStationsHU - 1
                    index = CShort(Array.IndexOf(intpolstat, SortArrayStat(kk)))
                    alt(kk) = intpolstat_alt(index)
                    XSmallLat(kk) = intpolstat_lat(index)
                    StatUseArray(kk) = StatUse(index)
                Next

                ' The cap comes after the copy loop, so alt and XSmallLat are filled for every
                ' station, but only the six nearest entries are used from here on.
                If (nrStationsHU > 6) Then nrStationsHU = 6

                Array.Copy(sortarray2, XSmall, nrStationsHU)
                Array.Copy(SortArrayStat, NearestStation, nrStationsHU)

            Else

                ' With one to five stations nothing is sorted: entries stay in descending wmonr
                ' order, so XSmall(0) is not necessarily the nearest.
                If (nrStationsHU > 0) Then
                    Array.Copy(intpolstat_wt, XSmall, nrStationsHU)
                    Array.Copy(intpolstat, NearestStation, nrStationsHU)
                    Array.Copy(intpolstat_alt, alt, nrStationsHU)
                    Array.Copy(intpolstat_lat, XSmallLat, nrStationsHU)
                    Array.Copy(StatUse, StatUseArray, nrStationsHU)
                End If

            End If

            For kk = 0 To (nrStationsHU - 1)

                ' A station's Lokaldb value from the station table becomes its local class input
                ' only when its StatUseArray entry is positive; otherwise that input is 0.
                If (StatUseArray(kk) > 0) Then

                    ' Check, whether station num_nr is
                    'member of field with local influence
                    rowFilter = ("wmonr = " & NearestStation(kk))
                    MSSort = ("wmonr DESC")

                    myDataViewsvar1 = myDatatableStations.Select(rowFilter, MSSort, DataViewRowState.CurrentRows)

                    If myDataViewsvar1.Length > 0 Then
                        SlocalArr(kk) = CSng(myDataViewsvar1(0).Item("Lokaldb"))
                    End If

                Else

                    SlocalArr(kk) = 0.0

                End If

                'Beginn der Bestimmung, ob Station LOKAL ist, Auszug aus Tagesbasierender Berechnung

                'Numbering of Local Array (1=LowHV,2= LowLV, 3 = flat ..., ... 6= HighHV,
                'Numbering of normal Climatology-Array (1= L1, 2 = ...,12= HV )

            Next

            ' A target below 2 altitude units with lokal 0 gets lokal 3 before its class is
            ' derived; lokal is not declared in this Sub, so the change remains after it returns.
            If ((altitude < 2.0) And (lokal = 0)) Then
                lokal = 3
            End If

            ' Target class, used as a T2mPred column; GetLage must return 0 to 10, otherwise the
            ' indexing throws and the Catch sets every entry to -999.
            KaTi = CShort(GetLage(lokal, altitude))

            iTimePoint = 0

            ' One pass per month, iTimePoint 0 to 11, reading columns tt1 to tt12.
            Do

                ExchangeStation = 0
                SumWeightNear = 0
                For ii = 0 To nrStationsHU - 1
                    TaSmallest(ii) = -999.0
                    ' Each station's class comes from its local value and altitude through the
                    ' same GetLage used for the target.
                    DKLR(ii) = CShort(GetLage(SlocalArr(ii), alt(ii)))

                    rowFilter = ("wmonr = " & NearestStation(ii))
                    MSSort = ("wmonr DESC")

                    myDataViewsvar1 = myDatatable1.Select(rowFilter, MSSort, DataViewRowState.CurrentRows)

                    If (myDataViewsvar1.Length > 0) Then

                        TaSmallest(ii) = CSng(myDataViewsvar1(0).Item("tt" & (iTimePoint + 1)))

                    Else

                        TaSmallest(ii) = -999.0

                    End If

                    ' Weight is (1 - d/R)^2 / (d/R)^2 with R = SearchRadius: at R = 200, d = 50
                    ' gives 9, d = 100 gives 1 and d = 150 about 0.11, so near stations dominate.
                    ' A month value of -100 or lower, or d/R = 0, leaves a station out of both
                    ' sums.
                    distRatio = XSmall(ii) / SearchRadius

                    If ((TaSmallest(ii) > -100) And (distRatio > 0)) Then

                        SumWeightNear = SumWeightNear + ((1 - distRatio) ^ 2 / distRatio ^ 2)

                    End If

                Next  'IntStation

                ' Becomes the smallest target-minus-station height difference among stations
                ' closer than 1.5 times the nearest distance, starting from 2000.
                SDHNear = 2000.0

                ' With fewer than six stations the list may be unsorted, so ids are sorted by
                ' distance into NearestStationTa to find the nearest; with exactly six the list is
                ' already sorted and XSmall(0) is the nearest.
                If ((nrStationsHU < 6) And (nrStationsHU > 0)) Then

                    ReDim Sortarraytemp(nrStationsHU - 1)

                    Array.Copy(NearestStation, NearestStationTa, nrStationsHU)
                    Array.Copy(XSmall, Sortarraytemp, nrStationsHU)

                    'Sort this Array to the nrStationsChosen smallest distances
                    Array.Sort(Of Single, String)(Sortarraytemp, NearestStationTa)

                    SmallDistance = Sortarraytemp(0)

                Else

                    If (nrStationsHU > 0) Then
                        SmallDistance = XSmall(0)
                        kk = 0
                        Do
                            NearestStationTa(kk) = NearestStation(kk)
                            kk = kk + 1
                        Loop Until kk > 5
                    Else
                        ' With no station, SmallDistance 10000 is passed on through nearestTa and
                        ' the first three ids are cleared.
                        SmallDistance = 10000.0
                        NearestStationTa(0) = ""
                        NearestStationTa(1) = ""
                        NearestStationTa(2) = ""
                    End If

                End If

                ' Receives the nearest accepted distance on every month pass; the value is the
                ' same each month.
                nearestTa = SmallDistance


                For kk = 0 To (nrStationsHU - 1)

                    ' For a nearest distance of 40, stations up to 60 count; with the target at
                    ' 800 and such stations at 500 and 700, SDHNear becomes 100.
                    If ((XSmall(kk) < (SmallDistance * 1.5)) AndAlso ((altitude - alt(kk)) < SDHNear)) Then
                        SDHNear = altitude - alt(kk)
                    End If

                Next

                ' END search for nearest station and neighbourhood height

                SumOfTerms = 0.0
                wmonrtest = 0


                ' Each station value is brought to a common base by subtracting its class offset
                ' and adding (station altitude - target altitude) times 0.005 when SDHNear exceeds
                ' 200, else times 0.001; a station 300 below the target thus loses 1.5 or 0.3.
                For kk = 0 To nrStationsHU - 1

                    distRatio = XSmall(kk) / SearchRadius

                    If (DKLR(kk) > 0) Then

                        If (XSmallLat(kk) >= 0.0) Then

                            ' Stations at latitude 0 or north read the offset for the same month;
                            ' class 4 within 10 degrees of the equator gets offset 0.
                            NotPossTa(iTimePoint, DKLR(kk)) = T2mPred(iTimePoint, DKLR(kk))
                        Else

                            ' Southern stations read the offset six months on: (0 + 6) Mod 12 = 6,
                            ' and (8 + 6) Mod 12 = 2.
                            iShiftedMonth = (iTimePoint + 6) Mod 12

                            NotPossTa(iTimePoint, DKLR(kk)) = T2mPred(iShiftedMonth, DKLR(kk))

                        End If
                        If ((DKLR(kk) = 4) And ((XSmallLat(kk) < 10.0) And (XSmallLat(kk) > -10.0))) Then
                            NotPossTa(iTimePoint, DKLR(kk)) = 0.0
                        End If

                    End If

                    If ((TaSmallest(kk) > -100) And (distRatio > 0)) Then

                        If (SDHNear > 200) Then

                            SumOfTerms = SumOfTerms _
                                + ((TaSmallest(kk) _
                                - NotPossTa(iTimePoint, DKLR(kk)) _
                                + ((alt(kk) - altitude) * 0.005)) * ((1 - distRatio) ^ 2 / distRatio ^ 2))

                        Else

                            SumOfTerms = SumOfTerms _
                                + ((TaSmallest(kk) _
                                - NotPossTa(iTimePoint, DKLR(kk)) _
                                + ((alt(kk) - altitude) * 0.001)) * ((1 - distRatio) ^ 2 / distRatio ^ 2))

                        End If

                    End If


                Next 'IntStation

                ' The target's own offset follows the same hemisphere and equator rules using the
                ' target latitude; with KaTi 0 it stays 0.
                If (KaTi > 0) Then
                    If (latitude >= 0) Then
                        NotPossTa(iTimePoint, KaTi) = T2mPred(iTimePoint, KaTi)

                    Else

                        iShiftedMonth = (iTimePoint + 6) Mod 12
                        NotPossTa(iTimePoint, KaTi) = T2mPred(iShiftedMonth, KaTi)

                    End If
                    If ((KaTi = 4) And ((latitude <= 10) And (latitude >= -10))) Then
                        NotPossTa(iTimePoint, KaTi) = 0.0
                    End If
                End If

                ' Otherwise the result is the weighted mean of the adjusted station values plus
                ' the target offset, or -999 when no station carried weight.
                If ((XSmall(0) < 1.0) And (TaSmallest(0) > -80.0)) Then

                    'Falls Punkt im Bereich LOKALER Einfluss liegt

                    'Dann nimm den aktuellen Stationswert
                    taValue = TaSmallest(0)

                Else

                    'Erkenne den Bereich des Experteneinflusses
                    If (SumWeightNear > 0.0) Then

                        ' Two stations with weights 9 and 1 and adjusted values 10 and 12 give (90
                        ' + 12) / 10 = 10.2, before the target offset is added.
                        taValue = (SumOfTerms / SumWeightNear) + NotPossTa(iTimePoint, KaTi)

                    Else

                        'No gates stations available

                        taValue = -999.0

                    End If

                End If

                ' Monthly values are rounded to 0.1. A missing month makes the annual value -999
                ' below.
                tti(iTimePoint) = Round(taValue, 1)

                NrStatTa = nrStationsHU

                ' The sum also takes -999 months; the check after the loop overrides the annual
                ' value in that case.
                tti(12) = tti(12) + tti(iTimePoint)

                iTimePoint = iTimePoint + 1

            Loop Until iTimePoint > 11

            ' Plain average of the twelve rounded months.
            tti(12) = tti(12) / 12
            If Array.IndexOf(tti, -999.0F, 0, 12) >= 0 Then tti(12) = -999

            ' Reports how many stations were used, at most six; Exit Sub skips the zonal fallback
            ' that follows the Try block.
            NStatTaFlag = nrStationsHU

            Exit Sub

Ende:
            ' Ende copies the coinciding station's twelve monthly columns; a month with no
            ' matching row becomes -999.
            iTimePoint = 0
            Do
                ''Temperatur
                rowFilter = ("wmonr = " & NearestStation(0))
                MSSort = ("wmonr DESC")


                myDataViewsvar1 = myDatatable1.Select(rowFilter, MSSort, DataViewRowState.CurrentRows)

                If (myDataViewsvar1.Length > 0) Then
                    taValue = CSng(myDataViewsvar1(0).Item("tt" & iTimePoint + 1))
                Else
                    taValue = (-999.0)
                End If

                tti(iTimePoint) = Round(taValue, 1)
                tti(12) = tti(12) + tti(iTimePoint)
                iTimePoint = iTimePoint + 1
            Loop Until iTimePoint > 11

            ' The annual value is averaged even when a month is -999, so it is seldom exactly
            ' -999; the check after the Try block then sets it.
            tti(12) = tti(12) / 12

            ' 99 marks the direct copy of a single station.
            NStatTaFlag = 99

        Catch e As Exception

            ' On any failure all thirteen entries become -999 and the flag 99, then a new
            ' Exception carrying only the original message is thrown, so callers do not see the
            ' original exception type or stack trace.
            iTimePoint = 0
            Do

                tti(iTimePoint) = (-999.0)
                iTimePoint = iTimePoint + 1
            Loop Until iTimePoint > 12

            NStatTaFlag = 99
            Throw New Exception(e.Message)
        End Try

        ' Only the Ende path reaches this point, since the interpolation path exits inside the
        ' Try, the Catch rethrows and ToNoPoss is entered by a jump.
        NStatTaFlag = 99

        ' ZonalMean_TT runs when NotPossFlag is non-zero or the annual value is exactly -999, and
        ' the flag then becomes 0.
        If (NotPossFlag Or (tti(12) = (-999.0))) Then

            ZonalMean_TT()
            NStatTaFlag = 0
        End If

        ' A month missing at the station leaves no annual mean, but its other months stay.
        If Array.IndexOf(tti, -999.0F, 0, 12) >= 0 Then tti(12) = -999

        If changed = True Then
            Exit Sub
        End If

        Exit Sub

' Reached when no station was found even at radius 3000 with Period_Adaption 0: all thirteen
' entries become -999, the nearest id becomes "0" and ZonalMean_TT is called; NStatTaFlag is left
' as it was.
ToNoPoss:

        iTimePoint = 0
        Do

            tti(iTimePoint) = (-999.0)
            iTimePoint = iTimePoint + 1
        Loop Until iTimePoint > 12

        NearestStationTa(0) = CStr(0)
        ZonalMean_TT()

        ' A nearest distance of 20000 is reported when no station was used.
        nearestTa = 20000.0

    End Sub

End Module
