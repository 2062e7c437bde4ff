Option Strict Off
Option Explicit On 
Imports System.Math

Partial Module InterPolation
	'*****************************************************************
	'*                                        21.03.2007             *
	'*  Routine zur Bestimmung der Region waehrend der Mission       *
	'*####################################################
	'#### CH-Zusatz: Routine zur Bestimmung der Region ####

	Function GetLage(ByVal Lokalt As Object, ByVal alti As Object) As Integer

		' Only alti comes from the caller. The cases near Switzerland read the module-level
		' latitude, longitude, LaKoX and LaKoY. A Lokalt outside 0..13 matches no case and returns
		' 0.
		Select Case Lokalt

			Case 0 'Schweiz generell (ausserhalb LKW fuer Clear sky etc.)
				Return 0
			Case 1 'Schweiz generell (ausserhalb LKW fìr Cloudy)
				'09.01.2008. Abfrage: Hoehe > 1000 m
				If alti > 1000 Then
					Return 3 'Cirrus cloudlayers [17]
				Else
					Return 0 'Stratus cloudlayers [1]
				End If
			Case 2 'Schweiz generell (ausserhalb LKW)
				'09.01.2008. Abfrage: Hoehe > 1000m.
				If alti > 1000 Then
					Return 10 'Cirrus cloudlayers in Winterrain Parameterization [17]
				Else
					Return 3 'Stratus cloudlayers in Mittelland Parameterization [1]
				End If
				'# 3 Lagen CH
			Case 3
				Return 4 ' Letzte Nowcast CH Karte
				'## 1 Lagen CH
			Case 4
				Return 5 ' 'Schweiz/Mittelland' aus nowcast CH
				'## 4 Lagen CH
			Case 5
				'25.09.2012
				If 0 = NearCH(longitude, latitude) Then
					' Situation ausserhalb LKW und weit weg. Neu: Wieder auf Mittelland gegangen (anstatt Winterrain)
					Return 1 'Stratus cloudlayers in Mittelland Parameterization [1]
				Else
					'Situation ausserhalb LKW aber nahe bei CH. 
					If 0 <> InOutCH(LaKoX, LaKoY) Then
						' With InOutCH nonzero, only points south of 46.5 and east of 8.5 get the
						' separate code. All others fall back to the same code as the far case.
						If latitude < 46.5 And longitude > 8.5 Then
							Return 6 'No special CH area
						Else
							Return 1 'Stratus cloudlayers in Mittelland Parameterization [1]
						End If
					Else
						Return 1 'Stratus cloudlayers in Mittelland Parameterization [1]
					End If
				End If
				'## 25.03.2013
			Case 6
				'25.09.2012
				If 0 = NearCH(longitude, latitude) Then
					' Situation ausserhalb LKW und weit weg. Neu: Wieder auf Mittelland gegangen (anstatt Winterrain)
					Return 8 'Stratus cloudlayers in Winterrain Parameterization [17]
				Else
					'Situation ausserhalb LKW aber nahe bei CH. 
					If 0 <> InOutCH(LaKoX, LaKoY) Then
						If latitude < 46.5 And longitude > 8.5 Then
							Return 9 'No special CH area
						Else
							Return 8 'Stratus cloudlayers in Winterrain Parameterization [17]
						End If
					Else
						Return 8 'Stratus cloudlayers in Winterrain Parameterization [17]
					End If
				End If
				'# 
			Case 7
				'09.01.2008 Abfrage: Alti < 1000
				If alti < 1000 Then
					Return 2 'Wintertal Nowcast cloudlayers [11]
				Else
					Return 0 'Stratus cloudlayers [1]
				End If
				'#
			Case 8
				'09.11.2011
				Return 0 'Stratus cloudlayers [1]
				'#
			Case 9
				'25.09.2012
				If 0 = NearCH(longitude, latitude) Then
					' Situation ausserhalb LKW und weit weg.
					Return 2 'Stratus cloudlayers in Mittelland Wintertal Nowcast [10]
				Else
					'Situation ausserhalb LKW aber nahe bei CH. 
					If 0 <> InOutCH(LaKoX, LaKoY) Then
						If latitude < 46.5 And longitude > 8.5 Then
							Return 7	'West-Schweiz no Fog/No Fall Nowcast cloudlayers [12]
						Else
							Return 2 'Stratus cloudlayers in Mittelland Wintertal Nowcast [10]
						End If
					Else
						Return 2 'Stratus cloudlayers in Mittelland Wintertal Nowcast [10]
					End If
				End If
				'#
			Case 10
				'09.01.2008 Abfrage: Alti < 1000m
				If alti < 1000 Then
					Return 2 'Wintertal Nowcast cloudlayers [11]
				Else
					Return 0 'Stratus cloudlayers [1]
				End If
				'#
			Case 11
				'25.09.2012
				If 0 = NearCH(longitude, latitude) Then
					' Situation ausserhalb LKW und weit weg. Neu: Wieder auf Mittelland gegangen (anstatt Winterrain)
					Return 1 'Stratus cloudlayers in Mittelland Parameterization [1]
				Else
					'Situation ausserhalb LKW aber nahe bei CH. 
					If 0 <> InOutCH(LaKoX, LaKoY) Then
						If latitude < 46.5 And longitude > 8.5 Then
							Return 6 'No special CH area
						Else
							Return 1 'Stratus cloudlayers in Mittelland Parameterization [1]
						End If
					Else
						Return 1 'Stratus cloudlayers in Mittelland Parameterization [1]
					End If
				End If
				'#
			Case 12
				'25.09.2012
				If 0 = NearCH(longitude, latitude) Then
					' Situation ausserhalb LKW und weit weg.
					Return 8	'West-Schweiz no Fog/No Fall Nowcast cloudlayers [12]
				Else
					'Situation ausserhalb LKW aber nahe bei CH. 
					If 0 <> InOutCH(LaKoX, LaKoY) Then
						If latitude < 46.5 And longitude > 8.5 Then
							Return 9 'Stratus cloudlayers in Winterrain Parameterization [17]
						Else
							Return 8	'West-Schweiz no Fog/No Fall Nowcast cloudlayers [12]
						End If
					Else
						Return 8	'West-Schweiz no Fog/No Fall Nowcast cloudlayers [12]
					End If
				End If
				'#
			Case 13
				Return 0 'Stratus cloudlayers [1]
				'#
		End Select
	End Function

	'*****************************************************************
	'*                                        21.03.2007             *
	'*  Routine zur Bestimmung der Region waehrend der Mission       *
	'#####  Entscheidung fuer Nowcast-Karte #########

	Function GetLageF(ByVal Lokalt As Object, ByVal alti As Object) As Integer

		' A Lokalt outside 0..13 matches no case and returns 0.
		Select Case Lokalt

			Case 0 'Schweiz generell (ausserhalb LKW fuer Clear sky etc.)
				Return 1
			Case 1 ' no Fog CH
				Return 0
			Case 2 ' Few Low clouds CH
				Return 1
			Case 3 ' Stratus align CH 0: < 1000 / 1: 1000-2000 / 2: > 2000
				Return 2


				'## 1 Lagen CH
			Case 4
				Return 0 ' 'Schweiz/Mittelland' aus nowcast CH
				'## 4 Lagen CH
			Case 5
				Return 1 ' Nowcast von CH
				'## 25.03.2013
			Case 6
				Return 1
			Case 7
				Return 1
				'# 
			Case 8
				Return 1
				'09.11.2011
			Case 9
				Return 1
				'#
			Case 10
				Return 1
				'#
			Case 11
				Return 1
				'#
			Case 12
				Return 1
				'#
			Case 13	' Deep Foehn Cases
				GetLageF = 2
				If alti > 2000 Then
					GetLageF = 3
				ElseIf alti > 1000 Then
					GetLageF = 2
				End If
				'#
		End Select
	End Function

	'*****************************************************************
	'*                                        20.03.2007             *
	'*  Routine zur Bestimmung der Region waehrend der Mission       *
	'*####################################################

	Sub MNRegion()

		Dim rec, ColumnA, ColumnB, LineNr As Object
		Dim FileDat As Object
		Dim regindex(9) As Short
		If latitude < 70 And latitude > -70 Then

			' Maps latitude to a 1-degree row numbered from the north: latitude 45.3 gives
			' -Fix(-24.7)+1 = 25. Inside the open range -70..70 this stays within 1..140.
			LineNr = -Fix(latitude - 70) + 1
			If LineNr < 1 Then LineNr = 1

			If LineNr > 140 Then LineNr = 140

			ColumnA = Fix((longitude + 180) / 10) + 1

			' Each row holds 36 records of 10 degrees longitude each. Latitude 45.3 and longitude
			' 8.5 give (25-1)*36+19 = 883. Longitude must stay below 180, or ColumnA reaches 37
			' and the record falls in the next row.
			rec = (LineNr - 1) * 36 + ColumnA

			' Picks the 1-degree cell inside the 10-degree record: longitude 8.5 gives 188 Mod 10
			' = 8.
			ColumnB = Fix(longitude + 180) Mod 10

			FileDat = FreeFile()

			Try

				' Record length 20 matches regindex, which holds ten 2-byte Short values per
				' record.
				FileOpen(FileDat, datadir + "KliZo.rdm", OpenMode.Random, OpenAccess.Read, , 20)

				FileGet(FileDat, regindex, rec)
				FileClose(FileDat)

			Catch e As Exception
				FileClose(FileDat)

				' Only the message is carried over; the original exception type and stack trace
				' are not.
				Throw New Exception(e.Message)

			End Try

			MNReg = regindex(ColumnB)

		Else

			' Beyond 70 degrees no file is read and region 102 is set.
			MNReg = 102

		End If

		'#### end Routine MNReg####
	End Sub

	'******************************************************************
	'*                                        20.03.2007              *
	'*  Routine zur Bestimmung der Zonen Mittelwerte der Tropopausen- *
	'*  temperatur waehrend der Mission: January - December          *
	'*####################################################

	Public Sub ZonalMean_TT()
		Dim Datateil, I, J, LineNr As Short
		Dim NReadOut As Single
		Datateil = FreeFile()

		' tti(12) accumulates the twelve months and is divided by 12 at the end, so it must start
		' at zero.
		tti(12) = 0

		' Latitude falls into 5-degree bands 0..35: latitude 45.3 gives Floor(135.3/5) = 27. Only
		' latitude 90 gives 36, which is folded into the last band.
		LineNr = Math.Floor((latitude + 90) / 5)
		If LineNr = 36 Then LineNr = 35
		Try
			'###zonal mean CMAM low TT values###
			If altitude < 50 Then

				FileOpen(Datateil, datadir + "zonalmean_low_tt.txt", OpenMode.Input)
				' The file holds 12 months of 36 bands, read in order. Every value is read so the
				' next month starts at the right place. Fewer than 432 values end in an exception.
				For I = 0 To 11
					For J = 0 To 35
						Input(Datateil, NReadOut)
						If J = LineNr Then tti(I) = NReadOut
					Next J
					tti(12) = tti(12) + tti(I)
				Next I

				FileClose(Datateil)

			Else
				'###zonal mean HALOE high TT values### 50 < altitude < 200
				FileOpen(Datateil, datadir + "zonalmean_high_tt.txt", OpenMode.Input)
				LineNr = Math.Floor((latitude + 90) / 5)
				If LineNr = 36 Then LineNr = 35
				For I = 0 To 11
					For J = 0 To 35
						Input(Datateil, NReadOut)
						If J = LineNr Then tti(I) = NReadOut
					Next J
					'> 200 mittlere Differenz um -4/km (von allen Stationen 10-200km)
					If altitude > 200 Then tti(I) = tti(I) - (altitude - 200) * 0.004
					' Above altitude 200 each month is already lowered by (altitude - 200) *
					' 0.004, e.g. by 4 at altitude 1200, so the annual mean carries the same
					' shift.
					tti(12) = tti(12) + tti(I)
				Next I

				FileClose(Datateil)

			End If

			tti(12) = tti(12) / 12
			NotPossFlag = 0

		Catch e As Exception

			FileClose(Datateil)
			' Months are marked -999 as unavailable before the exception is rethrown.
			For I = 0 To 11
				tti(I) = -999
			Next I
			Throw New Exception(e.Message)

		End Try

	End Sub

	'******************************************************************
	'*                                       20.03.2007               *
	'*  Routine zur Bestimmung der Zonen Mittelwerte der geometr.     *
	'*  Hoehe waehrend der Mission: January - December                *
	'*####################################################

	Public Sub ZonalMean_GH()
		Dim Datateil As Short = CShort(FreeFile())
		Dim ALI As Single
		Dim BinE, BinZ, LineNr As Short

		ghi(12) = 0

		LineNr = Math.Floor((latitude + 90) / 5)
		If LineNr = 36 Then LineNr = 35

		Try

			'###zonal mean CMAM low GH values###

			If altitude < 50 Then

				FileOpen(Datateil, datadir + "zonalmean_low_gh.txt", OpenMode.Input)

				For BinE = 0 To 11

					For BinZ = 0 To 35

						Input(Datateil, ALI)

						If BinZ = LineNr Then ghi(BinE) = ALI

					Next BinZ

					' A value at or below -100 marks a missing month. Once ghi(12) is -999 it
					' stays so for the rest of the loop, so one missing month spoils the annual
					' mean.
					If ghi(BinE) > -100 And ghi(12) > -100 Then

						ghi(12) = ghi(12) + ghi(BinE)

					Else

						ghi(12) = -999

					End If

				Next BinE

				FileClose(Datateil)

				'###zonal mean HALOE high GH values###

			Else

				FileOpen(Datateil, datadir + "zonalmean_high_gh.txt", OpenMode.Input)

				For BinE = 0 To 11

					For BinZ = 0 To 35

						Input(Datateil, ALI)

						If BinZ = LineNr Then ghi(BinE) = ALI

					Next BinZ

					If ghi(BinE) > -100 And ghi(12) > -100 Then
						ghi(12) = ghi(12) + ghi(BinE)
					Else
						ghi(12) = -999
					End If

				Next BinE

				FileClose(Datateil)

			End If

			If ghi(12) > -100 Then

				ghi(12) = ghi(12) / 12
				NotPossFlag = 0

			Else

				' Any missing month blanks all twelve months and sets NotPossFlag to -1.
				For BinE = 0 To 11
					ghi(BinE) = -999
				Next BinE
				NotPossFlag = -1

			End If

		Catch e As Exception

			FileClose(Datateil)
			For BinE = 0 To 11
				ghi(BinE) = -999
			Next BinE
			Throw New Exception(e.Message)

		End Try

	End Sub

End Module
