' Looks up a position's region in a grid stored in the random-access file SRegRast.rdm and turns
' region codes into text, sharing module-level state. SRegion and GRegion turn LaKoX/LaKoY into a
' record (row) and column, then read one 72-value row of Short cells. SRegion searches
' neighbouring cells when the value is zero and then maps it onto a coarser number in MNReg.
' GRegion stores the raw cell in Grossregion. SetClimZone splits a code into hundreds and
' remainder to build Prn_Strahlungsregion.
Option Strict Off
Option Explicit On

Imports System.Math
Partial Module InterPolation



    Public Sub SRegion()
        Static Rasterzeile(71) As Short
        Dim xindex, Ypos, kanalnr As Object
        MNReg = 1
        ' Each 5 units of a coordinate is one cell, and rows count down from record 45. For
        ' example, LaKoY=100 gives 45-5=40, and LaKoX=500 gives column 4.
        Ypos = 45 - Int((LaKoY - 75) / 5)
        xindex = Int((LaKoX - 480) / 5)

        kanalnr = FreeFile()
        ' A record length of 144 bytes holds exactly the 72 two-byte Shorts of Rasterzeile(0..71).
        ' The file is opened and closed on every call.
        FileOpen(kanalnr, datadir & "SRegRast.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Default, 144)
        FileGet(kanalnr, Rasterzeile, Ypos, False)
        FileClose(kanalnr)

        ' If the column falls outside 0..71, MNReg keeps the default 1.
        If (xindex >= 0) And (xindex <= 71) Then MNReg = Rasterzeile(xindex)
        If MNReg = 0 Then
            'Punkt wird nicht erfasst woraufhin nach Nachbarn gesucht wird
            If ((xindex + 2) >= 0) And ((xindex + 2) <= 71) Then
                ' A zero cell tries the cell two columns right, then two columns left. An
                ' out-of-range or negative neighbour gives 1.
                If Rasterzeile(xindex + 2) >= 0 Then
                    MNReg = Rasterzeile(xindex + 2)
                    If MNReg = 0 Then
                        If ((xindex - 2) >= 0) And ((xindex - 2) <= 71) Then
                            If Rasterzeile(xindex - 2) > 0 Then
                                MNReg = Rasterzeile(xindex - 2)
                                If MNReg = 0 Then
                                    MNReg = 1

                                End If
                            End If
                        Else
                            MNReg = 1
                        End If
                    End If
                Else
                    MNReg = 1
                End If 'Nebelgebiet
            End If 'Koos weiter als 100km von STandorten entfernt
        Else
            'MNReg ist ok 1 bis 16
        End If

        Dim Teilregion As Object

        'Korrektur gemaess Korrespondenz vom 13.2.97
        Teilregion = 1
        ' This folds regions 1..16 into 11 groups, so 5 and 7 both give 4. Any other value leaves
        ' 1.
        Select Case CInt(MNReg)
            Case 1 : Teilregion = 1
            Case 2 : Teilregion = 1
            Case 3 : Teilregion = 2
            Case 4 : Teilregion = 3
            Case 5 : Teilregion = 4
            Case 6 : Teilregion = 5
            Case 7 : Teilregion = 4
            Case 8 : Teilregion = 6
            Case 9 : Teilregion = 6
            Case 10 : Teilregion = 7
            Case 11 : Teilregion = 8
            Case 12 : Teilregion = 8
            Case 13 : Teilregion = 9
            Case 14 : Teilregion = 9
            Case 15 : Teilregion = 10
            Case 16 : Teilregion = 11
        End Select
        MNReg = Teilregion

    End Sub
    Public Sub GRegion()
        Static Rasterzeile(71) As Short
        Dim xindex, Ypos, kanalnr As Object
        Grossregion = 1
        Ypos = 45 - Int((LaKoY - 75) / 5)
        xindex = Int((LaKoX - 480) / 5)

        kanalnr = FreeFile()
        FileOpen(kanalnr, datadir & "SRegRast.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Default, 144)
        FileGet(kanalnr, Rasterzeile, Ypos, False)
        FileClose(kanalnr)

        ' Unlike SRegion, a zero cell here stays 0, with no neighbour search and no regrouping.
        If (xindex >= 0) And (xindex <= 71) Then Grossregion = Rasterzeile(xindex)
    End Sub
    Public Sub SetClimZone(ByVal Region As Object)
        Dim Zone As Object
        ' For example, Region=305 gives zone 3, so "III, " plus remainder 5 makes "III, 5". Codes
        ' below 100 get "III, 3" with no suffix appended.
        Zone = Int(Region / 100)
        Select Case Zone
            Case 0 : Prn_Strahlungsregion = "III, 3"
            Case 1 : Prn_Strahlungsregion = "I, "
            Case 2 : Prn_Strahlungsregion = "II, "
            Case 3 : Prn_Strahlungsregion = "III, "
            Case 4 : Prn_Strahlungsregion = "IV, "
            Case 5 : Prn_Strahlungsregion = "V, "
        End Select
        If Region > 99 Then
            Prn_Strahlungsregion &= CStr(Region - 100 * Int(Region / 100))
        End If
    End Sub
End Module
