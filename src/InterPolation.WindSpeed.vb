' Interpolates monthly and annual wind speed for the current grid point (Latitude, longitude,
' Altitude) from nearby stations in an Access database, and writes twelve monthly values plus
' their mean into ffi. FFInterPolGeo loads the wind table chosen by Period_Adaption and the
' station table. It then widens a latitude/longitude box through radii of 200, 300, 500, 1000,
' 2000 and 3000 km until enough candidates appear, and keeps those whose adjusted distance lies
' inside the current radius. A station within 1 km is copied directly; otherwise up to six of the
' kept stations are combined by inverse-distance weights after shifting each value by an offset
' picked from its site class. If nothing is found with Period_Adaption at 0, it is set to 1 for a
' full rerun and reset to 0 before returning; NStatFFFlag records which path produced the result.
Imports System.Math
Imports System.Data.OleDb

Partial Module InterPolation


#Region "Geostatisch interpoliert FF auf 800hpa"

    ''' <summary>
    ''' Runs as one flow of labels and GoTo jumps rather than loops. CENTER restarts the whole
    ''' search, the radius labels widen the box, jumpfurt measures distances, rechnen picks the
    ''' stations, mittellabel repeats per month, FF3 handles a station on the point, and before is
    ''' the no-data exit. Any exception fills ffi with -999 and falls back to zonalmean_ff.
    ''' </summary>
    Public Sub FFInterPolGeo()

        Dim sFFAMIS As Single
        Dim bFlagPeriodChanged As Boolean
        Dim sFFAMSW As Single
        Dim nearestDistance As Single
        Dim Abstand As Single

        Dim iLo1, iLo2, iLa1, iLa2 As Short
        Dim boxFilter As Object
        Dim Stationsanzahl, iEr, iIndex, iI As Short
        Dim searchRadius As Single
        Dim iFaktor As Short
        Dim chord As Single
        ' Arrays with upper bound 120 hold every candidate kept at the current radius. Those with
        ' bound 5 or 6 hold the at most six stations actually used, so the candidate count must be
        ' capped before they are filled.
        Dim sST(6), sLo(120), sLa(120), Distance(120) As Single
        Dim NUMM(120) As String
        Dim sAbstword(120) As String
        Dim iAl(120) As Short
        Dim iStaVerw(120) As Short
        Dim sAbst(6) As Single
        Dim iAlt(120) As Short
        Dim sLat(120), sLon(120), sLaV(6), sLoV(6) As Single
        Dim Faktor2 As Single
        ' Database path
        Dim sqlQuery, cConnection, cPath As String
        Dim expression, sortOrder As String

        Dim adap, adap2 As OleDbDataAdapter
        Dim data, station As Object
        Dim rows1(), rows2() As DataRow
        Dim ex1 As Exception

        Dim iFF2(6) As Short
        Dim sFF7(5) As Single
        Dim sFaktor1 As Single
        Dim weightSum As Single
        Dim sPhi, sLimit2, sLo1, sLo2, sLo3, sLO4, sLa1, cosSiteLon, sLa3, sLa4, sLa6, sLa7 As Single
        Dim iFormula, iFF, iMonat, i As Short

        ' Both tables are read fully into memory here, and the connection is closed before any
        ' filtering. All later selections run on the DataTables.
        cPath = datadir & "dat2005pwv.mdb"
        cConnection = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & cPath & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"

        '------------------------------------------------------------------------------------
        '             ff3 , ff2 in log-scale 
        '------------------------------------------------------------------------------------
        Dim cLoga(3) As Single
        ' Indexed by the site class from GetLageF, so those results must lie in 0 to 3. A station
        ' value has its own class offset removed before averaging, and the target's offset is
        ' added back at the end.
        cLoga(0) = -1 : cLoga(1) = 0 : cLoga(2) = 1 : cLoga(3) = 3

        Try
            ' Set before the CENTER label so a restart through CENTER keeps the flag. The flag
            ' ensures Period_Adaption is set back to 0 on each exit after it was switched to 1.
            bFlagPeriodChanged = False

