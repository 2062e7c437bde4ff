' Reads per-month zonal mean values for the current region from text files in datadir into the
' shared arrays sdi and tdi, where indexes 0 to 11 hold months and index 12 a sum or mean. It then
' derives snowlast from a random-access grid file. For latitudes at or below zero each month is
' moved six places. zonalmean_td caps its values against tti, so tti must be filled before it
' runs.
Option Strict Off
Option Explicit On

Partial Module InterPolation

	''' <summary>
	''' Reads 12 blocks of 31 records, each with three fields (f, m, value). It keeps only records
	''' whose m matches MNReg, where MNReg 102 is read as 101 and 104 as 103. Every match is added
	''' to sdi(12), and a later match in the same month overwrites the month slot.
	''' </summary>
	Public Sub zonalmean_sd()

		Dim reader As Short
		reader = FreeFile

		Dim monthi, i, k, f, m As Short
		Dim zonalValue As Single

        ' sdi(12) collects a running sum, so it must start at zero.
        sdi(12) = 0

		Try
			FileOpen(reader, datadir & "zonalmean_sd.txt", OpenMode.Input)
			For monthi = 0 To 11
                For k = 0 To 30
                    Input(reader, f)
                    Input(reader, m)
                    Input(reader, zonalValue)
                    If MNReg = 102 Then
                        If m = 101 Then

                            If latitude > 0.0# Then
                                sdi(monthi) = zonalValue
                                sdi(12) = sdi(12) + sdi(monthi)
                            Else
                                ' This shifts the month by half a year with wraparound, for
                                ' example monthi 8 gives 14, which becomes 2.
                                i = monthi + 6
                                If i > 11 Then i = i - 12
                                sdi(i) = zonalValue
                                sdi(12) = sdi(12) + sdi(i)
                            End If

                        End If
                    ElseIf MNReg = 104 Then
                        If m = 103 Then
                            If latitude > 0.0# Then
                                sdi(monthi) = zonalValue
                                sdi(12) = sdi(12) + sdi(monthi)
                            Else
                                i = monthi + 6
                                If i > 11 Then i = i - 12
                                sdi(i) = zonalValue
                                sdi(12) = sdi(12) + sdi(i)
                            End If
                        End If
                    Else
                        If m = MNReg Then
                            If latitude > 0.0# Then
                                sdi(monthi) = zonalValue
                                sdi(12) = sdi(12) + sdi(monthi)
                            Else
                                i = monthi + 6
                                If i > 11 Then i = i - 12
                                sdi(i) = zonalValue
                                sdi(12) = sdi(12) + sdi(i)
                            End If
                        End If
                    End If
                Next k
            Next monthi

            FileClose(reader)

            ' Do this with all values...
            If sdi(12) < -100.0# Then
                ' When the sum is below -100, every month is marked -999, but sdi(12) keeps the
                ' raw sum.
                For monthi = 0 To 11
                    sdi(monthi) = -999.0#
                Next monthi
            End If

        Catch ex As Exception

            FileClose(reader)

            For monthi = 0 To 11
                sdi(monthi) = -999.0#
            Next monthi
            ' Only the message is passed on, so the original exception type and stack trace are
            ' lost. The months have already been set to -999.
            Throw (New Exception(ex.Message))

        End Try
	End Sub


	''' <summary>
	''' Selects records like zonalmean_sd, except that MNReg 104 is matched directly and not read as
	''' 103. Each kept value is lowered for altitude and capped one below the matching tti month.
	''' </summary>
	Sub zonalmean_td()

        Dim reader As Short
        reader = FreeFile

        Dim monthi, i, k, f, m As Short
        Dim zonalValue As Single

        tdi(12) = 0.0#

        Try
            FileOpen(reader, datadir & "zonalmean_td.txt", OpenMode.Input)
            For monthi = 0 To 11
                For k = 0 To 30
                    Input(reader, f)
                    Input(reader, m)
                    Input(reader, zonalValue)
                    If MNReg = 102 Then
                        If m = 101 Then
                            If latitude > 0.0# Then
                                tdi(monthi) = zonalValue
                                ' Above altitude 200 the value drops by 0.004 per unit of
                                ' altitude, for example altitude 700 gives (700 - 200) * 0.004 = 2
                                ' lower.
                                If altitude > 200.0# Then _
                                    tdi(monthi) = tdi(monthi) - ((altitude - 200.0!) * 0.004)
                                If tdi(monthi) > tti(monthi) - 1.0! Then _
                                    tdi(monthi) = tti(monthi) - 1.0!
                                tdi(12) = tdi(12) + tdi(monthi)
                            Else
                                i = monthi + 6
                                If i > 11 Then i = i - 12
                                tdi(i) = zonalValue
                                If altitude > 200.0# Then _
                                    tdi(i) = tdi(i) - ((altitude - 200.0!) * 0.004)
                                If tdi(i) > tti(i) - 1.0! Then
                                    tdi(i) = tti(i) - 1.0!
                                End If
                                tdi(12) = tdi(12) + tdi(i)
                            End If
                        End If
                    Else
                        If m = MNReg Then
                            If latitude > 0.0# Then
                                tdi(monthi) = zonalValue
                                If altitude > 200.0# Then _
                                    tdi(monthi) = tdi(monthi) - ((altitude - 200.0!) * 0.004)
                                If tdi(monthi) > tti(monthi) - 1.0! Then _
                                    tdi(monthi) = tti(monthi) - 1.0!
                                tdi(12) = tdi(12) + tdi(monthi)
                            Else
                                i = monthi + 6
                                If i > 11 Then i = i - 12
                                tdi(i) = zonalValue
                                If altitude > 200.0# Then _
                                    tdi(i) = tdi(i) - ((altitude - 200.0!) * 0.004)
                                If tdi(i) > tti(i) - 1.0! Then
                                    tdi(i) = tti(i) - 1.0!
                                End If
                                tdi(12) = tdi(12) + tdi(i)
                            End If
                        End If
                    End If
                Next k
            Next monthi

            FileClose(reader)

            ' Do this with all values...
            If tdi(12) / 12.0# > -100.0# Then
                ' tdi(12) becomes a monthly mean only when that mean is above -100.
                tdi(12) = tdi(12) / 12.0#
            Else
                ' In this branch tdi(12) keeps the sum and is not turned into a mean.
                For monthi = 0 To 11
                tdi(monthi) = -999.0#
                Next monthi
            End If

        Catch ex As Exception

            FileClose(reader)

            For monthi = 0 To 11
               tdi(monthi) = -999.0#
            Next monthi
            Throw (New Exception(ex.Message))

        End Try

	End Sub

	''' <summary>
	''' Reads one row of 1093 Short values (a record length of 2186 bytes is 1093 times 2) chosen
	''' from LaKoY, and picks a cell from LaKoX. Codes 1, 2 and 3 become 200, 400 and 500, and any
	''' other code is used as it is. The result goes into the snowlast formula.
	''' </summary>
	Public Sub sia_snow()

        Dim reader As Short
        Dim os As Single
        Dim snowZoneRow(1092) As Short

        os = 0

        Dim x, y As Short

        Try
            reader = FreeFile

            FileOpen(reader, datadir & "sia_snow.rdm", OpenMode.Random, OpenAccess.Read, , 2186)

            ' A higher LaKoY gives a lower row, for example LaKoY 60.252 gives Int(1) = 1 and so y
            ' = 688. Only the top end is clamped, at 689.
            y = 689 - Int((LaKoY - 59.9) / 0.352)

            x = Int((LaKoX - 479.6) / 0.352)
            ' The column wraps around the 1093 cells, for example x = -2 becomes 1091.
            If x < 1 Then x = x + 1093
            If x > 1093 Then x = x - 1093

            If y > 689 Then y = 689

            ' FileGet record numbers start at 1, so y picks the row directly.
            FileGet(reader, snowZoneRow, y)

            FileClose(reader)

            os = snowZoneRow(x)
            Select Case os
                Case 1.0#
                    os = 200.0#
                Case 2.0#
                    os = 400.0#
                Case 3.0#
                    os = 500.0#
            End Select

            ' For example, os 400 with altitude 300 gives (700 / 350)^2 = 4, so (1 + 4) * 0.4 =
            ' 2.0. Results below 0.9 are raised to 0.9.
            snowlast = (1.0# + ((os + altitude) / 350.0!) ^ 2) * 0.4
            If snowlast < 0.9 Then snowlast = 0.9

        Catch ex As Exception

            FileClose(reader)
            ' Unlike the zonal routines, this swallows the error and sets snowlast to -999.
            snowlast = -999

        End Try


	End Sub
End Module
