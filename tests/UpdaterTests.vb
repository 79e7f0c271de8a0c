Imports System.Net

Public Class UpdaterTests
    <Fact>
    Public Sub StartsAndShowsErrorWhenNoServerAnswers()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Using f As New Reboot_To.Main
            f.Show()
            Assert.True(f.Visible)
            Assert.True(WaitFor(Function() f.lblStatus.Text = "Status: Error..."), f.lblStatus.Text)
            Assert.False(f.btnUpdate.Enabled)
        End Using
    End Sub
End Class
