' Reads one year of hourly weather records from a fixed-length random-access file into the
' module's day-by-hour arrays, then turns them into daily and monthly statistics. Every fourth
' record starts a new day. Each record holds six hours of 27 fields. As each hour is stored, it is
' added to per-day sums and to per-month sums indexed by the current month. After the file is
' closed, these sums are divided into daily means, monthly means and annual values in slot 12.
' Wind direction is derived from the averaged east and north components, and winddir_proportion
' runs last on the finished arrays.
Partial Module InterPolation

    Sub ReadDry3(ByVal Filenamein As String)
        ' 162 Shorts make 324 bytes, which matches the record length given to FileOpen, so each
        ' FileGet fills the whole buffer.
        Static wrec(161) As Short
        Dim cpAir As Single, cpVapour As Single
        Dim mnm(13) As Short, mntag(13) As Short
        Dim nra As Short, k As Short, i As Short, j As Short, mona As Short

        Dim nreinlsg As Short, dsum As Single, rrsum(12) As Single

        ffei(12) = 0 : ffni(12) = 0 : tti(12) = 0 : rhi(12) = 0 : ppi(12) = 0 : ghi(12) = 0
        ffi(12) = 0 : tdi(12) = 0 : tpsi(12) = 0 : bgi(12) = 0 : rri(12) = 0 : sdi(12) = 0
        mntag(12) = 0
        '***********************
        nra = FreeFile()
        Try
            FileOpen(nra, Filenamein, OpenMode.Random, , , 324)
            ' Slots 0 to 12 of the monthly accumulators are cleared, so a second call starts from
            ' zero for these arrays.
            For mona = 0 To 12
                rdi(mona) = 0 : minti(mona) = 50 : maxti(mona) = -80 : tamindm(mona) = 0 : tamaxdm(mona) = 0
                ffei(mona) = 0 : ffni(mona) = 0 : tti(mona) = 0 : rhi(mona) = 0 : ppi(mona) = 0 : ghi(mona) = 0
                ffi(mona) = 0 : tdi(mona) = 0 : tpsi(mona) = 0 : bgi(mona) = 0 : rri(mona) = 0 : sdi(mona) = 0
                mntag(mona) = 0 : mxmon(mona) = 0

                mnm(mona) = 0
            Next mona
            For i = 0 To 365 : rhody(i) = 0 : Next i

            ' i starts at -1 so that the first record (j = 1) moves it to day 0.
            j = 0 : i = -1
            ' 1460 records are 365 days of 4 records each, and each record holds 6 hours, giving
            ' 24 hourly values per day.
            While j < 1460
                j = j + 1
                If (j Mod 4) = 1 Then
                    i = i + 1
                    nreinlsg = 0
                    taday(i) = 0
                    ghdm(i) = 0
                    ' dsum still holds the previous day's precipitation and mona that day's month
                    ' here, so the rain day is counted before mona moves on (dsum is 0 on day 0).
                    If dsum > 10 Then rdi(mona) = rdi(mona) + 1
                    ' Day number i + 1 is mapped to a month by cumulative non-leap month lengths.
                    ' For example, i = 59 gives day 60, which is above 59 and at most 90, so mona
                    ' is 2.
                    mona = 0
                    Select Case i + 1
                        Case Is <= 31
                            mona = 0
                        Case Is <= 59
                            mona = 1
                        Case Is <= 90
                            mona = 2
                        Case Is <= 120
                            mona = 3
                        Case Is <= 151
                            mona = 4
                        Case Is <= 181
                            mona = 5
                        Case Is <= 212
                            mona = 6
                        Case Is <= 243
                            mona = 7
                        Case Is <= 273
                            mona = 8
                        Case Is <= 304
                            mona = 9
                        Case Is <= 334
                            mona = 10
                        Case Is <= 366
                            mona = 11
                    End Select
                    ' These per-month minimum, maximum and sum values are reset and rebuilt from
                    ' the finished daily values after the file is read.
                    If i > 0 Then
                        If taminday(i) < minti(mona) Then minti(mona) = taminday(i)
                        If tamaxday(i) > maxti(mona) Then maxti(mona) = tamaxday(i)
                        tamindm(mona) = tamindm(mona) + taminday(i)
                        tamaxdm(mona) = tamaxdm(mona) + tamaxday(i)
                    End If
                    dsum = 0
                    ' The start values are outside the usual range, so the first hourly
                    ' temperature of the day replaces both.
                    taminday(i) = 60
                    tamaxday(i) = -80
                End If

                FileGet(nra, wrec, j, , )

                For k = 0 To 5
                    ' Field n (counting from 1) of hour k sits at index n + k*27 - 1. For example,
                    ' k = 2 and field 3 give index 56. Most fields are stored in tenths and are
                    ' divided by 10.
                    FFE(i, nreinlsg) = wrec(1 + k * 27 - 1) / 10
                    FFN(i, nreinlsg) = wrec(2 + k * 27 - 1) / 10
                    ta(i, nreinlsg) = wrec(3 + k * 27 - 1) / 10
                    rh(i, nreinlsg) = wrec(4 + k * 27 - 1) / 10
                    prs(i, nreinlsg) = wrec(5 + k * 27 - 1) / 10
                    ppt(i, nreinlsg) = wrec(6 + k * 27 - 1) / 10
                    Gh(i, nreinlsg) = wrec(7 + k * 27 - 1)
                    ' Negative irradiance is clamped to 0 before it enters the daily and monthly
                    ' sums.
                    If Gh(i, nreinlsg) < 0 Then Gh(i, nreinlsg) = 0


                    ird(i, nreinlsg) = wrec(8 + k * 27 - 1)
                    sd(i, nreinlsg) = -999
                    ff(i, nreinlsg) = wrec(9 + k * 27 - 1) / 10
                    tatp(i, nreinlsg) = wrec(10 + k * 27 - 1) / 10
                    irv(i, nreinlsg) = wrec(11 + k * 27 - 1)
                    ' hi mirrors nreinlsg, so the statements indexed by hi address the same hour
                    ' as the others.
                    hi = nreinlsg
                    bew(i, nreinlsg) = wrec(12 + k * 27 - 1)
                    GkHel(0, i, nreinlsg) = wrec(7 + k * 27 - 1)
                    GkHel(1, i, nreinlsg) = wrec(13 + k * 27 - 1)
                    GkHel(2, i, nreinlsg) = wrec(14 + k * 27 - 1)
                    GkHel(3, i, nreinlsg) = wrec(15 + k * 27 - 1)
                    GkHel(4, i, nreinlsg) = wrec(16 + k * 27 - 1)
                    dh(i, nreinlsg) = wrec(17 + k * 27 - 1)
                    Bm(i, nreinlsg) = wrec(18 + k * 27 - 1)
                    If wrec(19 + k * 27 - 1) >= 0 Then
                        ffx(i, nreinlsg) = wrec(19 + k * 27 - 1) / 10
                    Else
                        ffx(i, nreinlsg) = -999
                    End If
                    If wrec(20 + k * 27 - 1) > -990 Then
                        tgrd(i, nreinlsg) = wrec(20 + k * 27 - 1) / 10
                    Else
                        tgrd(i, nreinlsg) = -999
                    End If
                    ' Raw values above 1 are divided by 100, so 35 becomes 0.35. Values of 1 or
                    ' less are kept as stored.
                    If wrec(21 + k * 27 - 1) > 1 Then
                        albedo(i, hi) = wrec(21 + k * 27 - 1) / 100
                    Else
                        albedo(i, hi) = wrec(21 + k * 27 - 1)
                    End If
                    If wrec(22 + k * 27 - 1) > -990 Then ehx(i, nreinlsg) = wrec(22 + k * 27 - 1) / 100 Else ehx(i, nreinlsg) = -999
                    If wrec(23 + k * 27 - 1) > -990 Then
                        epy(i, nreinlsg) = wrec(23 + k * 27 - 1) / 10
                    Else
                        epy(i, nreinlsg) = -999
                    End If
                    mx(i, nreinlsg) = wrec(24 + k * 27 - 1) / 100
                    ' When the stored mx is negative but tatp and prs are valid, mx is recomputed
                    ' as 622*e/(p - e), using ep of tatp as e and prs as p.
                    If tatp(i, nreinlsg) > -990 And mx(i, nreinlsg) < 0 And
                        prs(i, nreinlsg) > -990 Then
                        mx(i, hi) = 622 * ep(tatp(i, hi)) / (prs(i, hi) - ep(tatp(i, hi)))
                    End If

                    If wrec(25 + k * 27 - 1) > -990 Then
                        tatf(i, nreinlsg) = wrec(25 + k * 27 - 1) / 10
                    Else
                        ' A missing field is marked -990 here, not -999, before Tpsychro is
                        ' called.
                        tatf(i, nreinlsg) = -990
                        Tpsychro()
                    End If
                    ' When epy is missing and both ta and mx are valid, it is computed as
                    ' moist-air enthalpy. Both specific heats come from temperature polynomials,
                    ' and mx/1000 weights the vapour term with 2500.5 added.
                    If epy(i, nreinlsg) < -990 Then
                        If ta(i, hi) > -900 And mx(i, hi) > -900 Then
                            cpAir = 5.240699000000001E-13 * ta(i, hi) ^ 4 - _
                            0.0000000002979734 * ta(i, hi) ^ 3 + 0.000000172963 * ta(i, hi) ^ 2 + _
                            0.0000101051 * ta(i, hi) + 1.066156
                            cpVapour = 0.00000008402695100000001 * ta(i, hi) ^ 2 + 0.00022325979000000003 * ta(i, hi) + 1.8369061
                            epy(i, nreinlsg) = cpAir * ta(i, hi) + mx(i, hi) / 1000 * (2500.5 + cpVapour * ta(i, hi))
                        End If
                    End If
                    ' ydry is taken from field 26 of hour 12 on the day one after the index that
                    ' tnr gives for the month.
                    If nreinlsg = 12 And (i - tnr(mona + 1, sy(mona + 1))) = 1 Then ydry(mona) = wrec(26 + k * 27 - 1)
                    dd(i, hi) = wrec(27 + k * 27 - 1)

                    taday(i) = taday(i) + ta(i, nreinlsg)
                    ghdm(i) = ghdm(i) + Gh(i, nreinlsg)
                    If ta(i, nreinlsg) < taminday(i) Then taminday(i) = ta(i, nreinlsg)
                    If ta(i, nreinlsg) > tamaxday(i) Then tamaxday(i) = ta(i, nreinlsg)
                    rhody(i) = rhody(i) + albedo(i, hi)
                    dsum = dsum + ppt(i, nreinlsg)
                    ffei(mona) = ffei(mona) + FFE(i, nreinlsg)
                    ffni(mona) = ffni(mona) + FFN(i, nreinlsg)
                    tti(mona) = tti(mona) + ta(i, nreinlsg)
                    rhi(mona) = rhi(mona) + rh(i, nreinlsg)
                    ppi(mona) = ppi(mona) + prs(i, nreinlsg)
                    ghi(mona) = ghi(mona) + Gh(i, nreinlsg)
                    ffi(mona) = ffi(mona) + ff(i, nreinlsg)
                    tdi(mona) = tdi(mona) + tatp(i, nreinlsg)
                    tpsi(mona) = tpsi(mona) + tatf(i, nreinlsg)
                    bgi(mona) = bgi(mona) + bew(i, nreinlsg)
                    mxmon(mona) = mxmon(mona) + mx(i, nreinlsg)

                    irdmon(mona) = irdmon(mona) + ird(i, nreinlsg)
                    irvmon(mona) = irvmon(mona) + irv(i, nreinlsg)
                    ' Only non-negative hourly precipitation is summed, in rrsum so that tenths are
                    ' kept, and mntag counts the hours that were used.
                    If ppt(i, nreinlsg) >= 0 Then
                        rrsum(mona) = rrsum(mona) + ppt(i, nreinlsg)
                        mntag(mona) = mntag(mona) + 1
                    End If
                    sdi(mona) = -999
                    mnm(mona) = mnm(mona) + 1
                    nreinlsg = nreinlsg + 1
                Next k
            End While
            ' The loop counts a rain day only when the next day starts, so the last day is checked
            ' here.
            If dsum > 10 Then rdi(mona) = rdi(mona) + 1
            FileClose(nra)
        Catch ex As Exception
            FileClose(nra)
            ' The file is closed before rethrowing. Only the message is passed on, and the
            ' original exception type and stack are not.
            Throw New Exception(ex.Message)
        End Try

        For mona = 0 To 11
            tamindm(mona) = 0
            tamaxdm(mona) = 0
            minti(mona) = 50
            maxti(mona) = -50
            ' Daily values are read from the index that tnr returns for the month, running for
            ' DaysPerMonth days. The monthly extremes and the means of daily minimum and maximum
            ' are taken from these days.
            For dofm = 0 To DaysPerMonth(mona) - 1
                i = dofm + tnr(mona + 1, sy(mona + 1))
                If taminday(i) < minti(mona) Then minti(mona) = taminday(i)
                If tamaxday(i) > maxti(mona) Then maxti(mona) = tamaxday(i)
                tamindm(mona) = tamindm(mona) + taminday(i)
                tamaxdm(mona) = tamaxdm(mona) + tamaxday(i)
            Next dofm
            tamindm(mona) = tamindm(mona) / DaysPerMonth(mona)
            tamaxdm(mona) = tamaxdm(mona) / DaysPerMonth(mona)
        Next mona

        For i = 0 To 365
            ' Each day holds 24 hourly values, so dividing by 24 gives the daily mean.
            taday(i) = taday(i) / 24
            ghdm(i) = ghdm(i) / 24
            If GHmaxDy(i) > 0 Then
                ' The daily clearness ratio is the mean hourly irradiance over GHmaxDy. It falls
                ' back to 0 when GHmaxDy is not positive, which avoids division by zero.
                ktdy(i) = ghdm(i) / GHmaxDy(i)
            Else
                ktdy(i) = 0
            End If
            If rhody(i) > 0 Then
                ' A day whose albedo sum is not positive is marked -999 instead of given a mean.
                rhody(i) = rhody(i) / 24
            Else
                rhody(i) = -999
            End If
        Next i
        rdi(12) = 0
        For mona = 0 To 11
            rdi(12) = rdi(12) + rdi(mona)
            ' Monthly sums are divided by the month's hour count. For example, a 31-day month is
            ' divided by 744.
            ffei(mona) = ffei(mona) / (DaysPerMonth(mona) * 24)
            ffni(mona) = ffni(mona) / (DaysPerMonth(mona) * 24)
            tti(mona) = tti(mona) / (DaysPerMonth(mona) * 24)
            rhi(mona) = rhi(mona) / (DaysPerMonth(mona) * 24)
            ppi(mona) = ppi(mona) / (DaysPerMonth(mona) * 24)
            ghi(mona) = ghi(mona) / (DaysPerMonth(mona) * 24)
            ffi(mona) = ffi(mona) / (DaysPerMonth(mona) * 24)
            tdi(mona) = tdi(mona) / (DaysPerMonth(mona) * 24)
            tpsi(mona) = tpsi(mona) / (DaysPerMonth(mona) * 24)
            mxmon(mona) = mxmon(mona) / (DaysPerMonth(mona) * 24)
            irdmon(mona) = irdmon(mona) / (DaysPerMonth(mona) * 24)
            irvmon(mona) = irvmon(mona) / (DaysPerMonth(mona) * 24)
            ' A monthly precipitation total is kept only when more than 300 hours were valid.
            ' Otherwise it is marked -999.
            If mntag(mona) > 300 Then
                rri(mona) = CShort(rrsum(mona))
            Else
                rri(mona) = -999
            End If


            bgi(mona) = -999
            sdi(mona) = -999
            ' Slot 12 collects the sum of the monthly means and is divided by 12 afterwards. Every
            ' month therefore counts equally, whatever its length.
            ffei(12) = ffei(12) + ffei(mona)
            ffni(12) = ffni(12) + ffni(mona)
            tti(12) = tti(12) + tti(mona)
            rhi(12) = rhi(12) + rhi(mona)
            ppi(12) = ppi(12) + ppi(mona)
            ghi(12) = ghi(12) + ghi(mona)
            ffi(12) = ffi(12) + ffi(mona)
            tdi(12) = tdi(12) + tdi(mona)
            tpsi(12) = tpsi(12) + tpsi(mona)
            mxmon(12) = mxmon(12) + mxmon(mona)
            irdmon(12) = irdmon(12) + irdmon(mona)
            irvmon(12) = irvmon(12) + irvmon(mona)
            bgi(12) = -999
            rri(12) = CShort(rri(12) + rri(mona))
            sdi(12) = -999
            ' Direction comes from the arctangent of the mean north component over the mean east
            ' component. A positive east component is offset from 90 and a negative one from 270.
            ' A pure north or south component gives 360 or 180. When both are zero, ddi keeps its
            ' earlier value.
            If ffei(mona) > 0 Then
                ddi(mona) = CShort(90 - RDTODG * Math.Atan(ffni(mona) / ffei(mona)))
            ElseIf ffei(mona) < 0 Then
                ddi(mona) = CShort(270 - RDTODG * Math.Atan(ffni(mona) / ffei(mona)))
            ElseIf ffni(mona) > 0 Then
                ddi(mona) = 360
            ElseIf ffni(mona) < 0 Then
                ddi(mona) = 180
            End If
        Next mona
        ' The annual precipitation sum already holds any -999 month. This check replaces the sum
        ' with -999 when any month from 0 to 11 is missing.
        If Array.IndexOf(rri, -999S, 0, 12) >= 0 Then rri(12) = -999
        ffei(12) = ffei(12) / 12
        ffni(12) = ffni(12) / 12
        tti(12) = tti(12) / 12
        rhi(12) = rhi(12) / 12
        ppi(12) = ppi(12) / 12
        ghi(12) = ghi(12) / 12
        ffi(12) = ffi(12) / 12
        tdi(12) = tdi(12) / 12
        tpsi(12) = tpsi(12) / 12
        mxmon(12) = mxmon(12) / 12
        irdmon(12) = irdmon(12) / 12
        irvmon(12) = irvmon(12) / 12
        bgi(12) = -999
        sdi(12) = -999
        ' The annual direction is marked -999 when the mean of ff is not positive, before the same
        ' quadrant rules are applied.
        If ffi(12) <= 0 Then
            ddi(12) = -999
        ElseIf ffei(12) > 0 Then
            ddi(12) = CShort(90 - RDTODG * Math.Atan(ffni(12) / ffei(12)))
        ElseIf ffei(12) < 0 Then
            ddi(12) = CShort(270 - RDTODG * Math.Atan(ffni(12) / ffei(12)))
        ElseIf ffni(12) > 0 Then
            ddi(12) = 360
        ElseIf ffni(12) < 0 Then
            ddi(12) = 180
        End If
        winddir_proportion()
        SIF = -1
        SGF = True

    End Sub

End Module
