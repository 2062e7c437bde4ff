''' <summary>
''' Calls the library's three public functions on a data directory (data/ by default, or --data DIR).
'''   m LAT LON ALT TZONE LAGE BEGINYEAR         monthly table of get_meteo_m
'''   ll LAT LON ALT FILEA FILEB [GENTYPE PERIOD] hourly year of get_meteo_ll (EPW and monthly file)
'''   id STATIONID FILEA FILEB [GENTYPE PERIOD]   the same through get_meteo
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim words As New List(Of String)(args)
        Dim datadir As String = "data"
        Dim at As Integer = words.IndexOf("--data")
        If at >= 0 AndAlso at + 1 < words.Count Then
            datadir = words(at + 1)
            words.RemoveRange(at, 2)
        End If
        datadir = IO.Path.GetFullPath(datadir).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Dim n = Function(i As Integer) Single.Parse(words(i), inv)
        Dim opt = Function(i As Integer, fallback As Integer) If(words.Count > i, Integer.Parse(words(i), inv), fallback)

        If words.Count >= 7 AndAlso words(0) = "m" Then
            Dim table = get_meteo_m(n(1), n(2), n(3), n(4), CShort(n(5)), CShort(n(6)), CShort(n(6)), datadir)
            ' Rows of the table as get_meteo_m fills them; row 4 is always -999 and is left out.
            Dim names() As String = {"N", "DD", "FF", "FFv", "", "p", "RR", "Ta", "RH", "Bh", "Dh", "Lg", "Lup", "Lin"}
            Dim months() As String = {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec", "Year"}
            Console.WriteLine("status " & table.fd(0, 14).ToString(inv))
            Console.WriteLine("month" & String.Concat(names.Where(Function(s) s <> "").Select(Function(s) vbTab & s)))
            For col As Integer = 0 To 12
                Dim line As String = months(col)
                For row As Integer = 0 To 13
                    If row <> 4 Then line &= vbTab & table.fd(row, col).ToString("0.##", inv)
                Next row
                Console.WriteLine(line)
            Next col
            Console.WriteLine("periods: temperature " & table.fd(0, 13) & "-" & table.fd(1, 13) & ", radiation " & table.fd(2, 13) & "-" & table.fd(3, 13))
            Return 0
        ElseIf words.Count >= 6 AndAlso words(0) = "ll" Then
            Dim code As Integer = get_meteo_ll(n(1), n(2), n(3), words(4), words(5), datadir, opt(6, 0), opt(7, 1))
            Console.WriteLine("return " & code & ": " & words(4) & ", " & words(5))
            Return 0
        ElseIf words.Count >= 4 AndAlso words(0) = "id" Then
            Dim code As Integer = get_meteo(words(1), words(2), words(3), datadir, opt(4, 0), opt(5, 1))
            Console.WriteLine("return " & code & ": " & words(2) & ", " & words(3))
            Return 0
        End If
        Console.Error.WriteLine("usage: [--data DIR] m LAT LON ALT TZONE LAGE BEGINYEAR | ll LAT LON ALT FILEA FILEB [GENTYPE PERIOD] | id STATIONID FILEA FILEB [GENTYPE PERIOD]")
        Return 2
    End Function

End Module
