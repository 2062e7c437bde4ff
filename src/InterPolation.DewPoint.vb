' Monthly mean dewpoint for the site is interpolated from station tables in an OLE DB database,
' and relative humidity is derived from it. Both tables are read once into in-memory DataTables,
' and all later selection runs through DataTable.Select. A latitude/longitude box around the site
' is widened step by step until enough rows are found. Each row gets a height-adjusted distance,
' and stations inside the search radius are kept. The nearest stations, at most six, are then
' combined with inverse-distance weights month by month, or a station within 1 km is copied
' directly. Relative humidity comes from tdi and tti, so tti must hold the monthly temperatures
' before the call.
Option Strict Off
Option Explicit On
Partial Module InterPolation

	'********************************************************************
	'
	'**NAME:   Subroutine TdInterPolGeo
	'
	'**   Interpolates monthly mean dewpoint tdi(0..11) and its annual mean tdi(12)
	'     from the station values of the dewpoint table
	'
	'**Calling sequence: Call TdInterPolGeo
	'                    (Input parameters are the global parameters
	'                     in globaldefinitions.vb)
	'
	'**Output parameters:  Global parameters defined in globaldefinitions.vb:
	'
	' Name            variable type    description
	' tdi             single           dewpoint (0..11 monthly, 12 annual mean)
	' rhi             single           relative humidity
	' NotPossFlag     short            error flag
	' NStatTdFlag     short            number of stations used for td
	'                                  (99: data of one station closer than 1 km)
	'
	'**Method:  - Selects all stations within 200 km
	'             (and if too few within 300, 500, 1000, 2000 or 3000 km)
	'           - Uses the values of a station closer than 1 km directly
	'           - Otherwise weights the nearest (at most 6) stations with
	'             (1 - d/dMax)^2 / (d/dMax)^2, where dMax is the search radius,
	'             corrected for the height difference to the site
	'
	'**********************************************************************************************

	Public Sub TdInterPolGeo()

		' Declaration of local variables
		Dim k_RaobToKd As Single
		Dim TdSip As Single
		Dim d As Short
		Dim clonraob As Single
		Dim clon As Single
		Dim clat2 As Single
		Dim clatgc As Single
		Dim M As Short
		Dim LonLimmit As Single
		Dim dSip As Single
		Dim Wstation As Single
		Dim Wtot As Single
		Dim latFactor As Single
		Dim resultrows() As DataRow
		Dim queryrows() As DataRow
		Dim elon As Short
		Dim wlon As Short
		Dim lonraobrad As Single
		Dim KK As Short
		Dim I As Short
		Dim nlat As Short
		Dim slat As Short
		Dim LatRad2 As Single
		Dim sqlquerystring As String
		Dim currentMonth As Short
		Dim NStatDFlag As Short
		Dim nearestDist As Single
		Dim NCOUNT As Short
		Dim WSUM As Single
		Dim searchleveldist As Single
		Dim slonraob As Single
		Dim slon As Single
		Dim slat2 As Single
		Dim slatgc As Single
		Dim dminstat As Single
		Dim currentdF As Single
		' Candidate arrays have 121 slots and are filled compactly from index 0, in the order rows
		' are met; NStatDFlag counts the filled slots.
		Dim stationAlti(120) As Short
		Dim nameSip(120) As String
		Dim latraob2(120) As Single
		Dim altraob2(120) As Short
		Dim distarr(120) As Single
		Dim lonraob2(120) As Single
		Dim nameN2(120) As String
		' These arrays hold the stations finally used, sorted by distance when more than five were
		' found and capped at six entries.
		Dim dN2(6) As Single
		Dim latSip(6) As Single
		Dim ClimAlti(120) As Short
		Dim lon(6) As Single
		Dim locdb(6) As Single
		Dim taraob2(120) As Single
		Dim relarr(120) As Single
		Dim dGCPoint As Single
		' Holds one month's value for each used station; six slots match the cap of six stations.
		Dim stationTd(5) As Single
		Dim dbfileandpath As String
		Dim connectstring As String
		Dim selectstring As String
		Dim sortorder As String
		Dim databaseconnection As OleDb.OleDbConnection
		Dim dewpointquery As Object
		Dim dewpointcommand As OleDb.OleDbDataAdapter
		Dim stationcommand As OleDb.OleDbDataAdapter
		Dim dewpointdataset As Object
		Dim stationdataset As Object
		Dim stationIndex As Short
		Dim sortedDist() As Single
		Dim sortedNames() As String

		'----------------------------------------------------------------------------------------------

		'--- Connect and open dat2005pwv.mdb
		dbfileandpath = datadir + "dat2005pwv.mdb"
		connectstring = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" + dbfileandpath + ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"

		NotPossFlag = 0

		Try
			' The connection is only needed to fill the two tables; it is closed before any
			' computation.
			databaseconnection = New OleDb.OleDbConnection(connectstring)
			databaseconnection.Open()

			'Get all available information on dewpoint stations from database
			If Period_Adaption = 1 Then
				' Period_Adaption = 1 selects one dewpoint table and any other value the other;
				' both must provide wmonr, lat, lon, alt and td1 to td12.
				sqlquerystring = "SELECT * FROM dewpoint_9605"
			Else
				sqlquerystring = "SELECT * FROM dewpoint_6190"
			End If
			dewpointcommand = New OleDb.OleDbDataAdapter(sqlquerystring, databaseconnection)
			' Declared As Object, so the Select calls below are late-bound, which Option Strict
			' Off permits.
			dewpointdataset = New DataTable("data")
			dewpointcommand.Fill(dewpointdataset)

			'Get all available information on stations from database
			sqlquerystring = "SELECT * FROM mn60_stations"
			stationcommand = New OleDb.OleDbDataAdapter(sqlquerystring, databaseconnection)
			stationdataset = New DataTable("stations")
			stationcommand.Fill(stationdataset)

			'and close valid connection to database
			databaseconnection.Close()

			'----------------------------------------------------------------------------------------------

			'****** FIRST SELECTION: search radius 200 km, widened until more than 10 stations are found
			tdi(12) = 0
			'Radius for searching stations in first instance
			searchleveldist = 200
			'Region for selection of potential stations
			slat = System.Math.Round(latitude - 2, 0)
			nlat = System.Math.Round(latitude + 2, 0)

			' The longitude half-width grows with 1/cos(latitude) so the box spans about the same
			' distance east-west; at latitude 60 it is 2/0.5 = 4 degrees. Near the poles, where
			' cos is at most 0.01, it is fixed at 179.
			If System.Math.Cos(latrad) > 0.01 Then
				LonLimmit = System.Math.Round(2 / System.Math.Cos(latrad), 0)
				If LonLimmit > 179 Then LonLimmit = 179
			Else
				LonLimmit = 179
			End If

			wlon = System.Math.Round(longitude - LonLimmit, 0)
			elon = System.Math.Round(longitude + LonLimmit, 0)
			If elon > 180 Then elon = elon - 360
			If wlon < -180 Then wlon = wlon + 360

			' When elon wrapped past 180 (or wlon past -180) it becomes smaller than wlon, so the
			' longitude band is taken as an OR across the dateline. For example, longitude 179
			' with limit 4 gives wlon 175 and elon -177.
			If wlon > elon Then
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and (lon > " & wlon & " or lon < " & elon & ")"
			Else
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and lon > " & wlon & " and lon < " & elon
			End If
			selectstring = dewpointquery
			' Descending station number sets the order in which rows are examined, which decides
			' which station within 1 km is met first.
			sortorder = "wmonr DESC"
			queryrows = dewpointdataset.Select(selectstring, sortorder, DataViewRowState.CurrentRows)

			' Zero or one row jumps straight to the 500 km box, more than ten go to the distance
			' step, and two to ten fall through into the 300 km box.
			If queryrows.Length <= 1 Then GoTo block500
			If queryrows.Length > 10 Then GoTo block_end

