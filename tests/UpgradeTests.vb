''' <summary>
''' Needs a PostgreSQL server on 127.0.0.1 at the port in PGPORT that lets the operating system's
''' user create databases: tests/run.sh starts one.
''' </summary>
Public Class UpgradeTests

    ''' <summary>
    ''' PGPORT, when set, replaces the default port 5432; no user name or password is given.
    ''' </summary>
    Private Shared Function ConnString(ByVal database As String) As String
        Return "Host=127.0.0.1;Port=" & If(Environment.GetEnvironmentVariable("PGPORT"), "5432") & ";Database=" & database
    End Function

    Private Shared Sub Execute(ByVal database As String, ByVal sql As String, ByVal ParamArray values() As Object)
        Using conn As New NpgsqlConnection(ConnString(database))
            conn.Open()
            Using cmd As New NpgsqlCommand(sql, conn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ExportThenImportCarriesEveryRowOver()
        ' Random names keep runs from colliding with each other or with leftover databases, and
        ' the export folder is named after the export database.
        Dim expDb As String = "exp_" & Guid.NewGuid().ToString("N")
        Dim impDb As String = "imp_" & Guid.NewGuid().ToString("N")
        Dim folder As String = Path.Combine(Path.GetTempPath(), expDb)
        Execute("postgres", "CREATE DATABASE " & expDb)
        Execute("postgres", "CREATE DATABASE " & impDb)
        Try
            Execute(expDb, "CREATE TABLE items (id integer, name text, born date, note text)")
            Execute(expDb, "INSERT INTO items VALUES (@p0, @p1, @p2, @p3)", 1, "a,b ""c"" 日本語", New DateTime(2026, 8, 1), DBNull.Value)
            Execute(expDb, "INSERT INTO items VALUES (@p0, @p1, @p2, @p3)", 2, DBNull.Value, DBNull.Value, "x")
            ' The target has an extra column with a default and already holds a row with id 99, so
            ' the import must delete that row and leave added at its default.
            Execute(impDb, "CREATE TABLE items (id integer, name text, born date, note text, added text DEFAULT 'new')")
            Execute(impDb, "INSERT INTO items (id) VALUES (@p0)", 99)

            ImportData(ConnString(impDb), folder, ExportData(ConnString(expDb), folder))

            Assert.True(File.Exists(Path.Combine(folder, "items.csv")))
            Dim rows As New List(Of String)
            Using conn As New NpgsqlConnection(ConnString(impDb))
                conn.Open()
                Using cmd As New NpgsqlCommand("SELECT id, name, born, note, added FROM items ORDER BY id", conn)
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim fields As New List(Of String)
                            For i As Integer = 0 To reader.FieldCount - 1
                                fields.Add(If(reader.IsDBNull(i), "NULL", Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture)))
                            Next
                            rows.Add(String.Join("|", fields))
                        End While
                    End Using
                End Using
            End Using
            ' The name with a comma, quotes and Japanese text survives quoting, the date returns
            ' as midnight in invariant format, empty fields become NULL, and row 99 is gone.
            Assert.Equal({"1|a,b ""c"" 日本語|08/01/2026 00:00:00|NULL|new", "2|NULL|NULL|x|new"}, rows)
        Finally
            ' Connections still held in the pool would make DROP DATABASE fail, so the pools are
            ' cleared first.
            NpgsqlConnection.ClearAllPools()
            Execute("postgres", "DROP DATABASE " & expDb)
            Execute("postgres", "DROP DATABASE " & impDb)
        End Try
    End Sub

    <Fact>
    Public Sub ExportFromAMissingDatabaseFailsWithPostgresError()
        Dim ex As PostgresException = Assert.Throws(Of PostgresException)(Function() ExportData(ConnString("no_such_database"), Path.GetTempPath()))
        ' 3D000 is the PostgreSQL SQLSTATE for a database that does not exist, raised when the
        ' connection opens.
        Assert.Equal("3D000", ex.SqlState)
    End Sub

End Class
