' Reads monthly station records for global radiation, temperature and dewpoint from random-access
' files, and builds a scenario-year climate by blending a baseline toward a gridded end-of-century
' change. The three readsta routines each fill one column per requested station of GHi2, TTi2 or
' Tdi2, and write -999 where a station is missing or the read fails. calc_cchange runs
' chain_interpolation twice, once per Period_Adaption setting, and saves each result set. It then
' reads monthly change grids and interpolates tti, tdi and rri to yearx. handle_extremes later
' overrides tti/tdi and ghi with the extreme-value sets, month by month and per season.
Imports System.IO
Imports System.Math
Partial Module InterPolation

    Sub readsta_gh(ByVal nsta As Short, ByVal sta1 As String, ByVal sta2 As String, ByVal sta3 As String, ByVal sta4 As String, ByVal sta5 As String, ByVal sta6 As String)
        ' read monthly data for all stations
        Dim Filenum As Short
        ' irec counts records from 1 and is passed explicitly to FileGet, so each scan reads the
        ' file in record order.
        Dim irec, imon, ista As Short
        ' Thirteen Singles: element 0 holds the station id and elements 1..12 the
        ' January..December values, which fits the 52-byte record length (13 x 4 bytes).
        Dim gh_ar(12) As Single

        Try
            Filenum = FreeFile()
            FileOpen(Filenum, datadir & "mn60_gh.rdm", OpenMode.Random, , , 52)

            ' Only six ids can be matched, because the Select below and the Choose test cover ista
            ' 0..5.
            For ista = 0 To nsta - 1
                irec = 0
                ' Rewinds before each station's scan. If the previous scan ran to end of file, EOF
                ' would stay true, the loop would be skipped and the station would be tested
                ' against the stale last record.
                Seek(Filenum, 1)
                While Not EOF(Filenum)
                    irec = irec + 1
                    FileGet(Filenum, gh_ar, irec)
                    ' The id is stored as a Single and compared through CStr, so a station given
                    ' as "10384" matches a stored 10384.
                    Select Case ista
                        Case 0
                            If CStr(gh_ar(0)) = sta1 Then GoTo 100
                        Case 1
                            If CStr(gh_ar(0)) = sta2 Then GoTo 100
                        Case 2
                            If CStr(gh_ar(0)) = sta3 Then GoTo 100
                        Case 3
                            If CStr(gh_ar(0)) = sta4 Then GoTo 100
                        Case 4
                            If CStr(gh_ar(0)) = sta5 Then GoTo 100
                        Case 5
                            If CStr(gh_ar(0)) = sta6 Then GoTo 100
                    End Select


                End While
100:
                ' The label is reached on a match or at end of file. This test decides the case
                ' from the id in the last record read, which must be the current station's.
                If CStr(gh_ar(0)) = Choose(ista + 1, sta1, sta2, sta3, sta4, sta5, sta6) Then
                    ' Only months 0..11 are filled on a match; index 12 of the column keeps its
                    ' previous value.
                    For imon = 0 To 11
                        GHi2(imon, ista) = gh_ar(imon + 1)
                    Next imon
                Else
                    ' An unmatched station gets -999 in all 13 rows, including index 12.
                    For imon = 0 To 12
                        GHi2(imon, ista) = -999
                    Next imon
                End If


            Next ista
            FileClose(Filenum)

        Catch e As Exception
            FileClose(Filenum)

            ' Any exception, such as a missing file, discards everything read so far: every
            ' station column 0..12 is set to -999.
            For imon = 0 To 12
                For ista = 0 To nsta - 1
                    GHi2(imon, ista) = -999
                Next ista
            Next imon


        End Try


    End Sub
    ''' <summary>
    ''' Same linear search as readsta_gh, but it reads temperature into TTi2 from one of two files
    ''' chosen by Period_Adaption.
    ''' </summary>
    Sub readsta_tt(ByVal nsta As Short, ByVal sta1 As String, ByVal sta2 As String, ByVal sta3 As String, ByVal sta4 As String, ByVal sta5 As String, ByVal sta6 As String)
        ' read monthly data for all stations
        Dim Filenum As Short
        Dim irec, imon, ista As Short
        Dim tt_ar(12) As Single

        Try
            Filenum = FreeFile()
            ' Period_Adaption 0 selects the "_6190" file and any other value selects "_9605".
            ' Because calc_cchange leaves the flag at 1, later calls read the second file.
            If Period_Adaption = 0 Then
                FileOpen(Filenum, datadir & "mn60_tt_6190.rdm", OpenMode.Random, , , 52)
            Else
                FileOpen(Filenum, datadir & "mn60_tt_9605.rdm", OpenMode.Random, , , 52)
            End If

            For ista = 0 To nsta - 1
                irec = 0
                Seek(Filenum, 1)
                While Not EOF(Filenum)
                    irec = irec + 1
                    FileGet(Filenum, tt_ar, irec)
                    Select Case ista
                        Case 0
                            If CStr(tt_ar(0)) = sta1 Then GoTo 200
                        Case 1
                            If CStr(tt_ar(0)) = sta2 Then GoTo 200
                        Case 2
                            If CStr(tt_ar(0)) = sta3 Then GoTo 200
                        Case 3
                            If CStr(tt_ar(0)) = sta4 Then GoTo 200
                        Case 4
                            If CStr(tt_ar(0)) = sta5 Then GoTo 200
                        Case 5
                            If CStr(tt_ar(0)) = sta6 Then GoTo 200
                    End Select


                End While