' Each later block repeats the 200 km step with a half-width of radius/100 degrees, e.g. ±3
' degrees for 300 km. Since one degree of latitude spans more than 100 km, the box is a little
' larger than the radius it is paired with.
block300:
			'------------------------------------------------------------------------------------------
			searchleveldist = 300
			slat = System.Math.Round(latitude - 3, 0)
			nlat = System.Math.Round(latitude + 3, 0)

			If System.Math.Cos(latrad) > 0.01 Then
				LonLimmit = System.Math.Round(3 / System.Math.Cos(latrad), 0)
				If LonLimmit > 179 Then LonLimmit = 179
			Else
				LonLimmit = 179
			End If

			wlon = System.Math.Round(longitude - LonLimmit, 0)
			elon = System.Math.Round(longitude + LonLimmit, 0)
			If elon > 180 Then elon = elon - 360
			If wlon < -180 Then wlon = wlon + 360

			If wlon > elon Then
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and (lon > " & wlon & " or lon < " & elon & ")"
			Else
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and lon > " & wlon & " and lon < " & elon
			End If
			selectstring = dewpointquery
			sortorder = "wmonr DESC"
			queryrows = dewpointdataset.Select(selectstring, sortorder, DataViewRowState.CurrentRows)

			If queryrows.Length > 10 Then GoTo block_end

