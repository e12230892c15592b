''' <summary>
''' Checks that Frm01 gets a 16-pixel-wide icon and that FileCopy.gif is embedded as a loadable
''' image resource.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Frm01GetsItsIconAndTheGifIsEmbedded()
        Using frm As New Frm01()
            Assert.Equal(16, frm.Icon.Width)
        End Using
        Dim stream As Stream = GetType(Frm01).Assembly.GetManifestResourceStream("MasisExpImp.FileCopy.gif")
        Using image As New System.Drawing.Bitmap(stream)
            Assert.True(image.Width > 0)
        End Using
    End Sub

End Class
