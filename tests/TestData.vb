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

    ''' <summary>
    ''' A new temporary data directory, ending with "/", that links the large grids of DataDir() and
    ''' copies the other files (CM_read takes cmtable.rdm's length, which a link would not give);
    ''' each statement of sql then runs on the copy of db.
    ''' </summary>
    Function DataWith(db As String, ParamArray sql() As String) As String
        Dim dir As String = IO.Directory.CreateTempSubdirectory("telravik").FullName & "/"
        For Each file As String In IO.Directory.GetFiles(DataDir())
            If New IO.FileInfo(file).Length < 100000 Then
                IO.File.Copy(file, dir & IO.Path.GetFileName(file))
            Else
                IO.File.CreateSymbolicLink(dir & IO.Path.GetFileName(file), file)
            End If
        Next
        Dim connection As New Data.OleDb.OleDbConnection("Data Source=" & dir & db)
        connection.Open()
        For Each statement As String In sql
            Call New Data.OleDb.OleDbCommand(statement, connection).ExecuteNonQuery()
        Next
        connection.Close()
        Return dir
    End Function

    Function TempFile(name As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "telravik_" & name)
    End Function

End Module
