' Loads one station's monthly climate record and assigns the station numbers that select it.
' DRYNummer turns SIndex into the record number DRYNr, plus SMANr, the flag SHHF and the short
' code SKuerzel. SMANummer finds SMANr and SHHF from a five-digit code instead. DRYm reads record
' DRYNr into the shared per-parameter arrays, so DRYNr has to be set before DRYm runs. Slots 0–11
' of each array hold one value per month and slot 12 holds the year's mean or total.
Option Strict Off
Option Explicit On

Partial Module InterPolation

    Public Sub DRYm()
        ' 144 Singles of 4 bytes each make 576 bytes, the record length used in FileOpen, so one
        ' FileGet fills the whole buffer. Static keeps the array between calls.
        Static q(143) As Single
        Dim ih As Short
        ih = FreeFile()

        ' The file is opened read-only in random mode, with a fixed 576-byte record for each
        ' station.
        FileOpen(ih, datadir & "drymm2.rdm", OpenMode.Random, OpenAccess.Read, , 576)
        ' DRYNr is the record number, so the station's position in the file picks its data.
        FileGet(ih, q, DRYNr)

        ' Slot 12 of each array is reset because the loop below adds each month into it.
        ffei(12) = 0
        ffni(12) = 0
        tti(12) = 0
        rhi(12) = 0
        ppi(12) = 0
        ghi(12) = 0
        ffi(12) = 0
        tdi(12) = 0
        tpsi(12) = 0
        bgi(12) = 0
        rri(12) = 0
        sdi(12) = 0

        ' The record is laid out in blocks of 12 months, so month i of the block at offset k is
        ' q(i + k). For example, rhi for month 3 comes from q(39).
        For i As Short = 0 To 11
            ffei(i) = q(i)
            ffei(12) = ffei(12) + ffei(i)
            tti(i) = q(i + 24)
            tti(12) = tti(12) + tti(i)
            rhi(i) = q(i + 36)
            rhi(12) = rhi(12) + rhi(i)
            ppi(i) = q(i + 48)
            ppi(12) = ppi(12) + ppi(i)
            rri(i) = q(i + 60)
            rri(12) = rri(12) + rri(i)
            ghi(i) = q(i + 72)
            ghi(12) = ghi(12) + ghi(i)
            sdi(i) = q(i + 84)
            sdi(12) = sdi(12) + sdi(i)
            ffi(i) = q(i + 96)
            ffi(12) = ffi(12) + ffi(i)
            tdi(i) = q(i + 108)
            tdi(12) = tdi(12) + tdi(i)
            tpsi(i) = q(i + 120)
            tpsi(12) = tpsi(12) + tpsi(i)
            bgi(i) = q(i + 132)
            bgi(12) = bgi(12) + bgi(i)
            ' ffi is the speed and ffei one component, so the other component comes from
            ' Pythagoras and is never negative. For example, ffi=5 and ffei=3 give ffni=4, and
            ' then ddi = 90 − atan(4/3)° ≈ 36.87. If ffei is larger than ffi, Math.Sqrt gives NaN.
            ffni(i) = CSng(Math.Sqrt(Math.Pow(ffi(i), 2) - Math.Pow(ffei(i), 2)))
            ffni(12) = ffni(12) + ffni(i)
            ' RDTODG is 180/π, converting the Atan result to degrees. The result is measured
            ' clockwise from the ffni axis. For example, ffei=3 and ffni=3 give Atan(1)=45° and
            ' ddi=45, while ffei=-3 and ffni=3 give 270-(-45)=315.
            If ffei(i) > 0.0# Then
                ddi(i) = 90 - RDTODG * Math.Atan(ffni(i) / ffei(i))
            ElseIf ffei(i) < 0.0# Then
                ddi(i) = 270 - RDTODG * Math.Atan(ffni(i) / ffei(i))
            ElseIf ffni(i) > 0.0# Then
                ' A zero ffei with positive ffni gives 360 rather than 0. If both components are
                ' zero, ddi(i) keeps whatever value it had before.
                ddi(i) = 360
            ElseIf ffni(i) < 0.0# Then
                ddi(i) = 180
            End If
        Next i

        ' The file is closed once all twelve months are copied, so the handle from FreeFile is not
        ' held past this call.
        FileClose(ih)

        ' The yearly direction comes from the mean components, not from averaging the twelve
        ' monthly angles, which would fail near north (for example 350 and 10 averaging to 180).
        ffei(12) = ffei(12) / 12.0#
        ffni(12) = ffni(12) / 12.0#
        ' ffi(12) is still the 12-month sum at this point, so this test checks whether the summed
        ' speed is zero or negative before it is averaged further down.
        If ffi(12) <= 0.0# Then
            ' -999 marks that no yearly direction exists.
            ddi(12) = -999
        ElseIf ffei(12) > 0.0# Then
            ddi(12) = 90 - RDTODG * Math.Atan(ffni(12) / ffei(12))
        ElseIf ffei(12) < 0.0# Then
            ddi(12) = 270 - RDTODG * Math.Atan(ffni(12) / ffei(12))
        ElseIf ffni(12) > 0.0# Then
            ddi(12) = 360
        ElseIf ffni(12) < 0.0# Then
            ddi(12) = 180
        End If
        ' rri(12) and sdi(12) are not divided here, so they stay 12-month totals while the other
        ' yearly slots become means.
        tti(12) = tti(12) / 12.0#
        rhi(12) = rhi(12) / 12.0#
        ppi(12) = ppi(12) / 12.0#
        ghi(12) = ghi(12) / 12.0#
        ffi(12) = ffi(12) / 12.0#
        tdi(12) = tdi(12) / 12.0#
        tpsi(12) = tpsi(12) / 12.0#
        bgi(12) = bgi(12) / 12.0#
        SIF = -1
    End Sub
    ''' <summary>
    ''' Maps SIndex to the station's numbers and flags. Indexes 101–122 each have a fixed DRYNr,
    ''' SMANr, SHHF and SKuerzel. Indexes from 123 up get only SHHF and a computed DRYNr.
    ''' </summary>
    Public Sub DRYNummer()
        ' DRYNr and SMANr are reset to 0 so that an index with no match leaves them at 0. SKuerzel
        ' is not reset, so it keeps its earlier value for indexes outside 101–122.
        SHHF = False
        DRYNr = 0
        SMANr = 0
        ' Numeric cases are used here, while SMANummer compares SIndex with string literals. Both
        ' work under Option Strict Off through implicit conversion.
        Select Case SIndex
            Case 101
                DRYNr = 16
                SMANr = 53
                SHHF = False
                SKuerzel = "BERD"
            Case 102
                DRYNr = 10
                SMANr = 31
                SHHF = False
                SKuerzel = "GVED"
            Case 103
                DRYNr = 15
                SMANr = 48
                SHHF = False
                SKuerzel = "BASD"
            Case 104
                DRYNr = 3
                SMANr = 19
                SHHF = True
                SKuerzel = "CHUD"
            Case 105
                DRYNr = 14
                SMANr = 44
                SHHF = False
                SKuerzel = "SMAD"
            Case 106
                DRYNr = 1
                SMANr = 14
                SHHF = True
                SKuerzel = "ALTD"
            Case 107
                DRYNr = 7
                SMANr = 28
                SHHF = True
                SKuerzel = "DAVD"
            Case 108
                DRYNr = 9
                SMANr = 30
                SHHF = True
                SKuerzel = "GLAD"
            Case 109
                DRYNr = 6
                SMANr = 25
                SHHF = True
                SKuerzel = "INTD"
            Case 110
                DRYNr = 12
                SMANr = 38
                SHHF = False
                SKuerzel = "CDFD"
            Case 111
                DRYNr = 5
                SMANr = 22
                SHHF = False
                SKuerzel = "MAGD"
            Case 112
                DRYNr = 13
                SMANr = 41
                SHHF = False
                SKuerzel = "LUZD"
            Case 113
                DRYNr = 2
                SMANr = 18
                SHHF = True
                SKuerzel = "SAMD"
            Case 114
                DRYNr = 4
                SMANr = 21
                SHHF = True
                SKuerzel = "SIOD"
            Case 115
                DRYNr = 8
                SMANr = 29
                SHHF = False
                SKuerzel = "STGD"
            Case 116
                DRYNr = 11
                SMANr = 32
                SHHF = False
                SKuerzel = "KLOD"
            Case 117
                DRYNr = 17
                SMANr = 54
                SHHF = False
                SKuerzel = "GUTD"
            Case 118
                DRYNr = 18
                SMANr = 17
                SHHF = False
                SKuerzel = "LUGD"
            Case 119
                DRYNr = 19
                SMANr = 10
                SHHF = False
                SKuerzel = "MVED"
            Case 120
                DRYNr = 20
                SMANr = 2
                SHHF = False
                SKuerzel = "PAYD"
            Case 121
                DRYNr = 21
                SMANr = 34
                SHHF = False
                SKuerzel = "PUYD"
            Case 122
                DRYNr = 22
                SMANr = 4
                SHHF = False
                SKuerzel = "WYND"
            ' From 123 on, each case only chooses SHHF. Index 157 has no case, so it keeps the
            ' False set at the start.
            Case 123 To 130
                SHHF = False
            Case 131
                SHHF = True
            Case 132
                SHHF = False
            Case 133, 134
                SHHF = True
            Case 135 To 141
                SHHF = False
            Case 142 To 144
                SHHF = True
            Case 145
                SHHF = False
            Case 146, 147
                SHHF = False
            Case 148
                SHHF = False
            Case 149
                SHHF = True
            Case 150, 151
                SHHF = False
            Case 152
                SHHF = True
            Case 153, 154
                SHHF = False
            Case 155, 156
                SHHF = True
            Case 158 To 161
                SHHF = False
            Case 162
                SHHF = True
            Case 163
                SHHF = False
            Case 164 To 166
                SHHF = True
            Case 167
                SHHF = False
            Case 168 To 172
                SHHF = True
            Case 173, 174
                SHHF = False
            Case 175, 176
                SHHF = True
            Case 177 To 182
                SHHF = False
            Case 183 To 190
                SHHF = True
            Case 191, 192
                SHHF = False
            Case 193 To 196
                SHHF = True
            Case 197, 198
                SHHF = False
            Case 199, 200
                SHHF = True
            Case 201 To 218
                SHHF = False
            Case 219, 220
                SHHF = True
            Case 221, 222
                SHHF = False
            Case 223, 224
                SHHF = True
            Case 225, 226
                SHHF = False
            Case 227 To 230
                SHHF = True
            Case 231, 232
                SHHF = False
            Case 233 To 236
                SHHF = True
            Case 237, 238
                SHHF = False
            Case 239 To 242
                SHHF = True
            Case 243, 244
                SHHF = False
            Case 245, 246
                SHHF = True
            Case 247, 248, 249, 250
                SHHF = False
        End Select
        ' Record numbers above 22 follow directly from the index, for example SIndex 150 gives
        ' DRYNr 50. This also applies above 250, where no case matched and SHHF stays False. SMANr
        ' remains 0 for all of these.
        If SIndex >= 123 Then DRYNr = SIndex - 100
        SHHIF = False

        ' When no record number was found, for example for an SIndex below 101, a type-1 station
        ' is switched to type 5.
        If DRYNr = 0 And STyp = 1 Then STyp = 5
    End Sub
    ''' <summary>
    ''' Finds SMANr and SHHF for a five-digit station code. Each If is checked in turn with no early
    ''' exit. The codes are distinct, so at most one If sets the values.
    ''' </summary>
    Public Sub SMANummer()
        ' Resetting first means a code that is not in the list gives SMANr 0 and SHHF False,
        ' rather than values left from an earlier call.
        SHHF = False
        SMANr = 0
        ' SIndex is compared with string literals, and under Option Strict Off the values are
        ' converted implicitly for the comparison.
        If SIndex = "67020" Then SMANr = 1


        If SIndex = "66100" Then SMANr = 2
        If SIndex = "67300" Then
            SMANr = 3
            SHHF = True
        End If
        If SIndex = "66430" Then SMANr = 4
        If SIndex = "66800" Then SMANr = 5
        If SIndex = "69900" Then
            SMANr = 6
            SHHF = True
        End If
        If SIndex = "67120" Then
            SMANr = 7
            SHHF = True
        End If
        If SIndex = "66090" Then SMANr = 8
        If SIndex = "66160" Then SMANr = 9
        If SIndex = "67240" Then
            SMANr = 10
            SHHF = True
        End If
        If SIndex = "67480" Then
            SMANr = 11
            SHHF = True
        End If
        If SIndex = "66050" Then SMANr = 12
        If SIndex = "66590" Then SMANr = 13
        If SIndex = "66720" Then
            SMANr = 14
            SHHF = True
        End If
        If SIndex = "67450" Then
            SMANr = 15
            SHHF = True
        End If
        If SIndex = "67530" Then
            SMANr = 16
            SHHF = True
        End If
        If SIndex = "67700" Then SMANr = 17
        If SIndex = "67920" Then
            SMANr = 18
            SHHF = True
        End If
        If SIndex = "67860" Then
            SMANr = 19
            SHHF = True
        End If
        If SIndex = "66390" Then SMANr = 20
        If SIndex = "67200" Then
            SMANr = 21
            SHHF = True
        End If
        If SIndex = "67620" Then SMANr = 22
        If SIndex = "66040" Then SMANr = 23
        If SIndex = "67710" Then SMANr = 24
        If SIndex = "67340" Then
            SMANr = 25
            SHHF = True
        End If
        If SIndex = "67820" Then
            SMANr = 26
            SHHF = True
        End If
        If SIndex = "67880" Then
            SMANr = 27
            SHHF = True
        End If
        If SIndex = "67840" Then
            SMANr = 28
            SHHF = True
        End If
        If SIndex = "66810" Then SMANr = 29
        If SIndex = "66850" Then
            SMANr = 30
            SHHF = True
        End If
        If SIndex = "67000" Then SMANr = 31
        If SIndex = "66700" Then SMANr = 32
        If SIndex = "67500" Then SMANr = 33
        If SIndex = "67110" Then SMANr = 34
        If SIndex = "67170" Then
            SMANr = 35
            SHHF = True
        End If
        If SIndex = "67350" Then
            SMANr = 36
            SHHF = True
        End If
        If SIndex = "67270" Then
            SMANr = 37
            SHHF = True
        End If
        If SIndex = "66120" Then SMANr = 38
        If SIndex = "66450" Then SMANr = 39
        If SIndex = "66330" Then SMANr = 40
        If SIndex = "66500" Then SMANr = 41
        If SIndex = "66550" Then
            SMANr = 42
            SHHF = True
        End If
        If SIndex = "66200" Then SMANr = 43
        If SIndex = "66600" Then SMANr = 44
        If SIndex = "67830" Then
            SMANr = 45
            SHHF = True
        End If
        If SIndex = "67800" Then SMANr = 46
        If SIndex = "67910" Then SMANr = 47
        If SIndex = "66010" Then SMANr = 48
        If SIndex = "67940" Then
            SMANr = 49
            SHHF = True
        End If
        If SIndex = "67980" Then
            SMANr = 50
            SHHF = True
        End If
        If SIndex = "67050" Then SMANr = 51
        If SIndex = "66190" Then SMANr = 52
        If SIndex = "66310" Then SMANr = 53
        If SIndex = "66210" Then SMANr = 54
        If SIndex = "66730" Then SMANr = 55
        If SIndex = "66790" Then SMANr = 56
        If SIndex = "66640" Then SMANr = 57
        If SIndex = "67600" Then SMANr = 58
        If SIndex = "67590" Then SMANr = 59
        If SIndex = "67220" Then
            SMANr = 60
            SHHF = True
        End If
        If SIndex = "67440" Then
            SMANr = 61
            SHHF = True
        End If
        If SIndex = "67560" Then
            SMANr = 62
            SHHF = True
        End If
        If SIndex = "66690" Then SMANr = 63
        If SIndex = "66280" Then SMANr = 64
        ' When no code matched, a type-2 station is switched to type 5, in the same way DRYNummer
        ' does for type 1.
        If SMANr = 0 And STyp = 2 Then STyp = 5
    End Sub

End Module
