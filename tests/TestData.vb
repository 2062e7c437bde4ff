''' <summary>
''' Where the tests find the sample data and put the files the public functions write.
''' </summary>
Module TestData

    ''' <summary>
    ''' The repo's data/ directory as an absolute path ending with "/", found upwards from the test
    ''' assembly.
    ''' </summary>
    Function DataDir() As String
        Dim d As New IO.DirectoryInfo(AppContext.BaseDirectory)
        Do Until IO.File.Exists(IO.Path.Combine(d.FullName, "data", "dat2005pwv.mdb"))
            d = d.Parent
        Loop
        Return IO.Path.Combine(d.FullName, "data") & "/"
    End Function

    Function TempFile(name As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "telravik_" & name)
    End Function

End Module
