' Loads long-term monthly climate values for one weather station from an Access database into
' module-level arrays. The station comes from the module-level SIndex, and each value is written
' to column iii of its array. The st argument picks one element table, or all eight when st is 0.
' Period_Adaption picks the table suffix for temperature, wind speed, precipitation and dewpoint,
' and Period_AdaptionR picks the radiation table. Each element fills rows 0 to 11 with months and
' row 12 with an annual figure, or sets all 13 rows to -999 when the station has no row.
Imports System.Data.OleDb
Partial Module InterPolation
    ''' <summary>
    ''' iii is the only column written in every output array; the station to look up is not a
    ''' parameter but the module-level SIndex, which must be set before the call.
    ''' </summary>
    Public Sub ReadSta(ByVal iii As Short, ByVal st As Short)
        Dim j As Single
        Dim i As Single


        Dim Datenbank As String
        Dim SQL As String
        Dim jj As Short
        Dim Jahr As String
        Dim Befehl As OleDbCommand
        Dim Verbindung As OleDbConnection
        Dim Reader As OleDbDataReader
        Static p(12) As Single
        Dim SP As String
        Dim X(12) As Single
        Dim Y(12) As Single
        Dim A(12) As Single
        Dim T(12) As Single
        Dim B(11) As Single
        ' The database file name is appended to datadir, and the Jet 4.0 OLE DB provider in the
        ' connection string is the one that opens .mdb files.
        Datenbank = datadir & "dat2005pwv.mdb"
        Dim Zeichenfolge As String = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & _
            Datenbank & ";Jet OLEDB:Database Password=<database-password>;"
        Verbindung = New OleDbConnection(Zeichenfolge)
        ' Period_Adaption 0 reads tables such as temperature_6190, 1 reads temperature_9605, and
        ' any other value appends no suffix to the table names.
        SP = ""

        Select Case Period_Adaption
            Case 0
                SP = "_6190"
            Case 1
                SP = "_9605"
        End Select


        ' st 0 loads radiation, temperature, wind speed, wind direction, precipitation, sunshine,
        ' dewpoint and rainy days over one connection; 1 and 3 to 9 load one element each in that
        ' order; any other value opens nothing and changes no array.
        Select Case st
            Case 0
                Verbindung.Open()
                ' Radiation ignores SP and has its own flag: 0 selects radiation_6190, any other
                ' value radiation_8100.
                If Period_AdaptionR = 0 Then
                    ' SIndex is concatenated straight into the SQL text as the wmonr value, so it
                    ' is compared as a literal, not a parameter.
                    SQL = "SELECT * FROM radiation_6190 WHERE [wmonr] = " & SIndex
                Else
                    SQL = "SELECT * FROM radiation_8100 WHERE [wmonr] = " & SIndex
                End If
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                ' HasRows separates a station that is absent from one that is present; an absent
                ' station gets -999 in all 13 rows, and the wind direction block below treats
                ' values at -900 or below as missing.
                If Reader.HasRows Then
                    ' If several rows match, each one overwrites the months and restarts the
                    ' annual total, so only the last row read remains.
                    While Reader.Read
                        GHi2(12, iii) = 0
                        For jj = 0 To 11
                            ' Jahr is a String, so jj + 1 is converted to text: jj = 0 gives "1"
                            ' and column gh1, jj = 11 gives gh12.
                            Jahr = jj + 1
                            GHi2(jj, iii) = Reader("gh" & Jahr)
                            GHi2(12, iii) = GHi2(12, iii) + GHi2(jj, iii)
                        Next jj
                        ' Dividing the 12-month sum makes row 12 an annual mean, for example
                        ' months summing to 1200 give 100.
                        GHi2(12, iii) = GHi2(12, iii) / 12
                    End While
                Else
                    ' The loop runs to 12 so the annual slot is marked missing along with the
                    ' months.
                    For jj = 0 To 12
                        GHi2(jj, iii) = -999
                    Next jj
                End If

                ' Temperature takes the SP suffix and, like radiation, stores an annual mean in
                ' row 12.
                SQL = "SELECT * FROM temperature" & SP & " WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        TTi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            TTi2(jj, iii) = Reader("tt" & Jahr)
                            TTi2(12, iii) = TTi2(12, iii) + TTi2(jj, iii)
                        Next jj
                        TTi2(12, iii) = TTi2(12, iii) / 12
                    End While
                Else
                    For jj = 0 To 12
                        TTi2(jj, iii) = -999
                    Next jj
                End If

                ' Wind speed is loaded before wind direction in this branch because the direction
                ' block weights each month by FFi2 for the same column.
                SQL = "SELECT * FROM windspeed" & SP & " WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        FFi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            FFi2(jj, iii) = Reader("ff" & Jahr)
                            FFi2(12, iii) = FFi2(12, iii) + FFi2(jj, iii)
                        Next jj
                        FFi2(12, iii) = FFi2(12, iii) / 12
                    End While
                Else
                    For jj = 0 To 12
                        FFi2(jj, iii) = -999
                    Next jj
                End If

                SQL = "SELECT * FROM winddirection WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        DDi2(12, iii) = 0
                        ' i and j restart for each row read; j gathers the speed-weighted north
                        ' components and i the east components.
                        i = 0
                        j = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            DDi2(jj, iii) = Reader("dd" & Jahr)
                            ' Row 12 starts at 0 and acts as a validity flag while months are
                            ' read; the <> -999 test keeps the running sum from moving it off -999
                            ' once set.
                            If DDi2(12, iii) <> -999 Then DDi2(12, iii) = DDi2(12, iii) + DDi2(jj, iii)
                            ' And evaluates all three tests; one month with a missing direction or
                            ' speed makes the annual direction -999, though later months are still
                            ' stored in rows 0 to 11.
                            If DDi2(jj, iii) > -900 And FFi2(jj, iii) > -900 And DDi2(12, iii) <> -999 Then
                                ' Directions are bearings clockwise from
                                ' north, so cosine gives the north part and sine the east part.
                                ' Weighting by speed lets windy months dominate the mean.
                                j = FFi2(jj, iii) * Math.Cos(DDi2(jj, iii) * DGTORD) + j
                                i = FFi2(jj, iii) * Math.Sin(DDi2(jj, iii) * DGTORD) + i

                            Else
                                DDi2(12, iii) = -999

                            End If

                        Next jj

                        ' Only a year with all twelve directions and speeds gets an annual
                        ' direction; a zero or negative mean speed has no usable vector and is
                        ' marked -999.
                        If DDi2(12, iii) <> -999 Then
                            If FFi2(12, iii) <= 0 Then
                                DDi2(12, iii) = -999
                            ElseIf i > 0 Then
                                ' Atan(j/i) is the angle from east,
                                ' counterclockwise, and 90 minus it turns that into a bearing. For
                                ' example, every month at 90 degrees and 3 m/s gives i = 36 and j
                                ' = 0, which yields 90.
                                DDi2(12, iii) = 90 - RDTODG * Math.Atan(j / i)
                            ElseIf i < 0 Then
                                ' For i < 0 Atan returns an angle on the opposite half-plane, so
                                ' 270 replaces 90: all months at 225 degrees and 3 m/s give i = j
                                ' ≈ -25.5, Atan(1) is 45 degrees, and 270 - 45 = 225.
                                DDi2(12, iii) = 270 - RDTODG * Math.Atan(j / i)
                            Else
                                ' With no east component the mean wind is due north or south;
                                ' north is stored as 360 rather than 0, and south as 180.
                                If j > 0 Then
                                    DDi2(12, iii) = 360
                                ElseIf j < 0 Then
                                    DDi2(12, iii) = 180
                                End If

                            End If

                        End If

                    End While
                Else
                    For jj = 0 To 12
                        DDi2(jj, iii) = -999
                    Next jj
                End If

                ' Precipitation keeps row 12 as a 12-month total, not divided by 12, so 50 in
                ' every month gives 600.
                SQL = "SELECT * FROM precipitation" & SP & " WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        RRi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            RRi2(jj, iii) = Reader("rr" & Jahr)
                            RRi2(12, iii) = RRi2(12, iii) + RRi2(jj, iii)
                        Next jj
                    End While
                Else
                    For jj = 0 To 12
                        RRi2(jj, iii) = -999
                    Next jj
                End If

                ' Sunshine has no period suffix and, like precipitation, stores an annual total.
                SQL = "SELECT * FROM sunshine WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        Sdi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            Sdi2(jj, iii) = Reader("sd" & Jahr)
                            Sdi2(12, iii) = Sdi2(12, iii) + Sdi2(jj, iii)
                        Next jj
                    End While
                Else
                    For jj = 0 To 12
                        Sdi2(jj, iii) = -999
                    Next jj
                End If

                ' Dewpoint takes the SP suffix and stores an annual mean, like temperature.
                SQL = "SELECT * FROM dewpoint" & SP & " WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        Tdi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            Tdi2(jj, iii) = Reader("td" & Jahr)
                            Tdi2(12, iii) = Tdi2(12, iii) + Tdi2(jj, iii)
                        Next jj
                        Tdi2(12, iii) = Tdi2(12, iii) / 12
                    End While
                Else
                    For jj = 0 To 12
                        Tdi2(jj, iii) = -999
                    Next jj
                End If

                ' Rainy days have no period suffix and store an annual total in row 12.
                SQL = "SELECT * FROM rainydays WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        Rdi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            Rdi2(jj, iii) = Reader("rd" & Jahr)
                            Rdi2(12, iii) = Rdi2(12, iii) + Rdi2(jj, iii)
                        Next jj
                    End While
                Else
                    For jj = 0 To 12
                        Rdi2(jj, iii) = -999
                    Next jj
                End If
                ' The one connection serves all eight queries in this branch and is closed only
                ' after the last one.
                Verbindung.Close()

            ' Cases 1 and 3 to 9 each repeat one block from case 0 with their own open and close,
            ' so a change to an element's query or annual rule must be made in both places to keep
            ' results identical.
            Case 1
                Verbindung.Open()
                If Period_AdaptionR = 0 Then
                    SQL = "SELECT * FROM radiation_6190 WHERE [wmonr] = " & SIndex
                Else
                    SQL = "SELECT * FROM radiation_8100 WHERE [wmonr] = " & SIndex
                End If
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        GHi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            GHi2(jj, iii) = Reader("gh" & Jahr)
                            GHi2(12, iii) = GHi2(12, iii) + GHi2(jj, iii)
                        Next jj
                        GHi2(12, iii) = GHi2(12, iii) / 12
                    End While
                Else
                    For jj = 0 To 12
                        GHi2(jj, iii) = -999
                    Next jj
                End If
                Verbindung.Close()

            ' Temperature alone, with the same suffix and annual mean as in case 0.
            Case 3
                Verbindung.Open()
                SQL = "SELECT * FROM temperature" & SP & " WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        TTi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            TTi2(jj, iii) = Reader("tt" & Jahr)
                            TTi2(12, iii) = TTi2(12, iii) + TTi2(jj, iii)
                        Next jj
                        TTi2(12, iii) = TTi2(12, iii) / 12
                    End While
                Else
                    For jj = 0 To 12
                        TTi2(jj, iii) = -999
                    Next jj
                End If
                Verbindung.Close()

            ' Wind speed alone; for the same iii it has to run before case 5, whose direction mean
            ' depends on these values.
            Case 4
                Verbindung.Open()
                SQL = "SELECT * FROM windspeed" & SP & " WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        FFi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            FFi2(jj, iii) = Reader("ff" & Jahr)
                            FFi2(12, iii) = FFi2(12, iii) + FFi2(jj, iii)
                        Next jj
                        FFi2(12, iii) = FFi2(12, iii) / 12
                    End While
                Else
                    For jj = 0 To 12
                        FFi2(jj, iii) = -999
                    Next jj
                End If
                Verbindung.Close()

            ' This branch does not load wind speed; it weights by whatever FFi2 already holds for
            ' column iii, so st 4 or 0 for the same station and column must come first, and a -999
            ' there makes the annual direction -999.
            Case 5
                Verbindung.Open()
                SQL = "SELECT * FROM winddirection WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        DDi2(12, iii) = 0
                        i = 0
                        j = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            DDi2(jj, iii) = Reader("dd" & Jahr)
                            If DDi2(12, iii) <> -999 Then DDi2(12, iii) = DDi2(12, iii) + DDi2(jj, iii)
                            If DDi2(jj, iii) > -900 And FFi2(jj, iii) > -900 And DDi2(12, iii) <> -999 Then
                                j = FFi2(jj, iii) * Math.Cos(DDi2(jj, iii) * DGTORD) + j
                                i = FFi2(jj, iii) * Math.Sin(DDi2(jj, iii) * DGTORD) + i

                            Else
                                DDi2(12, iii) = -999

                            End If

                        Next jj

                        If DDi2(12, iii) <> -999 Then
                            If FFi2(12, iii) <= 0 Then
                                DDi2(12, iii) = -999
                            ElseIf i > 0 Then
                                ' Same vector-mean rule as in case 0: all months at 45 degrees
                                ' give i = j, Atan(1) is 45 degrees, and 90 - 45 = 45.
                                DDi2(12, iii) = 90 - RDTODG * Math.Atan(j / i)
                            ElseIf i < 0 Then
                                DDi2(12, iii) = 270 - RDTODG * Math.Atan(j / i)
                            Else
                                If j > 0 Then
                                    DDi2(12, iii) = 360
                                ElseIf j < 0 Then
                                    DDi2(12, iii) = 180
                                End If

                            End If

                        End If

                    End While
                Else
                    For jj = 0 To 12
                        DDi2(jj, iii) = -999
                    Next jj
                End If
                Verbindung.Close()

            ' Precipitation alone; row 12 stays a total.
            Case 6
                Verbindung.Open()
                SQL = "SELECT * FROM precipitation" & SP & " WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        RRi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            RRi2(jj, iii) = Reader("rr" & Jahr)
                            RRi2(12, iii) = RRi2(12, iii) + RRi2(jj, iii)
                        Next jj
                    End While
                Else
                    For jj = 0 To 12
                        RRi2(jj, iii) = -999
                    Next jj
                End If
                Verbindung.Close()

            ' Sunshine alone, unsuffixed, with an annual total.
            Case 7
                Verbindung.Open()
                SQL = "SELECT * FROM sunshine WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        Sdi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            Sdi2(jj, iii) = Reader("sd" & Jahr)
                            Sdi2(12, iii) = Sdi2(12, iii) + Sdi2(jj, iii)
                        Next jj
                    End While
                Else
                    For jj = 0 To 12
                        Sdi2(jj, iii) = -999
                    Next jj
                End If
                Verbindung.Close()

            ' Dewpoint alone; row 12 is divided by 12 into a mean.
            Case 8
                Verbindung.Open()
                SQL = "SELECT * FROM dewpoint" & SP & " WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        Tdi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            Tdi2(jj, iii) = Reader("td" & Jahr)
                            Tdi2(12, iii) = Tdi2(12, iii) + Tdi2(jj, iii)
                        Next jj
                        Tdi2(12, iii) = Tdi2(12, iii) / 12
                    End While
                Else
                    For jj = 0 To 12
                        Tdi2(jj, iii) = -999
                    Next jj
                End If
                Verbindung.Close()

            ' Rainy days alone, unsuffixed, with an annual total.
            Case 9
                Verbindung.Open()
                SQL = "SELECT * FROM rainydays WHERE [wmonr] = " & SIndex
                Befehl = New OleDbCommand(SQL, Verbindung)
                Reader = Befehl.ExecuteReader
                If Reader.HasRows Then
                    While Reader.Read
                        Rdi2(12, iii) = 0
                        For jj = 0 To 11
                            Jahr = jj + 1
                            Rdi2(jj, iii) = Reader("rd" & Jahr)
                            Rdi2(12, iii) = Rdi2(12, iii) + Rdi2(jj, iii)
                        Next jj
                    End While
                Else
                    For jj = 0 To 12
                        Rdi2(jj, iii) = -999
                    Next jj
                End If
                Verbindung.Close()
        End Select


        ' SIF is set to -1 after every call, whatever st was and whether or not any array changed.
        SIF = -1
    End Sub
End Module