CENTER:
            Dim myConnection As OleDbConnection = New OleDbConnection(cConnection)
            myConnection.Open()

            ' A value of 1 reads windspeed_9605; any other value reads windspeed_6190. A restart
            ' after switching Period_Adaption therefore reloads from the other table.
            If Period_Adaption = 1 Then
                sqlQuery = "SELECT * FROM windspeed_9605"
            Else
                sqlQuery = "SELECT * FROM windspeed_6190"
            End If

            adap = New OleDbDataAdapter(sqlQuery, myConnection)
            data = New DataTable("data")
            adap.Fill(data)

            sqlQuery = "SELECT * FROM mn60_stations"

            adap2 = New OleDbDataAdapter(sqlQuery, myConnection)
            station = New DataTable("stations")
            adap2.Fill(station)

            myConnection.Close()

            ' Both the interpolation path and the FF3 direct-copy path add each month into
            ' ffi(12), so the sum must start from zero here. This also resets it on a restart.
            ffi(12) = 0
            ' The radius doubles as a marker of the current search step, which the Select Case
            ' after the distance loop reads to decide the next step.
            searchRadius = 200
            '------------------------------------------------------------------------------------------
            '                               Ausfiltern der gewünschten Stationen 
            iLa1 = CShort(System.Math.Round(Latitude - 2, 0))
            ' The box edges are strict in the filter, so at latitude 48.3 the box is 46 < lat <
            ' 50.
            iLa2 = CShort(System.Math.Round(Latitude + 2, 0))

            '----------- Kartenprojektionstechnische berücksichtigung in Nord Süd Richtung-------------
            If Cos(latrad) > 0.01 Then
                ' Widens the longitude span as meridians converge. At 60 degrees latitude Cos is
                ' 0.5, so the span becomes 2/0.5 = 4 degrees. Near the poles it is held at 179 so
                ' the box never exceeds the whole circle.
                sLimit2 = System.Math.Round(2 / Cos(latrad), 0)
                If sLimit2 > 179 Then sLimit2 = 179

            Else
                sLimit2 = 179
            End If

            iLo1 = CShort(System.Math.Round(longitude - sLimit2, 0))
            iLo2 = CShort(System.Math.Round(longitude + sLimit2, 0))
            ' Wraps past 180 and -180. If the start then exceeds the end, the box crosses the date
            ' line, so the longitude test needs OR.
            If iLo2 > 180 Then iLo2 = CShort(iLo2 - 360)
            If iLo1 < -180 Then iLo1 = CShort(iLo1 + 360)
            ' Example: longitude 178 with span 4 gives iLo2 = 182, wrapped to -178, while iLo1 =
            ' 174. Since 174 > -178, the filter becomes lon > 174 or lon < -178.
            If iLo1 > iLo2 Then
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and (lon > " & iLo1 & " or lon < " & iLo2 & ")"
            Else
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and lon > " & iLo1 & " and lon < " & iLo2
            End If
            expression = boxFilter
            sortOrder = "wmonr DESC"
            ' Sorting by descending station number fixes the order in which candidates are
            ' examined. When five or fewer are kept, that order, not distance, decides which one
            ' sits at index 0.
            rows1 = data.Select(expression, sortOrder, _
                                   DataViewRowState.CurrentRows)
            ' One or no rows in the 200 km box skips the 300 km step and goes straight to 500 km.
            ' More than ten goes straight to the distance check. Between two and ten rows tries
            ' 300 km.
            If rows1.Length <= 1 Then
                GoTo weiterrechnen1
            End If
            If rows1.Length > 10 Then
                GoTo jumpfurt
            End If
            '-------------------------------------------------------------------------------------------
            ' 300 km SELECTION
            '-------------------------------------------------------------------------------------------
            '---------------Wiederholung der Selektion bei größerem Stationsdreieck--------------------

            searchRadius = 300
            iLa1 = CShort(System.Math.Round(Latitude - 3, 0))
            iLa2 = CShort(System.Math.Round(Latitude + 3, 0))
            '----------- Kartenprojektionstechnische berücksichtigung in Nord Süd Richtung-------------

            If Cos(latrad) > 0.01 Then
                sLimit2 = System.Math.Round(3 / Cos(latrad), 0)
                If sLimit2 > 179 Then sLimit2 = 179
            Else
                sLimit2 = 179
            End If

            iLo1 = CShort(System.Math.Round(longitude - sLimit2, 0))
            iLo2 = CShort(System.Math.Round(longitude + sLimit2, 0))
            If iLo2 > 180 Then iLo2 = CShort(iLo2 - 360)
            If iLo1 < -180 Then iLo1 = CShort(iLo1 + 360)
            If iLo1 > iLo2 Then
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and (lon > " & iLo1 & " or lon < " & iLo2 & ")"
            Else
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and lon > " & iLo1 & " and lon < " & iLo2
            End If
            expression = boxFilter
            sortOrder = "wmonr DESC"
            rows1 = data.Select(expression, sortOrder, _
                                   DataViewRowState.CurrentRows)
            ' The counts here are box rows, before distance filtering. More than ten still may
            ' yield fewer than three stations inside the radius, which the dispatch after the loop
            ' then widens.
            If rows1.Length > 10 Then
                GoTo jumpfurt
            End If
            '-------------------------------------------------------------------------------------------
            '------------------------Selektion bei 500 km Stationsdreieck-------------------------------