block500:
			'------------------------------------------------------------------------------------------
			searchleveldist = 500
			slat = System.Math.Round(latitude - 5, 0)
			nlat = System.Math.Round(latitude + 5, 0)

			If System.Math.Cos(latrad) > 0.01 Then
				LonLimmit = System.Math.Round(5 / System.Math.Cos(latrad), 0)
				If LonLimmit > 179 Then LonLimmit = 179
			Else
				LonLimmit = 179
			End If

			wlon = System.Math.Round(longitude - LonLimmit, 0)
			elon = System.Math.Round(longitude + LonLimmit, 0)
			If elon > 180 Then elon = elon - 360
			If wlon < -180 Then wlon = wlon + 360

			If wlon > elon Then
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and (lon > " & wlon & " or lon < " & elon & ")"
			Else
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and lon > " & wlon & " and lon < " & elon
			End If
			selectstring = dewpointquery
			sortorder = "wmonr DESC"
			queryrows = dewpointdataset.Select(selectstring, sortorder, DataViewRowState.CurrentRows)

			If queryrows.Length > 10 Then GoTo block_end

block1000:
			'------------------------------------------------------------------------------------------
			searchleveldist = 1000
			slat = System.Math.Round(latitude - 10, 0)
			nlat = System.Math.Round(latitude + 10, 0)

			If System.Math.Cos(latrad) > 0.01 Then
				LonLimmit = System.Math.Round(10 / System.Math.Cos(latrad), 0)
				If LonLimmit > 179 Then LonLimmit = 179
			Else
				LonLimmit = 179
			End If

			wlon = System.Math.Round(longitude - LonLimmit, 0)
			elon = System.Math.Round(longitude + LonLimmit, 0)
			If elon > 180 Then elon = elon - 360
			If wlon < -180 Then wlon = wlon + 360

			If wlon > elon Then
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and (lon > " & wlon & " or lon < " & elon & ")"
			Else
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and lon > " & wlon & " and lon < " & elon
			End If
			selectstring = dewpointquery
			sortorder = "wmonr DESC"
			queryrows = dewpointdataset.Select(selectstring, sortorder, DataViewRowState.CurrentRows)

			If queryrows.Length > 10 Then GoTo block_end

block2000:
			'------------------------------------------------------------------------------------------
			searchleveldist = 2000
			slat = System.Math.Round(latitude - 20, 0)
			nlat = System.Math.Round(latitude + 20, 0)

			If System.Math.Cos(latrad) > 0.01 Then
				LonLimmit = System.Math.Round(20 / System.Math.Cos(latrad), 0)
				If LonLimmit > 179 Then LonLimmit = 179
			Else
				LonLimmit = 179
			End If

			wlon = System.Math.Round(longitude - LonLimmit, 0)
			elon = System.Math.Round(longitude + LonLimmit, 0)
			If elon > 180 Then elon = elon - 360
			If wlon < -180 Then wlon = wlon + 360

			If wlon > elon Then
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and (lon > " & wlon & " or lon < " & elon & ")"
			Else
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and lon > " & wlon & " and lon < " & elon
			End If
			selectstring = dewpointquery
			sortorder = "wmonr DESC"
			queryrows = dewpointdataset.Select(selectstring, sortorder, DataViewRowState.CurrentRows)

			If queryrows.Length > 10 Then GoTo block_end

' The 3000 km box is the last one and always falls through to the distance step, whatever number
' of rows it returns.
block3000:
			'------------------------------------------------------------------------------------------
			searchleveldist = 3000
			slat = System.Math.Round(latitude - 30, 0)
			nlat = System.Math.Round(latitude + 30, 0)

			If System.Math.Cos(latrad) > 0.01 Then
				LonLimmit = System.Math.Round(30 / System.Math.Cos(latrad), 0)
				If LonLimmit > 179 Then LonLimmit = 179
			Else
				LonLimmit = 179
			End If

			wlon = System.Math.Round(longitude - LonLimmit, 0)
			elon = System.Math.Round(longitude + LonLimmit, 0)
			If elon > 180 Then elon = elon - 360
			If wlon < -180 Then wlon = wlon + 360

			If wlon > elon Then
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and (lon > " & wlon & " or lon < " & elon & ")"
			Else
				dewpointquery = "lat > " & slat & " and lat < " & nlat & " and lon > " & wlon & " and lon < " & elon
			End If
			selectstring = dewpointquery
			sortorder = "wmonr DESC"
			queryrows = dewpointdataset.Select(selectstring, sortorder, DataViewRowState.CurrentRows)

