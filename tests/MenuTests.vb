Public Class MenuTests
    <Fact>
    Public Sub ResourcesLoad()
        Assert.Equal(New Size(16, 16), Reboot_To_Menu.My.Resources.sf_logo.Size)
        Assert.Equal(New Size(24, 24), Reboot_To_Menu.My.Resources.imgMain24.Size)
    End Sub
End Class