weiterrechnen1:
            searchRadius = 500
            iLa1 = CShort(System.Math.Round(Latitude - 5, 0))
            iLa2 = CShort(System.Math.Round(Latitude + 5, 0))
            '----------- Kartenprojektionstechnische berücksichtigung in Nord Süd Richtung-------------

            If Cos(latrad) > 0.01 Then
                sLimit2 = System.Math.Round(5 / Cos(latrad), 0)
                If sLimit2 > 179 Then sLimit2 = 179
            Else
                sLimit2 = 179
            End If

            iLo1 = CShort(System.Math.Round(longitude - sLimit2, 0))
            iLo2 = CShort(System.Math.Round(longitude + sLimit2, 0))
            If iLo2 > 180 Then iLo2 = CShort(iLo2 - 360)
            If iLo1 < -180 Then iLo1 = CShort(iLo1 + 360)
            If iLo1 > iLo2 Then
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and (lon > " & iLo1 & " or lon < " & iLo2 & ")"
            Else
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and lon > " & iLo1 & " and lon < " & iLo2
            End If
            expression = boxFilter
            sortOrder = "wmonr DESC"
            rows1 = data.Select(expression, sortOrder, _
                                   DataViewRowState.CurrentRows)
            If rows1.Length > 10 Then

                GoTo jumpfurt
            End If
' Reached by falling through from 500 km or by the dispatch jump when 500 km kept fewer than three
' stations.
jumpmehr1:
            '-------------------------------------------------------------------------------------------
            '--------------------------------1000 km -----------------------------------------------------
            '-------------------------------------------------------------------------------------------
            searchRadius = 1000
            iLa1 = CShort(System.Math.Round(Latitude - 10, 0))
            iLa2 = CShort(System.Math.Round(Latitude + 10, 0))
            '----------- Kartenprojektionstechnische berücksichtigung in Nord Süd Richtung-------------

            If Cos(latrad) > 0.01 Then
                sLimit2 = System.Math.Round(10 / Cos(latrad), 0)
                If sLimit2 > 179 Then sLimit2 = 179
            Else
                sLimit2 = 179
            End If

            iLo1 = CShort(System.Math.Round(longitude - sLimit2, 0))
            iLo2 = CShort(System.Math.Round(longitude + sLimit2, 0))
            If iLo2 > 180 Then iLo2 = CShort(iLo2 - 360)
            If iLo1 < -180 Then iLo1 = CShort(iLo1 + 360)
            If iLo1 > iLo2 Then
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and (lon > " & iLo1 & " or lon < " & iLo2 & ")"
            Else
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and lon > " & iLo1 & " and lon < " & iLo2
            End If
            expression = boxFilter
            sortOrder = "wmonr DESC"
            rows1 = data.Select(expression, sortOrder, _
                                   DataViewRowState.CurrentRows)
            If rows1.Length > 10 Then

                GoTo jumpfurt
            End If

            '----------------------------------------------------------------------------------------
            '------------------------Selektion bei 2000 km Stationsdreieck-------------------------------
            '----------------------------------------------------------------------------------------