' This step can be entered again from the Select Case jumps below, each time with the wider box
' and radius set by the block that ran last.
block_end:
			'------------------------------------------------------------------------------------------

			'Find distance from site to the selected stations
			NStatDFlag = 0
			If queryrows.Length > 0 Then
				Dim KCOUNT As Integer
				KCOUNT = -1
				Do While Not KCOUNT = queryrows.Length - 1
					KCOUNT = KCOUNT + 1
					' Rows with a null in column 4 are not evaluated for distance and keep TdSip at
					' -999, so neither test below takes them.
					TdSip = -999
					If Not IsDBNull(queryrows(KCOUNT).Item(4)) Then

						' DGTORD converts degrees to radians; latrad and lonrad are the site
						' position already in radians.
						LatRad2 = DGTORD * CSng(queryrows(KCOUNT).Item("lat"))

						'calculate distance between site and station
						lonraobrad = DGTORD * CSng(queryrows(KCOUNT).Item("lon"))  'changed to radiant
						slonraob = System.Math.Sin(lonraobrad)
						clonraob = System.Math.Cos(lonraobrad)
						slon = System.Math.Sin(lonrad)
						clon = System.Math.Cos(lonrad)
						slat2 = System.Math.Sin(LatRad2)
						clat2 = System.Math.Cos(LatRad2)
						slatgc = System.Math.Sin(latrad)
						clatgc = System.Math.Cos(latrad)
						' Straight-line chord between the two points on a unit sphere from their
						' Cartesian components; 2*asin(chord/2) turns it into the central angle.
						' For two points a quarter circle apart the chord is sqrt(2) and the angle
						' pi/2.
						dSip = System.Math.Sqrt((clat2 * slonraob - clatgc * slon) ^ 2 + _
							(clat2 * clonraob - clatgc * clon) ^ 2 + _
							(slat2 - slatgc) ^ 2)
						dGCPoint = (2 * System.Math.Asin(dSip / 2))

						If dGCPoint < 0 Then dGCPoint = -dGCPoint
						If dGCPoint > System.Math.PI / 2 Then dGCPoint = dGCPoint - System.Math.PI / 2

						'Berücksichtigung des Höhenunterschieds
						latFactor = 1 + 0.3 * System.Math.Abs(latrad - LatRad2) * RDTODG * (1 + (slat2 + slatgc) / 2)
						' The arc is turned into kilometres with radius 6378, and the height
						' difference enters at 0.4 per unit. With factor 1, 10 km apart and a
						' height difference of 100, the result is sqrt(100 + 1600), about 41.2.
						k_RaobToKd = latFactor * System.Math.Sqrt(System.Math.Pow(dGCPoint * 6378, 2) + (0.4 * (queryrows(KCOUNT).Item("alt") - altitude)) ^ 2)

						If k_RaobToKd < searchleveldist Then
							TdSip = queryrows(KCOUNT).Item("td3")           '--- Td value of station
						End If
					End If

					' A station at most 1 distance unit away ends the search at once: it is stored
					' in slot 0 and every other candidate is discarded.
					If k_RaobToKd <= 1 And TdSip > -990 Then
						nameN2(0) = CStr(queryrows(KCOUNT).Item("wmonr"))       'Stationsname
						dN2(0) = k_RaobToKd                         'abstand
						latSip(0) = queryrows(KCOUNT).Item("lat")           'lat-wert
						ClimAlti(0) = queryrows(KCOUNT).Item("alt")          'höhe
						lon(0) = queryrows(KCOUNT).Item("lon")           'lon-wert
						NStatDFlag = 1
						GoTo block_choose
					ElseIf k_RaobToKd < searchleveldist And TdSip > -990 Then 'Sip suitable for interpolation?
						NStatDFlag = NStatDFlag + 1
						nameSip(NStatDFlag - 1) = CStr(queryrows(KCOUNT).Item("wmonr"))       'name
						distarr(NStatDFlag - 1) = k_RaobToKd                         'abstand
						latraob2(NStatDFlag - 1) = queryrows(KCOUNT).Item("lat")           'lat-wert
						altraob2(NStatDFlag - 1) = queryrows(KCOUNT).Item("alt")          'höhe
						lonraob2(NStatDFlag - 1) = queryrows(KCOUNT).Item("lon")           'lon-wert
					End If
				Loop
			End If
			' With no candidate the next larger box is tried; Case 200 To 300 covers both of the
			' first radii. After 3000 km the error path is taken.
			If NStatDFlag = 0 Then
				Select Case searchleveldist
					Case 200 To 300
						GoTo block500
					Case 500
						GoTo block1000
					Case 1000
						GoTo block2000
					Case 2000
						GoTo block3000
					Case 3000
						' no station found: error values
						GoTo block1999
				End Select
			End If
			' One or two candidates trigger a wider search only at 200 and 300 km; from 500 km on
			' they are accepted as they are.
			If NStatDFlag < 3 Then
				Select Case searchleveldist
					Case 200
						GoTo block300
					Case 300
						GoTo block500
				End Select
			End If

			'------------------------------------------------------------------------------------------

			'Sort the stations by distance and keep the heights with them
			If NStatDFlag > 5 Then
				ReDim sortedDist(NStatDFlag - 1)
				ReDim sortedNames(NStatDFlag - 1)
				Array.Copy(distarr, sortedDist, NStatDFlag)
				Array.Copy(nameSip, sortedNames, NStatDFlag)
				Array.Sort(sortedDist, sortedNames)

				For KK = 0 To NStatDFlag - 1
					' IndexOf returns the first match, so two candidates with the same station
					' number would both take the height of the first.
					stationIndex = Array.IndexOf(nameSip, sortedNames(KK))
					ClimAlti(KK) = altraob2(stationIndex)
				Next KK
				' The cap is applied after the heights are copied, so only the six nearest reach
				' dN2 and nameN2.
				If NStatDFlag > 6 Then
					NStatDFlag = 6
				End If
				Array.Copy(sortedDist, dN2, NStatDFlag)
				Array.Copy(sortedNames, nameN2, NStatDFlag)
			ElseIf NStatDFlag > 0 Then
				' With five or fewer candidates the found order is kept unsorted.
				Array.Copy(distarr, dN2, NStatDFlag)
				Array.Copy(nameSip, nameN2, NStatDFlag)
				Array.Copy(altraob2, ClimAlti, NStatDFlag)
			End If

			'------------------------------------------------------------------------------------------

			'Step2: get data for surface stations
			For KK = 0 To NStatDFlag - 1
				selectstring = "wmonr =" & nameN2(KK)
				sortorder = "wmonr DESC"
				resultrows = stationdataset.Select(selectstring, sortorder, DataViewRowState.CurrentRows)
				If resultrows.Length > 0 Then
					locdb(KK) = resultrows(0).Item("Lokaldb")
				End If
			Next KK

			currentMonth = 0
