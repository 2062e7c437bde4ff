''' <summary>
''' Writes data/cmtable.rdm, the table CM_read (src/mngen.vb) reads: 5 records of 252 Single, one
''' record for each class of the monthly mean clearness index Kbar = 0.3, 0.4, 0.5, 0.6, 0.7 (the
''' five classes of the generalised curves of Liu and Jordan 1960). Record k holds the quantiles
''' Kt(p) at p = (j + 0.5) / 252, j = 0 to 251, of the daily clearness index distribution of
''' Bendt, Collares-Pereira and Rabl (1981):
'''   F(Kt) = (exp(g Kmin) - exp(g Kt)) / (exp(g Kmin) - exp(g Kmax)),
'''   Kmin = 0.05, Kmax = 0.6313 + 0.267 Kbar - 11.9 (Kbar - 0.75)^8,
''' with g chosen so that the mean of the distribution is Kbar (found here by bisection).
''' Run once from the repository root: dotnet run --project tools/cmtable [output path]
''' </summary>
Module MakeCmTable

    Function MeanOf(ByVal g As Double, ByVal kmin As Double, ByVal kmax As Double) As Double
        If Abs(g) < 0.000001 Then Return (kmin + kmax) / 2
        Dim e1 As Double = Exp(g * kmin), e2 As Double = Exp(g * kmax)
        MeanOf = ((kmin - 1 / g) * e1 - (kmax - 1 / g) * e2) / (e1 - e2)
    End Function

    Sub Main(ByVal args As String())
        Dim outname As String = "data/cmtable.rdm"
        If args.Length > 0 Then outname = args(0)
        Dim zeile(251) As Single
        Dim k, j, it As Short
        Dim kbar, kmin, kmax, lo, hi, g, e1, e2, p As Double
        If System.IO.File.Exists(outname) Then System.IO.File.Delete(outname)
        Dim fn As Short = FreeFile()
        FileOpen(fn, outname, OpenMode.Random, OpenAccess.Write, , 1008)
        For k = 0 To 4
            kbar = 0.3 + 0.1 * k
            kmin = 0.05
            kmax = 0.6313 + 0.267 * kbar - 11.9 * (kbar - 0.75) ^ 8
            lo = -60 : hi = 60
            For it = 1 To 200
                g = (lo + hi) / 2
                If MeanOf(g, kmin, kmax) < kbar Then lo = g Else hi = g
            Next it
            e1 = Exp(g * kmin) : e2 = Exp(g * kmax)
            For j = 0 To 251
                p = (j + 0.5) / 252
                zeile(j) = Log(e1 - p * (e1 - e2)) / g
            Next j
            Console.WriteLine("Kbar " & kbar.ToString("0.0") & ": Kmax " & kmax.ToString("0.0000") & ", gamma " & g.ToString("0.000") & _
                ", quantiles " & zeile(0).ToString("0.000") & " .. " & zeile(251).ToString("0.000"))
            FilePut(fn, zeile, k + 1, False)
        Next k
        FileClose(fn)
    End Sub

End Module
