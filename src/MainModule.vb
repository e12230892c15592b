''' <summary>
''' The upgrade run that Frm01 starts once: the data of the current database is exported to CSV
''' files and imported into the upgraded database. Members are reachable unqualified throughout
''' the namespace.
''' </summary>
Public Module MainModule

    ''' <summary>
    ''' False until Frm01 sets it, so that its Load and Activated handlers run the work once.
    ''' </summary>
    Public firstSub As Boolean

    ''' <summary>
    ''' Reads the settings file beside the exe, exports expdatabase to the Export folder beside the
    ''' exe and imports it into impdatabase. Errors are shown, not thrown, so that Frm01 can end the
    ''' process when this returns.
    ''' </summary>
    Public Sub Main_Sub(ByVal frm As Form, ByVal lbl As Label)
        Try
            Dim exePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim cfg As New Config()
            cfg.Load(exePath & ".config")
            Dim folder As String = Path.Combine(Path.GetDirectoryName(exePath), "Export")

            lbl.Text = "データをエクスポートしています..."
            Application.DoEvents()
            Dim tables As List(Of String) = ExportData(ConnectionString(cfg, cfg.GetValue("expdatabase")), folder)

            lbl.Text = "データをインポートしています..."
            Application.DoEvents()
            ImportData(ConnectionString(cfg, cfg.GetValue("impdatabase")), folder, tables)

            MessageBox.Show(frm, "アップグレードが完了しました。", "MasisExpImp", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(frm, ex.Message, "MasisExpImp", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function ConnectionString(ByVal cfg As Config, ByVal database As String) As String
        Dim builder As New NpgsqlConnectionStringBuilder()
        builder.Host = cfg.GetValue("server")
        builder.Port = CInt(cfg.GetValue("port"))
        builder.Database = database
        builder.Username = DbUser
        builder.Password = DbPassWord
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' Writes every base table of the public schema, in name order, to folder\table.csv: a row of
    ''' column names, then a row a record, NULL as an empty field. Returns the table names.
    ''' </summary>
    Public Function ExportData(ByVal connString As String, ByVal folder As String) As List(Of String)
        Dim tables As New List(Of String)
        Directory.CreateDirectory(folder)
        Using conn As New NpgsqlConnection(connString)
            conn.Open()
            Using cmd As New NpgsqlCommand("SELECT table_name FROM information_schema.tables WHERE table_schema = @schema AND table_type = @type ORDER BY table_name", conn)
                cmd.Parameters.AddWithValue("schema", "public")
                cmd.Parameters.AddWithValue("type", "BASE TABLE")
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        tables.Add(reader.GetString(0))
                    End While
                End Using
            End Using

            For Each table As String In tables
                Dim csv As New CsvOutputFile(Path.Combine(folder, table & ".csv"))
                Try
                    Using cmd As New NpgsqlCommand("SELECT * FROM " & QuoteName(table), conn)
                        Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                            For i As Integer = 0 To reader.FieldCount - 1
                                csv.AddColumn(reader.GetName(i), True)
                            Next
                            csv.OutputRow()
                            While reader.Read()
                                For i As Integer = 0 To reader.FieldCount - 1
                                    Dim value As Object = reader.GetValue(i)
                                    If value Is DBNull.Value Then
                                        csv.AddColumn("")
                                    ElseIf TypeOf value Is DateTime Then
                                        ' ISO 8601 keeps fractions of a second and reads back whatever the server's DateStyle.
                                        csv.AddColumn(CDate(value).ToString("o", CultureInfo.InvariantCulture), True)
                                    Else
                                        csv.AddColumn(Convert.ToString(value, CultureInfo.InvariantCulture), True)
                                    End If
                                Next
                                csv.OutputRow()
                            End While
                        End Using
                    End Using
                Finally
                    csv.Close()
                End Try
            Next
        End Using
        Return tables
    End Function

    ''' <summary>
    ''' For each table, in one transaction: deletes its rows and inserts those of folder\table.csv
    ''' into the columns that the file's first row names. Values go in as untyped text, so that the
    ''' server converts them to the columns' types; an empty field goes in as NULL.
    ''' </summary>
    Public Sub ImportData(ByVal connString As String, ByVal folder As String, ByVal tables As List(Of String))
        Using conn As New NpgsqlConnection(connString)
            conn.Open()
            For Each table As String In tables
                Dim csv As New CsvInputFile(Path.Combine(folder, table & ".csv"))
                Try
                    Using tran As NpgsqlTransaction = conn.BeginTransaction()
                        Using cmd As New NpgsqlCommand("DELETE FROM " & QuoteName(table), conn, tran)
                            cmd.ExecuteNonQuery()
                        End Using

                        csv.Read()
                        Dim names As New List(Of String)
                        Dim marks As New List(Of String)
                        For i As Integer = 0 To csv.ColumnCount - 1
                            names.Add(QuoteName(csv(i)))
                            marks.Add("@p" & i)
                        Next
                        Using cmd As New NpgsqlCommand("INSERT INTO " & QuoteName(table) & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", marks) & ")", conn, tran)
                            For i As Integer = 0 To names.Count - 1
                                cmd.Parameters.Add(New NpgsqlParameter("p" & i, NpgsqlDbType.Unknown))
                            Next
                            While csv.Read()
                                For i As Integer = 0 To names.Count - 1
                                    If csv(i) = "" Then
                                        cmd.Parameters(i).Value = DBNull.Value
                                    Else
                                        cmd.Parameters(i).Value = csv(i)
                                    End If
                                Next
                                cmd.ExecuteNonQuery()
                            End While
                        End Using
                        tran.Commit()
                    End Using
                Finally
                    csv.Close()
                End Try
            Next
        End Using
    End Sub

    Private Function QuoteName(ByVal name As String) As String
        Return New NpgsqlCommandBuilder().QuoteIdentifier(name)
    End Function

End Module
