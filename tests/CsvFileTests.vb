''' <summary>
''' Exercises CsvOutputFile writing to a MemoryStream and CsvInputFile reading from one, covering
''' quoting, separators, row endings and field splitting.
''' </summary>
Public Class CsvFileTests

    <Fact>
    Public Sub OutputQuotesOnlyQuotesOrWhenAskedAndKeepsTheLineWithoutNewLine()
        Dim stream As New MemoryStream()
        Dim csv As New CsvOutputFile(stream, New UTF8Encoding(False))
        csv.AddColumn("a""b")
        csv.AddColumn("c,d")
        csv.AddColumn("e", True)
        ' OutputRow(False) ends the row without a line break, so the next row runs straight on,
        ' giving "e" followed by f.
        csv.OutputRow(False)
        csv.Separator = ";"
        csv.AddColumn("f")
        csv.AddColumn("g")
        csv.OutputRow()
        csv.Close()
        ' A second Close is accepted without error.
        csv.Close()
        Assert.Equal("""a""""b"",c,d,""e""f;g" & Environment.NewLine, Encoding.UTF8.GetString(stream.ToArray()))
    End Sub

    <Fact>
    Public Sub ReadSplitsOneLineIntoFields()
        ' There are four lines: quoted fields with a comma and a doubled quote, a quoted part
        ' followed by bare text, an empty line, and a trailing comma.
        Dim text As String = "a,""b,c"",""d""""e""" & vbLf & """ab""x" & vbLf & vbLf & "a," & vbLf
        Dim csv As New CsvInputFile(New MemoryStream(Encoding.UTF8.GetBytes(text)), Encoding.UTF8)

        Assert.True(csv.Read())
        Assert.Equal({"a", "b,c", "d""e"}, {csv(0), csv(1), csv(2)})
        Assert.Equal(3, csv.ColumnCount)
        ' Indexing past the last field gives an empty string, while a negative index throws.
        Assert.Equal("", csv(3))

        Assert.True(csv.Read())
        Assert.Equal("abx", csv(0))

        Assert.True(csv.Read())
        Assert.Equal(1, csv.ColumnCount)
        Assert.Equal("", csv(0))

        Assert.True(csv.Read())
        Assert.Equal({"a", ""}, {csv(0), csv(1)})
        Assert.Equal(2, csv.ColumnCount)

        Assert.False(csv.Read())
        Assert.Equal(0, csv.ColumnCount)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() csv(-1))
        csv.Close()
    End Sub

End Class