block3030:
			'------------------------------------------------------------------------------------------
			M = 0 : Wtot = 0
			For I = 0 To NStatDFlag - 1
				stationTd(I) = -999
				selectstring = "wmonr = " & nameN2(I)
				sortorder = "wmonr DESC"
				resultrows = dewpointdataset.Select(selectstring, sortorder, DataViewRowState.CurrentRows)
				If resultrows.Length > 0 Then
					stationTd(I) = resultrows(0).Item("td" & (currentMonth + 1))
				Else
					stationTd(I) = -999
				End If

				' Weight w = d/R gives (1-w)^2/w^2. With R = 500, a station at 100 gets 0.64/0.04
				' = 16 and one at 250 gets 1. Values of -100 or below count as missing, and a
				' distance of zero is skipped.
				Wstation = dN2(I) / searchleveldist

				If stationTd(I) > -100 And Wstation > 0.0 Then
					Wtot = Wtot + (1 - Wstation) ^ 2 / Wstation ^ 2
				End If

			Next I

			'smallest height difference among the nearest stations
			dminstat = 2000
			nearestDist = 10000
			For KK = 0 To NStatDFlag - 1
				' NearestStationTa(KK) is written only when station KK is nearer than all stations
				' before it. nearestDist ends as the smallest positive distance.
				If dN2(KK) > 0 And dN2(KK) < nearestDist Then
					nearestDist = dN2(KK)
					globaldefinitions.NearestStationTa(KK) = nameN2(KK)
				End If
			Next KK
			globaldefinitions.nearestTa = nearestDist

			For KK = 0 To NStatDFlag - 1
				' dminstat becomes the smallest signed height difference of the site above the
				' stations that lie within 1.5 times the nearest distance.
				If dN2(KK) < nearestDist * 1.5 AndAlso altitude - ClimAlti(KK) < dminstat Then
					dminstat = altitude - ClimAlti(KK)
				End If
			Next KK
			WSUM = 0 : d = 0
			For KK = 0 To NStatDFlag - 1
				Wstation = dN2(KK) / searchleveldist
				If stationTd(KK) > -100 And Wstation > 0.0 Then
					'weighted td, corrected for the height difference to the site
					If dminstat > 200 Then
						' If the site is more than 200 above all those stations, the steeper
						' gradient 0.005 is used, otherwise 0.002. A station with 10, height 200
						' and a site at 500 gives dminstat 300, so 10 + (200 - 500)*0.005 = 8.5.
						WSUM = WSUM + (stationTd(KK) + (ClimAlti(KK) - altitude) * 0.005) * ((1 - Wstation) ^ 2 / Wstation ^ 2)
					Else
						WSUM = WSUM + (stationTd(KK) + (ClimAlti(KK) - altitude) * 0.002) * ((1 - Wstation) ^ 2 / Wstation ^ 2)
					End If
				End If
			Next KK

			' A valid value above -80 from a first station below 1 replaces the weighted mean;
			' with no usable weight the month becomes -999.
			If dN2(0) < 1 And stationTd(0) > -80 Then
				currentdF = stationTd(0)
			ElseIf Wtot > 0 Then
				currentdF = WSUM / Wtot
			Else
				currentdF = -999
			End If
			tdi(currentMonth) = System.Math.Round(currentdF, 1)

			NCOUNT = NStatDFlag
			rhi(currentMonth) = mathfunc.rhcalc(tdi(currentMonth), tti(currentMonth))
			' Months are summed here, including any -999 values; the check after the loop makes
			' the annual mean -999 if any month holds exactly -999.
			tdi(12) = tdi(12) + tdi(currentMonth)
			currentMonth = currentMonth + 1
			If currentMonth <= 11 Then GoTo block3030

			tdi(12) = tdi(12) / 12
			If Array.IndexOf(tdi, -999.0F, 0, 12) >= 0 Then tdi(12) = -999
			rhi(12) = mathfunc.rhcalc(tdi(12), tti(12))
			' On this path NStatTdFlag holds the number of stations used, at most six, and the
			' routine returns without reaching final2.
			NStatTdFlag = NStatDFlag
			Exit Sub