dritte:
            searchRadius = 2000

            iLa1 = CShort(System.Math.Round(Latitude - 20, 0))
            iLa2 = CShort(System.Math.Round(Latitude + 20, 0))
            '----------- Kartenprojektionstechnische berücksichtigung in Nord Süd Richtung-------------

            If Cos(latrad) > 0.01 Then
                sLimit2 = System.Math.Round(20 / Cos(latrad), 0)
                If sLimit2 > 179 Then sLimit2 = 179
            Else
                sLimit2 = 179
            End If

            iLo1 = CShort(System.Math.Round(longitude - sLimit2, 0))
            iLo2 = CShort(System.Math.Round(longitude + sLimit2, 0))
            If iLo2 > 180 Then iLo2 = CShort(iLo2 - 360)
            If iLo1 < -180 Then iLo1 = CShort(iLo1 + 360)
            If iLo1 > iLo2 Then
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and (lon > " & iLo1 & " or lon < " & iLo2 & ")"
            Else
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and lon > " & iLo1 & " and lon < " & iLo2
            End If
            expression = boxFilter
            sortOrder = "wmonr DESC"
            rows1 = data.Select(expression, sortOrder, _
                                   DataViewRowState.CurrentRows)
            If rows1.Length > 10 Then

                GoTo jumpfurt
            End If

            '----------------------------------------------------------------------------------------
            '------------------------Selektion bei 3000 km Stationsdreieck-------------------------------
            '---- alle stationen werden automatisch genommen 
            '----------------------------------------------------------------------------------------
vierte:
            ' The widest step has no count check and always goes on to the distance loop with
            ' whatever rows the box holds.
            searchRadius = 3000
            iLa1 = CShort(System.Math.Round(Latitude - 30, 0))
            iLa2 = CShort(System.Math.Round(Latitude + 30, 0))
            '----------- Kartenprojektionstechnische berücksichtigung in Nord Süd Richtung-------------

            If Cos(latrad) > 0.01 Then
                sLimit2 = System.Math.Round(30 / Cos(latrad), 0)
                If sLimit2 > 179 Then sLimit2 = 179
            Else
                sLimit2 = 179
            End If

            iLo1 = CShort(System.Math.Round(longitude - sLimit2, 0))
            iLo2 = CShort(System.Math.Round(longitude + sLimit2, 0))
            If iLo2 > 180 Then iLo2 = CShort(iLo2 - 360)
            If iLo1 < -180 Then iLo1 = CShort(iLo1 + 360)
            If iLo1 > iLo2 Then
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and (lon > " & iLo1 & " or lon < " & iLo2 & ")"
            Else
                boxFilter = "lat > " & iLa1 & " and lat < " & iLa2 & " and lon > " & iLo1 & " and lon < " & iLo2
            End If
            expression = boxFilter
            sortOrder = "wmonr DESC"
            rows1 = data.Select(expression, sortOrder, _
                                   DataViewRowState.CurrentRows)

            '----------------------------------------------------------------------------------------
