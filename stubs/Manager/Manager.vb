' Stand-in for "Reboot-To Manager.exe", the manager program that the tray program's Open Manager
' starts from its Manager folder. It shows one window and ends when that window is closed.
Module Manager
    Sub Main()
        Dim frm As New Form With {.Text = "Reboot-To Manager", .ClientSize = New Size(360, 80)}
        frm.Controls.Add(New Label With {.Text = "This window stands in for the Reboot-To manager.", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
        Application.Run(frm)
    End Sub
End Module
