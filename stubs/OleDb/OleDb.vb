' Stand-in for System.Data.OleDb, which is Windows-only and needs the Jet engine. It holds only the
' members that telravik calls and hands the work on to Microsoft.Data.Sqlite: the file named by
' "Data Source=" in a Jet connection string is opened as a SQLite database; the Provider and
' password parts are ignored. Jet's positional ? markers are bound in the order of AddWithValue.

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Sqlite As SqliteConnection

        Public Sub New(connectionString As String)
            Dim source As String = ""
            For Each part As String In connectionString.Split(";"c)
                Dim pair() As String = part.Split("="c, 2)
                If pair.Length = 2 AndAlso pair(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then
                    source = pair(1).Trim()
                End If
            Next
            Sqlite = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = source, .Mode = SqliteOpenMode.ReadWrite}.ToString())
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        Public Sub AddWithValue(parameterName As String, value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly commandText As String
        Private ReadOnly connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(sql As String, connection As OleDbConnection)
            commandText = sql
            Me.connection = connection
        End Sub

        Friend Function Build() As SqliteCommand
            Dim sql As New Text.StringBuilder
            Dim position As Integer = 0
            Dim quoted As Boolean = False
            For Each c As Char In commandText
                If c = "'"c Then quoted = Not quoted
                If c = "?"c And Not quoted Then
                    position += 1
                    sql.Append("@p" & position)
                Else
                    sql.Append(c)
                End If
            Next
            Dim command As SqliteCommand = connection.Sqlite.CreateCommand()
            command.CommandText = sql.ToString()
            For i As Integer = 0 To Parameters.Values.Count - 1
                command.Parameters.AddWithValue("@p" & (i + 1), Parameters.Values(i))
            Next
            Return command
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Build().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Build().ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly reader As SqliteDataReader

        Friend Sub New(reader As SqliteDataReader)
            Me.reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return reader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return reader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Public Sub Close()
            reader.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly command As OleDbCommand

        Public Sub New(sql As String, connection As OleDbConnection)
            command = New OleDbCommand(sql, connection)
        End Sub

        ''' <summary>
        ''' Adds the result's columns in the table's order, typed from their declared SQLite types
        ''' (INTEGER as Long, REAL as Double, the rest as String), then its rows. Returns the row count.
        ''' </summary>
        Public Function Fill(table As DataTable) As Integer
            ' Unlike the real OleDbDataAdapter.Fill, which opens a closed connection and closes it
            ' afterwards, this Fill needs the connection already open, because a SQLite command on
            ' a closed connection throws.
            Using reader As SqliteDataReader = command.Build().ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    Dim declared As String = reader.GetDataTypeName(i).ToUpperInvariant()
                    Dim type As Type = GetType(String)
                    If declared.Contains("INT") Then
                        type = GetType(Long)
                    ElseIf declared.Contains("REAL") Or declared.Contains("FLOA") Or declared.Contains("DOUB") Then
                        type = GetType(Double)
                    End If
                    If Not table.Columns.Contains(reader.GetName(i)) Then table.Columns.Add(reader.GetName(i), type)
                Next
                Dim count As Integer = 0
                While reader.Read()
                    Dim row As DataRow = table.NewRow()
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    table.Rows.Add(row)
                    count += 1
                End While
                Return count
            End Using
        End Function
    End Class

End Namespace
