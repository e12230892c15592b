''' <summary>
''' Checks Config against a temporary appSettings file holding the key server twice, with an XML
''' comment between the two entries. It checks lookups and key listing, editing and saving, and how
''' the password is stored.
''' </summary>
Public Class ConfigTests

    Private Shared Function NewFile() As String
        Dim fileName As String = Path.GetTempFileName()
        File.WriteAllText(fileName, "<configuration><appSettings>" &
            "<add key=""server"" value=""first"" /><!-- a comment --><add key=""server"" value=""second"" />" &
            "</appSettings></configuration>")
        Return fileName
    End Function

    <Fact>
    Public Sub GetKeyListAndGetValueSkipCommentsAndTheFirstKeyWins()
        Dim cfg As New Config()
        cfg.Load(NewFile())
        Assert.Equal({"server", "server"}, cfg.GetKeyList())
        Assert.Equal("first", cfg.GetValue("server"))
        ' A key absent from the file yields an empty string rather than Nothing or an exception.
        Assert.Equal("", cfg.GetValue("port"))
        cfg.Close()
        ' After Close the instance can no longer be read, so a lookup throws
        ' NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Function() cfg.GetValue("server"))
    End Sub

    <Fact>
    Public Sub SetValueUpdatesTheFirstKeyOrAppendsAndKeepsThePasswordEncoded()
        Dim fileName As String = NewFile()
        Dim cfg As New Config()
        cfg.Load(fileName)
        cfg.SetValue("server", "changed")
        cfg.SetValue("port", "5432")
        cfg.SetValue(Config.KeyPassword, "ABC")
        cfg.Save()

        Dim text As String = File.ReadAllText(fileName)
        ' The saved file holds the password in encoded form, not as typed, and still keeps the
        ' untouched second server entry.
        Assert.Contains("value=""QUJD""", text)
        Assert.Contains("value=""second""", text)

        cfg = New Config()
        cfg.Load(fileName)
        Assert.Equal({"server", "server", "port", "password"}, cfg.GetKeyList())
        Assert.Equal("changed", cfg.GetValue("server"))
        Assert.Equal("5432", cfg.GetValue("port"))
        Assert.Equal("ABC", cfg.Password)

        ' Password reflects a new value at once without reloading, including text outside ASCII.
        cfg.SetValue(Config.KeyPassword, "パス")
        Assert.Equal("パス", cfg.Password)
    End Sub

End Class
