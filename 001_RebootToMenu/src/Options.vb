' Options dialog for two per-user settings under HKEY_CURRENT_USER: an "On-Select" flag under the
' program's own key, and a "Reboot-To" entry in the Run key that starts the program at logon. Load
' copies both into the checkboxes. Each checkbox change writes to the registry immediately, so OK
' and Cancel only set DialogResult and never undo a change.
Imports Microsoft.Win32

Public Class Options
    Public regKey As String = "SOFTWARE\System Functions\Reboot-To"
    Private startupKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
    Private loading As Boolean = False

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Options_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        loading = True
        Me.Icon = My.Resources.sf_logo

        ' CreateSubKey opens the key or creates it, so reading works on first run; the default
        ' False applies when "On-Select" is absent.
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(regKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
        ' SetValue stores a Boolean as the text "True" or "False", which VB converts back to
        ' Boolean here.
        Dim check As Boolean = key.GetValue("On-Select", False)
        chkOnSelect.Checked = check
        key.Close()

        Dim runKey As RegistryKey = Registry.CurrentUser.CreateSubKey(startupKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
        ' Startup counts as on whenever the Run value exists and is non-empty; the stored path is
        ' not compared.
        check = Not String.IsNullOrEmpty(runKey.GetValue("Reboot-To", String.Empty))
        chkStartup.Checked = check
        runKey.Close()
        loading = False
    End Sub

    Private Sub chkStartup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStartup.CheckedChanged
        Dim runKey As RegistryKey = Registry.CurrentUser.OpenSubKey(startupKey, True)
        If chkStartup.Checked Then
            ' The path is quoted so that a path containing spaces is read as one command.
            runKey.SetValue("Reboot-To", """" & Application.ExecutablePath & """")

        Else
            ' Passing False makes DeleteValue silent when the value is already missing.
            runKey.DeleteValue("Reboot-To", False)

        End If
        runKey.Close()
    End Sub

    Private Sub chkOnSelect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOnSelect.CheckedChanged
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(regKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
        key.SetValue("On-Select", chkOnSelect.Checked)
        key.Close()
    End Sub
End Class