jumpfurt:
            ' iEr counts the stations kept in this pass. It restarts at zero on every pass so a
            ' wider radius does not add to the previous list.
            iEr = 0
            If rows1.Length > 0 Then
                Dim g As Integer = -1
                Do Until g = rows1.Length - 1
                    g = g + 1
                    ' A row with a null in column 4 keeps sFFAMIS at -999, so neither test below
                    ' takes it.
                    sFFAMIS = -999
                    If Not IsDBNull(rows1(g).Item(4)) Then

                        sLa1 = CSng(DGTORD * CSng(rows1(g).Item("lat")))
                        sLo1 = CSng(DGTORD * CSng(rows1(g).Item("lon")))

                        sLo3 = CSng(Sin(sLo1))
                        sLo2 = CSng(Cos(sLo1))

                        sLO4 = CSng(Sin(lonrad))
                        cosSiteLon = CSng(Cos(lonrad))
                        sLa3 = CSng(Sin(sLa1))
                        sLa4 = CSng(Cos(sLa1))
                        sLa6 = CSng(Sin(latrad))
                        sLa7 = CSng(Cos(latrad))

                        ' Chord length between the station and the grid point as unit vectors on
                        ' the sphere. Each vector is built from (cos lat sin lon, cos lat cos lon,
                        ' sin lat).
                        chord = CSng(Sqrt((sLa4 * sLo3 - sLa7 * sLO4) ^ 2 + (sLa4 * sLo2 - sLa7 * cosSiteLon) ^ 2 + (sLa3 - sLa6) ^ 2))

                        ' distance in rad
                        sPhi = CSng(2 * Asin((chord / 2)))
                        If sPhi < 0 Then sPhi = -sPhi
                        If sPhi > 1.5707963267948966 Then sPhi = CSng(sPhi - 1.5707963267948966)

                        'Berücksichtiguing des Einzugfaktors:
                        Faktor2 = CSng(1 + 0.3 * Abs(latrad - sLa1) * RDTODG * (1 + (sLa3 + sLa6) / 2))

                        ' Abstand zwischen Station und Rasterpunkt in km
                        Abstand = CSng(Faktor2 * Sqrt((sPhi * 6378) ^ 2 + (0.3 * (rows1(g).Item("alt") - Altitude)) ^ 2))

                        If Abstand < searchRadius Then
                            sFFAMIS = CSng(rows1(g).Item("ff3"))
                        End If
                    End If 'NOT DBNULL 


                    '-----------------------------------------------------------------------------------
                    If (Abstand <= 1) And (sFFAMIS > -990) Then
                        sAbstword(0) = CStr(rows1(g).Item("wmonr"))
                        sAbst(0) = Abstand
                        sLaV(0) = CSng(rows1(g).Item("lat"))
                        iStaVerw(0) = CShort(rows1(g).Item("alt"))
                        sLoV(0) = CSng(rows1(g).Item("lon"))
                        iEr = 1
                        GoTo FF3
                    End If

                    ' Kept stations are stored in scan order at index iEr - 1, with station
                    ' number, distance, position and altitude in matching slots.
                    If Abstand < searchRadius And sFFAMIS > -990 Then
                        iEr = CShort(iEr + 1)
                        NUMM(iEr - 1) = CStr(rows1(g).Item("wmonr"))
                        Distance(iEr - 1) = Abstand
                        sLat(iEr - 1) = CSng(rows1(g).Item("lat"))
                        iAlt(iEr - 1) = CShort(rows1(g).Item("alt"))
                        sLon(iEr - 1) = CSng(rows1(g).Item("lon"))
                    End If
                Loop

            End If
            '----------------------------------------------------------------------------
            '          Steuerung des Laufes mit Stationen in anderen Abständen
            '
            'Mit If Then wird Anzahl der verwertbaren Stationen abgecheckt.. Sind es weniger als 3 ?
            ' Ist die Abstandsstufe die Größte ?
            ' Wird eine Station gefunden muss alles abgebrochen werden und in den Ableitungsteil gesprungen werden
            ' Im Ableitungsteil wird die Interpolation dann durchgeführt
            '
            ' Die vorher berechneten Stationsparameter in der variablen Stationsanzahl werden gebraucht um
            ' in sowie die Einzugfaktoren um sFaktor1 zu berechnen
            '
            '----------------------------------------------------------------------------

            If iEr < 3 Then
                Select Case searchRadius
                    Case 200 To 300
                        GoTo weiterrechnen1
                    Case 500
                        GoTo jumpmehr1
                    Case 1000
                        ' With no station at all and Period_Adaption at 0, the flag is switched
                        ' and control falls to GoTo CENTER for a full rerun on the other table.
                        ' With Period_Adaption already 1, the next wider step is tried instead.
                        If iEr = 0 Then
                            If Period_Adaption = 0 Then
                                Period_Adaption = 1
                                bFlagPeriodChanged = True
                            Else
                                GoTo dritte
                            End If
                        Else
                            GoTo rechnen
                        End If

                    Case 2000
                        If iEr = 0 Then
                            If Period_Adaption = 0 Then
                                Period_Adaption = 1
                                bFlagPeriodChanged = True
                            Else
                                GoTo vierte
                            End If
                        Else
                            GoTo rechnen
                        End If
                    Case 3000
                        If iEr = 0 Then
                            If Period_Adaption = 0 Then
                                Period_Adaption = 1
                                bFlagPeriodChanged = True
                            Else
                                ' Nothing was found even at 3000 km on both tables, so control
                                ' leaves the Try block for the no-data exit.
                                GoTo before
                            End If
                        Else
                            GoTo rechnen
                        End If
                    Case Else
                        GoTo rechnen
                End Select
                GoTo CENTER
            End If

