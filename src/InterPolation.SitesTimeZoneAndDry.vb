' Stores edited stations in the KS_USER table of a Jet database, looks up a station's time zone
' from a random-access grid file, runs a fixed chain of geographic interpolations, and loads a
' year of hourly values from a binary file into shared module arrays. save_edit_sites and
' update_edit_sites take every field from module-level station variables such as STyp, latitude
' and IZZone, and calc_timezone writes IZZone, so it has to run before either save for the zone to
' match the coordinates. ReadDry fills hourly, daily and monthly arrays, then calls
' winddir_proportion and sets SGF.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Data.OleDb
Imports System.IO

Partial Module InterPolation

    Sub save_edit_sites()
        Dim Svarstnuser As String
        Svarstnuser = outputdir & "stnuser2005.mdb"
        Dim connectionStrSTNU As String = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & Svarstnuser
        Dim connectionSTNU As New OleDbConnection(connectionStrSTNU)
        ' Numbers are spliced in with Str, which always writes a period as decimal separator; only
        ' the name and short name are bound through the two ? marks, and grossregiondb, telagdb
        ' and izrmdb get the fixed values 0, 0 and -30.
        Dim sqlText As Object
        ' # # # # # # # # # # # # # # # # # # # # # # #
        sqlText = "INSERT INTO KS_USER(STypdb,SNamedb,SKuerzeldb,lat,lon,lakoxdb,lakoydb,alt,mnregdb,grossregiondb,telagdb,lokaldb,izzonedb,izrmdb) VALUES(" & STyp & ",?,?," & Str(latitude) & "," & Str(longitude) & "," & Str(LaKoX) & "," & Str(LaKoY) & "," & Str(altitude) & "," & MNReg & ",0,0," & lokalProv & "," & IZZone & ",-30)"
        ' # # # # # # # # # # # # # # # # # # # # # # #

        Dim READcmdSTNU As OleDbCommand
        Try
            connectionSTNU.Open()
            READcmdSTNU = New OleDbCommand(sqlText, connectionSTNU)
            ' OleDb binds ? marks by position, not by name, so these two calls must stay in the
            ' order of the marks; a Nothing value is sent as an empty string.
            READcmdSTNU.Parameters.AddWithValue("@SName", If(SName, ""))
            READcmdSTNU.Parameters.AddWithValue("@SKuerzel", If(SKuerzel, ""))
            READcmdSTNU.ExecuteNonQuery()
            connectionSTNU.Close()
        Catch ex As Exception
            ' Any failure here, whether opening, binding or executing, reaches the caller only as
            ' an exception whose message is "-1".
            Throw New Exception("-1")
        End Try
    End Sub

    Sub update_edit_sites(ByVal Snameprov As String)
        Dim Svarstnuser As String
        Svarstnuser = outputdir & "stnuser2005.mdb"
        Dim connectionStrSTNU As String = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & Svarstnuser
        Dim connectionSTNU As New OleDbConnection(connectionStrSTNU)
        ' The WHERE matches on Snameprov while SNamedb is set from SName, so renaming a station
        ' means passing its old name; every row with that name is changed, and SKuerzeldb,
        ' lakoxdb, lakoydb and mnregdb are left as they are.
        Dim sqlText As String
        ' # # # # # # # # # # # # # # # # # # # # # # #
        sqlText = "UPDATE KS_USER SET STypdb=" & STyp & ", SNamedb=?, alt=" & Str(altitude) & ", lat=" & Str(latitude) & ", lon=" & Str(longitude) & ", Izzonedb=" & Str(IZZone) & ", IZRMdb=" & IZRM & ", Lokaldb=" & lokalProv & " WHERE Snamedb=?"
        ' # # # # # # # # # # # # # # # # # # # # # # #
        Dim READcmdSTNU As OleDbCommand
        Dim sqlResult As Short
        Try
            connectionSTNU.Open()
            READcmdSTNU = New OleDbCommand(sqlText, connectionSTNU)
            READcmdSTNU.Parameters.AddWithValue("@SName", If(SName, ""))
            READcmdSTNU.Parameters.AddWithValue("@Snameprov", If(Snameprov, ""))
            ' The affected-row count is zero when no row has the old name; it is kept only locally
            ' and not reported.
            sqlResult = CShort(READcmdSTNU.ExecuteNonQuery())
            connectionSTNU.Close()
        Catch ex As Exception
            connectionSTNU.Close()
            Throw New Exception("-1")
        End Try
    End Sub

    Sub calc_timezone()
        Dim zifile As Short
        Dim ttz(359) As Single
        Dim piz As Short
        Dim plz As Short

        Try
            zifile = FreeFile()
            ' Each record is 1440 bytes, which holds the 360 Singles of ttz, one value per degree
            ' of longitude; the record number picks the one-degree latitude band.
            FileOpen(zifile, datadir + "timezone.rdm", OpenMode.Random, OpenAccess.Read, , 1440)
            'read timezone for station
            piz = CShort(Int(latitude) + 90 + 1)
            ' Int rounds down, so latitude 47.3 gives record 47+90+1 = 138 and longitude -0.5
            ' gives column -1+180+1 = 180; longitude 180 gives 361 and wraps to 1, and latitude 90
            ' gives 181 and is clamped to 180.
            plz = CShort(Int(longitude) + 180 + 1)
            If plz < 1 Then
                plz = CShort(plz + 360)
            End If
            If plz > 360 Then
                plz = CShort(plz - 360)
            End If
            If piz > 180 Then
                piz = 180
            End If
            FileGet(zifile, ttz, piz)
            FileClose(zifile)
            ' The grid value is stored with the opposite sign, so it is negated here. Column plz is
            ' 1-based and sits at element plz - 1.
            IZZone = -(ttz(plz - 1))
            ' The grid value is checked against the nominal zone from longitude; for 16.4 that is
            ' Fix(1.09+0.5) = 1, and a grid value more than 3 hours away from it is replaced.
            If Abs(IZZone - Fix(longitude / 15 + 0.5)) > 3 Then
                IZZone = Fix(longitude / 15 + 0.5)
            End If
        Catch ex As Exception
            ' Any read error leaves the zone at 0.
            IZZone = 0
            FileClose(zifile)
        End Try
    End Sub

    Sub Rest_InterpolGeo()

        FFInterPolGeo()
        DDInterPolGeo()
        RRInterPolGeo()
        SdInterPolGeo()
        ' Dew point interpolation runs only when both tdi(0) and tdi(6) are below -100.
        If tdi(0) < -100 And tdi(6) < -100 Then TdInterPolGeo()
        RDInterPolGeo()
    End Sub

    Sub ReadDry(ByVal Filenamein As String)
        ' 108 Shorts make 216 bytes, the record length, laid out as 6 hourly blocks of 18 fields.
        Static recDry(107) As Short
        Dim i As Short
        Dim iout As Short
        Dim MyId As Short
        Dim j As Short
        Dim NS As Short
        Dim nwind As Short
        Dim Rr As Single

        ' Open file for random access. Each record contains 6 hours of 18 values.
        MyId = CShort(FreeFile())
        Try
            FileOpen(MyId, Filenamein, OpenMode.Random, , , 216)
            For j = 0 To 12
                rdi(j) = 0
                minti(j) = 50
                maxti(j) = -80
                tamindm(j) = 0
                tamaxdm(j) = 0
            Next
            i = 0
            iout = -1
            ' 1460 records at 4 per day give days 0 to 364 with 24 hourly slots each, tracked by
            ' nwind.
            Do Until i >= 1460
                'loop reads one record; every 4 records form 1 day
                i += 1
                ' Records 1, 5, 9 and so on start a new day, so iout advances and the daily sums
                ' and extremes restart.
                If i Mod 4 = 1 Then
                    iout = CShort(iout + 1)
                    nwind = 0
                    taday(iout) = 0
                    ghdm(iout) = 0
                    j = 0
                    ' Day index to month by cumulative day counts; for example iout 45 falls in 32
                    ' To 59 and gives j = 1.
                    Select Case iout
                        Case 0 To 31
                            j = 0
                        Case 32 To 59
                            j = 1
                        Case 60 To 90
                            j = 2
                        Case 91 To 120
                            j = 3
                        Case 121 To 151
                            j = 4
                        Case 152 To 181
                            j = 5
                        Case 182 To 212
                            j = 6
                        Case 213 To 243
                            j = 7
                        Case 244 To 273
                            j = 8
                        Case 274 To 304
                            j = 9
                        Case 305 To 334
                            j = 10
                        Case 335 To 366
                            j = 11
                    End Select
                    If iout > 0 Then
                        If Rr > 10 Then
                            rdi(j) = CShort(rdi(j) + 1)
                        End If
                        If taminday(iout) < minti(j) Then
                            minti(j) = taminday(iout)
                        End If
                        If tamaxday(iout) > maxti(j) Then
                            maxti(j) = tamaxday(iout)
                        End If
                        tamindm(j) = tamindm(j) + taminday(iout)
                        tamaxdm(j) = tamaxdm(j) + tamaxday(iout)
                    End If
                    ' The sentinels 60 and -80 are beaten by the first real temperature of the
                    ' day.
                    Rr = 0
                    taminday(iout) = 60
                    tamaxday(iout) = -80
                End If
                ' reads 6 hours (FFE, FFN, Ta, RH, Prs, RR, GH, SD, FF, Tatp, Tatf, Bew, 4x GkHel, DH, BM)
                FileGet(MyId, recDry, i)
                For NS = 0 To 5

                    ' Fields stored in tenths are divided by 10, so 235 becomes 23.5; field k of
                    ' hour NS sits at k + NS*18.
                    FFE(iout, nwind) = recDry(0 + NS * 18) / 10
                    FFN(iout, nwind) = recDry(1 + NS * 18) / 10
                    ta(iout, nwind) = recDry(2 + NS * 18) / 10
                    rh(iout, nwind) = recDry(3 + NS * 18) / 10
                    prs(iout, nwind) = recDry(4 + NS * 18) / 10
                    ppt(iout, nwind) = recDry(5 + NS * 18)
                    Gh(iout, nwind) = recDry(6 + NS * 18)
                    ' Only Gh is clipped at zero; GkHel(0) below keeps the raw value of the same
                    ' field.
                    If Gh(iout, nwind) < 0 Then Gh(iout, nwind) = 0
                    sd(iout, nwind) = recDry(7 + NS * 18)
                    ff(iout, nwind) = recDry(8 + NS * 18) / 10
                    tatp(iout, nwind) = recDry(9 + NS * 18) / 10
                    tatf(iout, nwind) = recDry(10 + NS * 18) / 10
                    bew(iout, nwind) = recDry(11 + NS * 18)
                    GkHel(0, iout, nwind) = recDry(6 + NS * 18)
                    GkHel(1, iout, nwind) = recDry(12 + NS * 18)
                    GkHel(2, iout, nwind) = recDry(13 + NS * 18)
                    GkHel(3, iout, nwind) = recDry(14 + NS * 18)
                    GkHel(4, iout, nwind) = recDry(15 + NS * 18)
                    dh(iout, nwind) = recDry(16 + NS * 18)
                    Bm(iout, nwind) = recDry(17 + NS * 18)
                    taday(iout) = taday(iout) + ta(iout, nwind)
                    ghdm(iout) = ghdm(iout) + Gh(iout, nwind)
                    If ta(iout, nwind) < taminday(iout) Then taminday(iout) = ta(iout, nwind)
                    If ta(iout, nwind) > tamaxday(iout) Then tamaxday(iout) = ta(iout, nwind)
                    Rr = Rr + ppt(iout, nwind)
                    If FFE(iout, nwind) > 0 Then
                        ' RDTODG is 180/π. For example, FFE=1 and FFN=1 gives 90-45 = 45.
                        dd(iout, nwind) = CSng(90 - RDTODG * Atan(FFN(iout, nwind) / FFE(iout, nwind)))
                    ElseIf FFE(iout, nwind) < 0 Then
                        ' With FFE=-1 and FFN=1, Atan gives -45 degrees, so dd = 270+45 = 315.
                        dd(iout, nwind) = CSng(270 - RDTODG * Atan(FFN(iout, nwind) / FFE(iout, nwind)))
                    Else
                        ' With no east component the direction comes from the north component
                        ' alone; if both are zero but ff is not, dd is left unchanged.
                        If FFN(iout, nwind) > 0 Then
                            dd(iout, nwind) = 360
                        ElseIf FFN(iout, nwind) < 0 Then
                            dd(iout, nwind) = 180
                        ElseIf ff(iout, nwind) = 0 Then
                            dd(iout, nwind) = 0
                        End If
                    End If
                    nwind = CShort(nwind + 1)
                Next NS
            Loop
            ' The last day has no following day start to count it, so its rain is tested here.
            If Rr > 10 Then
                rdi(j) = CShort(rdi(j) + 1)
            End If
            FileClose(MyId)
        Catch exc As Exception
            FileClose(MyId)
            ' The message is passed on but the original exception type is not.
            Throw New Exception(exc.Message)
        End Try

        'rescaling
        For j = 0 To 11
            ' Monthly extremes and means are rebuilt from the daily values, with tnr(j+1, sy(j+1))
            ' as the first day index of month j and the sums divided by DaysPerMonth(j).
            tamindm(j) = 0
            tamaxdm(j) = 0
            minti(j) = 50
            maxti(j) = -50
            For dofm = 0 To DaysPerMonth(j) - 1
                iout = CShort(dofm + tnr(j + 1, sy(j + 1)))
                If taminday(iout) < minti(j) Then minti(j) = taminday(iout)
                If tamaxday(iout) > maxti(j) Then maxti(j) = tamaxday(iout)
                tamindm(j) = tamindm(j) + taminday(iout)
                tamaxdm(j) = tamaxdm(j) + tamaxday(iout)
            Next
            tamindm(j) = tamindm(j) / DaysPerMonth(j)
            tamaxdm(j) = tamaxdm(j) / DaysPerMonth(j)
        Next

        ' taday and ghdm hold sums of 24 hourly values, so dividing by 24 gives daily means; index
        ' 365 is divided as well.
        For iout = 0 To 365
            taday(iout) = CType(taday(iout) / 24, Single)
            ghdm(iout) = CType(ghdm(iout) / 24, Single)
        Next
        ' rdi(12) holds the year's count of days whose rain sum exceeds 10, the total of the
        ' twelve monthly counts.
        rdi(12) = 0
        For j = 0 To 11
            rdi(12) = CShort(rdi(12) + rdi(j))
        Next
        ' SGF is set only after every array and the wind direction shares are filled.
        winddir_proportion()
        SGF = True
    End Sub
End Module
