''' <summary>
''' An about window: on load it shows the sf_logo resource as icon and picture, and the assembly's
''' product name and version; OK closes it.
''' </summary>
Public Class SysFunctions

    Private Sub SysFunctions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.sf_logo
        Me.picLogo.Image = My.Resources.sf_logo.ToBitmap
        Me.lblName.Text = My.Application.Info.ProductName
        Me.lblVersion.Text = "Version " & My.Application.Info.Version.ToString
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.Close()
    End Sub
End Class