rechnen:
            ' With six or more stations, the distance and station-number copies are sorted
            ' together, and the altitudes are reordered by looking each number up in NUMM. If two
            ' kept rows share a station number, both get the altitude of the first match.
            If iEr > 5 Then
                Dim sAbstand(iEr - 1) As Single
                Dim sAbstword2(iEr - 1) As String
                Array.Copy(Distance, sAbstand, iEr)
                Array.Copy(NUMM, sAbstword2, iEr)
                Array.Sort(sAbstand, sAbstword2)
                For i = 0 To iEr - 1

                    iIndex = CShort(Array.IndexOf(NUMM, sAbstword2(i)))

                    iStaVerw(i) = iAlt(iIndex)

                Next
                ' Caps the list at the six nearest. sFF7 has six slots, so more would run past it
                ' in the month loop.
                If iEr > 6 Then iEr = 6
                Array.Copy(sAbstand, sAbst, iEr)
                Array.Copy(sAbstword2, sAbstword, iEr)
            ElseIf iEr > 0 Then
                ' Five or fewer stations are used in scan order without sorting.
                Array.Copy(Distance, sAbst, iEr)
                Array.Copy(NUMM, sAbstword, iEr)
                Array.Copy(iAlt, iStaVerw, iEr)
            End If
            '----------------------------------------------------------------------------------------
            '-----------------------Stationsparameter ermitteln----------------------------------------
            '                               Das Verfahren arbeitet mit maximal 6 Stationen
            '                                           in der Entfernung steigend geordnet
            '------------------------------------
            For i = 0 To iEr - 1
                ' Looks up each station's class value in the station table. A station missing
                ' there keeps sST at 0.
                expression = "wmonr =" & sAbstword(i)
                sortOrder = "wmonr DESC"
                rows2 = station.Select(expression, sortOrder, _
                                       DataViewRowState.CurrentRows)
                '------------------------------------------------------------------------------------
                If rows2.Length > 0 Then sST(i) = CSng(rows2(0).Item("Lokaldb"))
            Next i

            '------------------------------------------------------------------------------------
            iFormula = GetLageF(lokal, Altitude)
            ' Site class of the target point. Its cLoga offset is added to every monthly result.
            iMonat = 0