200:
                ' As in readsta_gh, the last record read decides whether the scan found the
                ' station; a station absent from the file ends the scan at EOF with a different
                ' id.
                If CStr(tt_ar(0)) = Choose(ista + 1, sta1, sta2, sta3, sta4, sta5, sta6) Then
                    For imon = 0 To 11
                        TTi2(imon, ista) = tt_ar(imon + 1)
                    Next imon
                Else
                    For imon = 0 To 12
                        TTi2(imon, ista) = -999
                    Next imon
                End If


            Next ista
            FileClose(Filenum)

        Catch e As Exception
            FileClose(Filenum)

            For imon = 0 To 12
                For ista = 0 To nsta - 1
                    TTi2(imon, ista) = -999
                Next ista
            Next imon

        End Try


    End Sub
    ''' <summary>
    ''' Same search and -999 handling as readsta_tt, filling Tdi2 from the period file chosen by
    ''' Period_Adaption.
    ''' </summary>
    Sub readsta_td(ByVal nsta As Short, ByVal sta1 As String, ByVal sta2 As String, ByVal sta3 As String, ByVal sta4 As String, ByVal sta5 As String, ByVal sta6 As String)
        ' read monthly data for all stations
        Dim Filenum As Short
        Dim irec, imon, ista As Short
        Dim td_ar(12) As Single

        Try
            Filenum = FreeFile()
            If Period_Adaption = 0 Then
                FileOpen(Filenum, datadir & "mn60_td_6190.rdm", OpenMode.Random, , , 52)
            Else
                FileOpen(Filenum, datadir & "mn60_td_9605.rdm", OpenMode.Random, , , 52)
            End If

            For ista = 0 To nsta - 1
                irec = 0
                Seek(Filenum, 1)
                While Not EOF(Filenum)
                    irec = irec + 1
                    FileGet(Filenum, td_ar, irec)
                    Select Case ista
                        Case 0
                            If CStr(td_ar(0)) = sta1 Then GoTo 300
                        Case 1
                            If CStr(td_ar(0)) = sta2 Then GoTo 300
                        Case 2
                            If CStr(td_ar(0)) = sta3 Then GoTo 300
                        Case 3
                            If CStr(td_ar(0)) = sta4 Then GoTo 300
                        Case 4
                            If CStr(td_ar(0)) = sta5 Then GoTo 300
                        Case 5
                            If CStr(td_ar(0)) = sta6 Then GoTo 300
                    End Select


                End While