block_choose:
			'------------------------------------------------------------------------------------------
			'station closer than 1 km: take its values directly
			For currentMonth = 0 To 11
				selectstring = "wmonr = " & nameN2(0)
				sortorder = "wmonr DESC"
				resultrows = dewpointdataset.Select(selectstring, sortorder, DataViewRowState.CurrentRows)
				If resultrows.Length > 0 Then
					TdSip = resultrows(0).Item("td" & (currentMonth + 1))
				Else
					TdSip = -999
				End If
				tdi(currentMonth) = System.Math.Round(TdSip, 1)
				tdi(12) = tdi(12) + tdi(currentMonth)
				rhi(currentMonth) = mathfunc.rhcalc(tdi(currentMonth), tti(currentMonth))
			Next currentMonth
			tdi(12) = tdi(12) / 12
			If Array.IndexOf(tdi, -999.0F, 0, 12) >= 0 Then tdi(12) = -999
			rhi(12) = mathfunc.rhcalc(tdi(12), tti(12))
			NStatTdFlag = 99
		Catch err As Exception
			' Any exception in loading or interpolation sets all 13 entries to -999 before
			' zonalmean_td is called.
			For currentMonth = 0 To 12
				tdi(currentMonth) = -999
				rhi(currentMonth) = -999
			Next currentMonth
			tdi(12) = -999
			rhi(12) = -999
			NStatTdFlag = 0
			zonalmean_td()
		End Try
		' The direct-copy path and the exception path both continue here, skipping the
		' missing-data block below.
		GoTo final2

block1999:
		'-------------------------------------
		'**** ALL DEWPOINTS MISSING *************
		'-------------------------------------
		For currentMonth = 0 To 12
			tdi(currentMonth) = -999
			rhi(currentMonth) = -999
		Next currentMonth

		NStatTdFlag = 0
		zonalmean_td()

final2:
		' rhi follows from tdi and tti on every path, the zonal fallbacks included.
		For currentMonth = 0 To 12
			rhi(currentMonth) = mathfunc.rhcalc(tdi(currentMonth), tti(currentMonth))
		Next currentMonth
	End Sub
End Module