mittellabel:
            '------------------------------------------------------------------------------------

            iI = 0
            weightSum = 0
            ' Each pass covers one month; iMonat 0 reads column ff1 because & binds looser than +.
            ' A value at or below -100, or a station at zero distance, is left out of weightSum.
            For iFF = 0 To iEr - 1
                sFF7(iFF) = -999
                iFF2(iFF) = GetLageF(sST(iFF), iStaVerw(iFF))
                '------------------------------------------------------------------------------------
                ' Einzugsfaktor ...
                expression = "wmonr = " & sAbstword(iFF)
                sortOrder = "wmonr DESC"
                rows2 = data.Select(expression, sortOrder, _
                                       DataViewRowState.CurrentRows)
                '------------------------------------------------------
                If rows2.Length > 0 Then
                    sFF7(iFF) = CSng(rows2(0).Item("ff" & iMonat + 1))
                Else
                    sFF7(iFF) = -999

                End If

                ' The weight (1 - f)^2 / f^2 uses f = distance / radius. With a 500 km radius, a
                ' station at 100 km has f = 0.2 and weight 16, while one at 250 km has weight 1. A
                ' station at the radius itself gets weight 0.
                sFaktor1 = sAbst(iFF) / searchRadius
                If sFF7(iFF) > -100 And sFaktor1 > 0 Then
                    weightSum = CSng(weightSum + (1 - sFaktor1) ^ 2 / sFaktor1 ^ 2)

                End If
            Next


            '------------------Ermitteln der kleinsten Streuung-----------------------------
            nearestDistance = 10000
            For i = 0 To iEr - 1
                If sAbst(i) > 0 And sAbst(i) < nearestDistance Then
                    nearestDistance = sAbst(i)
                End If
            Next

            '-------------------------------------------------------------------------
            ' Zurücksetzen der Schleife auf Null-Werte 
            ' Variable für die Summenwerte
            sFFAMSW = 0
            iFaktor = 0
            For i = 0 To iEr - 1
                sFaktor1 = sAbst(i) / searchRadius

                ' Uses the same conditions as weightSum, so sFFAMSW / weightSum below is a true
                ' weighted mean of the class-shifted station values.
                If sFF7(i) > -100 And sFaktor1 > 0 Then _
                    sFFAMSW = CSng(sFFAMSW + (sFF7(i) - cLoga(iFF2(i))) * ((1 - sFaktor1) ^ 2 / sFaktor1 ^ 2))

            Next

            '--------------------------------------------------------------------------
            If sAbst(0) < 1 And sFF7(0) > -80 Then
                ' wenn Sta auf Rasereckpunkt: Wert von Sta ist 800 hPa wert
                sFFAMIS = sFF7(0) + cLoga(iFormula)
            ElseIf weightSum > 0 Then
                sFFAMIS = CSng(sFFAMSW / weightSum + cLoga(iFormula))
            Else
                sFFAMIS = -999
            End If


            ' Stationsanzahl and NStatFFFlag end up as the number of stations used, capped at six.
            ffi(iMonat) = System.Math.Round(sFFAMIS, 1)
            Stationsanzahl = iEr
            ffi(12) = ffi(12) + ffi(iMonat)

            iMonat = CShort(iMonat + 1)
            ' Repeats the weighting for all twelve months using the same station list.
            If iMonat < 12 Then GoTo mittellabel

            ' ffi(12) becomes the mean of the twelve months, unless any month is -999, in which
            ' case the annual value is -999 too.
            ffi(12) = ffi(12) / 12
            If Array.IndexOf(ffi, -999.0F, 0, 12) >= 0 Then ffi(12) = -999

            NStatFFFlag = iEr


            ' This exit returns from inside the Try block, so Period_Adaption has to be reset here
            ' as well as after the block.
            If bFlagPeriodChanged = True Then Period_Adaption = 0
            Exit Sub
            '
            '                               Durchführung der Einzelrechnung für die Stationa mit 0 km distanz
            '
FF3:

            ' Direct path for a station within 1 km. Its twelve monthly columns are copied without
            ' any class offset, and NStatFFFlag is set to 99 to mark this case.
            iMonat = 0
FF7:

            expression = "wmonr = " & sAbstword(0)
            sortOrder = "wmonr DESC"
            rows2 = data.Select(expression, sortOrder, _
                                   DataViewRowState.CurrentRows)
            '-------------------------------------------------------
            If rows2.Length > 0 Then
                ' A station number with no row in the wind table gives -999 for that month, and so
                ' for the annual value.
                sFFAMIS = CSng(rows2(0).Item("ff" & iMonat + 1))
            Else
                sFFAMIS = -999

            End If

            ffi(iMonat) = System.Math.Round(sFFAMIS, 1)
            ffi(12) = ffi(12) + ffi(iMonat)

            iMonat = CShort(iMonat + 1)
            If iMonat < 12 Then GoTo FF7
            ffi(12) = ffi(12) / 12
            If Array.IndexOf(ffi, -999.0F, 0, 12) >= 0 Then ffi(12) = -999
            NStatFFFlag = 99

        Catch ex1

            ' Any exception while loading or computing marks all thirteen values, months and
            ' annual mean, as missing before calling zonalmean_ff.
            For iMonat = 0 To 12
                ffi(iMonat) = -999
            Next
            NStatFFFlag = 0
            zonalmean_ff()

        End Try
        ' Reached after the direct path or the Catch block; restores Period_Adaption if a rerun
        ' switched it.
        If bFlagPeriodChanged = True Then
            Period_Adaption = 0
            Exit Sub
        End If
        Exit Sub
before:
        ' No-data exit, reached only from the 3000 km step. It fills the same missing values as
        ' the Catch block and also resets Period_Adaption if it was switched.
        For iMonat = 0 To 12
            ffi(iMonat) = -999
        Next
        NStatFFFlag = 0
        zonalmean_ff()
        If bFlagPeriodChanged = True Then Period_Adaption = 0

    End Sub
#End Region

End Module