300:
                If CStr(td_ar(0)) = Choose(ista + 1, sta1, sta2, sta3, sta4, sta5, sta6) Then
                    For imon = 0 To 11
                        Tdi2(imon, ista) = td_ar(imon + 1)
                    Next imon
                Else
                    For imon = 0 To 12
                        Tdi2(imon, ista) = -999
                    Next imon
                End If


            Next ista
            FileClose(Filenum)


        Catch e As Exception
            FileClose(Filenum)

            For imon = 0 To 12
                For ista = 0 To nsta - 1
                    Tdi2(imon, ista) = -999
                Next ista
            Next imon


        End Try


    End Sub


    Sub calc_cchange()
        ' Wird aufgerufen, wenn 21-Jahre-Mittel berechnet werden 
        ' soll.
        ' Berechnet 21-Jahre-Mittel aller Monate fuer das in yearx eingestellte Jahr.
        ' Es wird angenommen, dass Temp-Mittel, relfeuchte und Niederschlag
        ' (bzw Tages-Max und Tages-Min-Temperatur) vorher schon interpoliert wurden, und zwar
        ' entweder als 21-Jahresmittel oder als monatliche Mittel fuer 1990-2005.
        ' In erstem Fall duerfen auch nicht potenziell mehr als 2 Vergleichs-
        ' Stationen angegeben werden!!!!!!!
        ' Bei zweitem Fall ist hier ist Pre-Adaption erforderlich, da die 21 Jahre
        ' erst noch bestimmt werden muessen. 

        Period_Adaption = 0
        ' Both flags and SIF must be reset before each chain_interpolation call, because that call
        ' fills tti, ghi, rri (and rhi) according to them.
        Period_AdaptionR = 0
        SIF = 0

        ' 21-Jahre-Mittel der gegenwaertigen klimatischen Verhaeltnisse kalkulieren   

        chain_interpolation()
        ' The next loop already covers index 12, so the annual element is copied with the months.
        Dim cc_mon As Short

        ' Werte deponieren, damit sie noch da sind, wenn SIF geaendert wird
        ' fuer Kalkulation Szenarienjahr 
        For cc_mon = 0 To 12
            tt90(cc_mon) = tti(cc_mon)
            gh90(cc_mon) = ghi(cc_mon)
            rr90(cc_mon) = rri(cc_mon)
        Next cc_mon
        tt90(12) = tti(12)
        gh90(12) = ghi(12)
        rr90(12) = rri(12)

        ' und das gleiche fuer 90-05 anschliessen   ''
        SIF = 0
        ' The second run uses the other period. Its results overwrite tti/ghi/rri, which is why
        ' the first run's values were saved in the *90 arrays beforehand.
        Period_Adaption = 1
        Period_AdaptionR = 1
        chain_interpolation()

        ' Werte deponieren
        For cc_mon = 0 To 12
            tt06(cc_mon) = tti(cc_mon)
            gh06(cc_mon) = ghi(cc_mon)
            rr06(cc_mon) = rri(cc_mon)
        Next cc_mon
        tt06(12) = tti(12)
        gh06(12) = ghi(12)
        rr06(12) = rri(12)


        ' TT, Eingabewert fuer Abschaetzung der tdfRh fuer 2100 kalkulieren
        '-------------------------------------------------------------------------
        Dim s2 As String
        Dim ftr As Single
        Dim Filenum, istax, jstax As Short
        ' One grid row of 360 Singles (1440 bytes, one value per longitude degree); each file
        ' record is one latitude row.
        Dim gridRow(359) As Single
        tt2100(12) = 0

        For cc_mon = 0 To 11
            ' Builds the two-digit month suffix, e.g. month index 0 gives "01" and 11 gives "12".
            s2 = CStr(cc_mon + 1)
            If Len(s2) = 1 Then s2 = "0" & s2
            Filenum = FreeFile()
            Try
                FileOpen(Filenum, datadir & "ttchange_" & s2 & ".rdm", OpenMode.Random, OpenAccess.Read, , 1440)
                'get index for longitude
                jstax = CShort(Int(180 + longitude) + 1)
                'get index for latitude
                istax = CShort(Int(90 + latitude) + 1)
                ' Longitude index wraps into 1..360. Example: longitude 8.5 gives Int(188.5)+1 =
                ' 189, read from gridRow(188).
                If jstax < 1 Then jstax = jstax + 360
                ' Example of the lower wrap: longitude -185 gives Int(-5)+1 = -4, which becomes
                ' 356.
                If jstax > 360 Then jstax = jstax - 360
                ' Latitude 90 would give row 181, so the row is capped at 180. Example: latitude
                ' 50.2 gives Int(140.2)+1 = 141.
                If istax > 180 Then istax = 180
                ' read from file
                FileGet(Filenum, gridRow, istax)
                ' The grid value is rounded to three decimals and treated as an additive
                ' temperature change on top of the first-run baseline.
                ftr = Round(gridRow(jstax - 1), 3)

                tt2100(cc_mon) = ftr + tt90(cc_mon)
                tt2100(12) = tt2100(12) + tt2100(cc_mon)

                FileClose(Filenum)


            Catch Except As Exception
                FileClose(Filenum)
                ' A failed month closes the file and rethrows as a plain Exception with the same
                ' message, which aborts the rest of calc_cchange.
                Throw New Exception(Except.Message)

            End Try


        Next cc_mon
        ' tt2100(12) becomes the mean of the twelve monthly scenario values.
        tt2100(12) = tt2100(12) / 12
        ' TT2100 berechnet
        'interpolieren
        For cc_mon = 0 To 12
            ' Linear blend between baseline and scenario: the factor is 0 at 1976 and 1 at 2086.
            ' Example: yearx 2031 gives 55/110 = 0.5, so tti lies halfway between tt90 and tt2100.
            tti(cc_mon) = tt90(cc_mon) + ((yearx - 1976) / 110) * (tt2100(cc_mon) - tt90(cc_mon))

        Next cc_mon

        ' Td, abgeleitet von tt und rh
        For cc_mon = 0 To 12
            ' Dewpoint is recomputed from the blended temperature and rhi, which holds whatever
            ' the second chain_interpolation run left there.
            tdi(cc_mon) = TdfRH(tti(cc_mon), rhi(cc_mon))
        Next cc_mon

        ' RR fuer Jahr 2100 (Annahme: Aenderung rel. zu zeitr aktuellen Mittel, GHG-Szenario)
        '-----------------------------------------
        rr2100(12) = 0
        For cc_mon = 0 To 11
            s2 = CStr(cc_mon + 1)
            If Len(s2) = 1 Then s2 = "0" & s2
            Filenum = FreeFile()
            Try
                FileOpen(Filenum, datadir & "rrchange_" & s2 & ".rdm", OpenMode.Random, OpenAccess.Read, , 1440)
                'get index for longitude
                jstax = CShort(Int(180 + longitude) + 1)
                'get index for latitude
                istax = CShort(Int(90 + latitude) + 1)
                If jstax < 1 Then jstax = jstax + 360
                If jstax > 360 Then jstax = jstax - 360
                If istax > 180 Then istax = 180
                ' read from file
                FileGet(Filenum, gridRow, istax)
                ftr = Round(gridRow(jstax - 1), 3)

                ' The grid value is scaled by the month's day count, so a value of 0.1 in a 31-day
                ' month adds 3.1 to the baseline.
                rr2100(cc_mon) = ftr * DaysPerMonth(cc_mon) + rr90(cc_mon)
                ' Negative precipitation is clamped to 0 before being summed.
                If rr2100(cc_mon) < 0 Then rr2100(cc_mon) = 0
                ' Unlike temperature, index 12 stays a twelve-month total and is not averaged.
                rr2100(12) = rr2100(12) + rr2100(cc_mon)
                FileClose(Filenum)

            Catch Except As Exception
                FileClose(Filenum)
                Throw New Exception(Except.Message)

            End Try
        Next cc_mon
        ' interpolate 
        For cc_mon = 0 To 12
            ' Same 1976..2086 blend as for temperature, with CShort rounding each result to a
            ' whole number.
            rri(cc_mon) = CShort(rr90(cc_mon) + ((yearx - 1976) / 110) * (rr2100(cc_mon) - rr90(cc_mon)))
        Next cc_mon


    End Sub
    ''' <summary>
    ''' Replaces the mean-based temperature and radiation values with the extreme sets when Ta_extr
    ''' or gh_extr is positive, and recomputes the annual means.
    ''' </summary>
    Sub handle_extremes()
        ' Per Default wurden Daten > Mittel geschickt, da fuer Tmin,Tmax die Sicheren Mittelwert-
        ' Angaben bekannt sind
        ' Nun werden aufgrund der Extrem-Angaben
        ' jeweils Tmin BZW Tmax verwendet
        Dim g As Short
        ' Snapshot of tti, so that dewpoint is recomputed below only for months whose temperature
        ' actually changed.
        Dim oldTti(12) As Single

        ' Temperatur
        If Ta_extr > 0 Then
            Array.Copy(tti, oldTti, 13)
            ReadExtreme(2) ' temperature

            ' Ta_year 0 copies all 13 values from ti10n and 2 copies them from ti10x. Value 1
            ' mixes per season. Any other value leaves tti as it was.
            If Ta_year <> 1 Then
                ' seasonal-specific pattern
                Select Case Ta_year
                    Case 0
                        Array.Copy(ti10n, tti, 13)
                    Case 2
                        Array.Copy(ti10x, tti, 13)
                End Select
            Else

                ' check values in seasonal pattern, Annual
                tti(12) = 0
                ' Winter months (indices 0..2 and 9..11) follow Ta_WiMo and summer months (3..8)
                ' follow Ta_SoMo. Per month, 0 takes ti10n, 1 keeps the current value and 2 takes
                ' ti10x. Example: Ta_WiMo 2 with Ta_SoMo 1 changes only the six winter months.
                For g = 0 To 2
                    Select Case Ta_WiMo
                        Case 0
                            tti(g) = ti10n(g)
                            tti(12) = tti(12) + ti10n(g)
                        Case 1
                            tti(12) = tti(12) + tti(g)
                        Case 2
                            tti(g) = ti10x(g)
                            tti(12) = tti(12) + ti10x(g)
                    End Select
                Next g
                For g = 3 To 8
                    Select Case Ta_SoMo
                        Case 0
                            tti(g) = ti10n(g)
                            tti(12) = tti(12) + ti10n(g)
                        Case 1
                            tti(12) = tti(12) + tti(g)
                        Case 2
                            tti(g) = ti10x(g)
                            tti(12) = tti(12) + ti10x(g)
                    End Select
                Next g
                For g = 9 To 11
                    Select Case Ta_WiMo
                        Case 0
                            tti(g) = ti10n(g)
                            tti(12) = tti(12) + ti10n(g)
                        Case 1
                            tti(12) = tti(12) + tti(g)
                        Case 2
                            tti(g) = ti10x(g)
                            tti(12) = tti(12) + ti10x(g)
                    End Select
                Next g
                ' The annual value is rebuilt as the mean of the twelve monthly values chosen
                ' above.
                tti(12) = tti(12) / 12
            End If

            tdi(12) = 0
            For g = 0 To 11
                ' Unchanged months keep their existing tdi, but every month is summed into the
                ' annual dewpoint mean.
                If (oldTti(g) <> tti(g)) Then tdi(g) = TdfRH(tti(g), rhi(g))
                tdi(12) = tdi(12) + tdi(g)
            Next g
            tdi(12) = tdi(12) / 12
        End If

        If gh_extr > 0 Then
            'Read new data 
            ReadExtreme(1)
            ' Radiation follows the same scheme, using Gh_year, Gh_WiMo and Gh_SoMo with gh10n and
            ' gh10x, but no dependent quantity is recomputed afterwards.
            SGF = False
            ' seasonal-specific pattern
            If Gh_year <> 1 Then
                ' specific year
                Select Case Gh_year
                    Case 0
                        Array.Copy(gh10n, ghi, 13)
                    Case 2
                        Array.Copy(gh10x, ghi, 13)
                End Select
            Else

                ' check values in seasonal pattern, Annual
                ghi(12) = 0
                For g = 0 To 2
                    Select Case Gh_WiMo
                        Case 0
                            ghi(g) = gh10n(g)
                            ghi(12) = ghi(12) + gh10n(g)
                        Case 1
                            ghi(12) = ghi(12) + ghi(g)
                        Case 2
                            ghi(g) = gh10x(g)
                            ghi(12) = ghi(12) + gh10x(g)
                    End Select
                Next g
                For g = 3 To 8
                    Select Case Gh_SoMo
                        Case 0
                            ghi(g) = gh10n(g)
                            ghi(12) = ghi(12) + gh10n(g)
                        Case 1
                            ghi(12) = ghi(12) + ghi(g)
                        Case 2
                            ghi(g) = gh10x(g)
                            ghi(12) = ghi(12) + gh10x(g)
                    End Select
                Next g
                For g = 9 To 11
                    Select Case Gh_WiMo
                        Case 0
                            ghi(g) = gh10n(g)
                            ghi(12) = ghi(12) + gh10n(g)
                        Case 1
                            ghi(12) = ghi(12) + ghi(g)
                        Case 2
                            ghi(g) = gh10x(g)
                            ghi(12) = ghi(12) + gh10x(g)
                    End Select
                Next g
                ' As for temperature, the annual radiation value becomes the mean of the twelve
                ' monthly values.
                ghi(12) = ghi(12) / 12
            End If
        End If


    End Sub


End Module
