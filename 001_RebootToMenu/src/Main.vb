' Runs a tray icon whose menu lists the operating systems returned by the Network service, lets
' the user make one the default boot entry and reboot, and opens the options, about and manager
' windows. Main_Load creates the NotifyIcon and gets its menu from LoadTrayMenu, which builds a
' new menu through LoadEN and LoadOs and carries over which panel items were disabled and which
' system was checked. LoadOs stores the fetched list in LocalOperatingSystems, which
' SetDefaultBootOS later edits and sends back. Handlers and the snapshot find items by Tag, Text
' or fixed index, so the order and tags in LoadEN must stay in step with them.
Imports System.Threading
Imports System.ServiceProcess
Imports System.ServiceProcess.ServiceController
Imports Microsoft.Win32
Public Class Main
    Dim service As New Network
    ''' <summary>
    ''' Filled by LoadOs and then edited and sent by SetDefaultBootOS, so the menu must be built
    ''' before any system is picked.
    ''' </summary>
    Dim LocalOperatingSystems As Network.GetOSystems
    Friend WithEvents NotifyIcon As NotifyIcon
    ''' <summary>
    ''' Full-path form for My.Computer.Registry; it names the same key that MenuExitClick opens
    ''' through Registry.CurrentUser.
    ''' </summary>
    Private Shared regkey As String = "HKEY_CURRENT_USER\SOFTWARE\System Functions\Reboot-To"
    ''' <summary>
    ''' Snapshots kept by LoadTrayMenu so a rebuilt menu can keep the disabled items and the checked
    ''' system of the old one.
    ''' </summary>
    Dim oldState As New List(Of MenuItem)
    Dim oldOSList As New List(Of MenuItem)
    Dim exitDialog As New ClosingDialog
    Friend AppPath As String = Application.StartupPath
    Private Sub Main_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.sf_logo
        NotifyIcon = New NotifyIcon
        NotifyIcon.Icon = My.Resources.sf_logo
        NotifyIcon.Text = "Reboot-To v." & My.Application.Info.Version.ToString
        ' ContextMenu is still Nothing at this point, so LoadTrayMenu skips the snapshot and
        ' builds the first menu.
        NotifyIcon.ContextMenu = LoadTrayMenu()
        NotifyIcon.Visible = True
    End Sub

    Function LoadTrayMenu() As ContextMenu
        If Not NotifyIcon.ContextMenu Is Nothing Then
            If NotifyIcon.ContextMenu.MenuItems.Count > 0 Then
                oldState.Clear()
                oldOSList.Clear()
                For Each item As MenuItem In NotifyIcon.ContextMenu.MenuItems
                    If item.Enabled = False Then
                        oldState.Add(item)
                    End If
                Next
                ' Index 2 is the Operating Systems submenu, given LoadEN's order: Reboot Now,
                ' separator, then the submenu.
                For Each item As MenuItem In NotifyIcon.ContextMenu.MenuItems(2).MenuItems
                    If item.Checked Then
                        oldOSList.Add(item)
                    End If
                Next
            End If
        End If
        'Build menu
        Dim mnu As ContextMenu = LoadEN()
        'Check for disabled items and disable in new menu
        For Each item As MenuItem In mnu.MenuItems
            ' Only items tagged Panels (Options and About) carry their disabled state over,
            ' matched by Text; the Manager item has another tag, so it is enabled again in a
            ' rebuilt menu.
            If item.Tag = "Panels" Then
                For Each nItem In oldState
                    If item.Text = nItem.Text Then
                        item.Enabled = nItem.Enabled
                        Exit For
                    End If
                Next
            End If
        Next

        'Check for checked OS and resume
        For Each item As MenuItem In mnu.MenuItems(2).MenuItems
            For Each nItem In oldOSList
                ' Matching is by GUID in Tag, so a system stays checked even if its name or
                ' position changed.
                If item.Tag = nItem.Tag Then
                    item.Checked = nItem.Checked
                    Exit For
                End If
            Next
        Next
        Return mnu
    End Function

    ''' <summary>
    ''' Builds the menu from scratch on each call; the Tag values set here are what LoadTrayMenu and
    ''' the click handlers search for.
    ''' </summary>
    Private Function LoadEN() As ContextMenu
        Dim mnu As New ContextMenu
        Dim tb As New MenuItem("Reboot Now", New EventHandler(AddressOf MenuRebootClick))
        tb.DefaultItem = True
        tb.Tag = "Options"
        mnu.MenuItems.Add(tb)
        mnu.MenuItems.Add("-")
        tb = New MenuItem("Operating Systems")
        LoadOs(tb)
        mnu.MenuItems.Add(tb)
        mnu.MenuItems.Add("-")
        tb = New MenuItem("Options", New EventHandler(AddressOf MenuOptionsClick))
        tb.Tag = "Panels"
        mnu.MenuItems.Add(tb)
        tb = New MenuItem("-")
        tb.Tag = "Options"
        mnu.MenuItems.Add(tb)
        tb = New MenuItem("Open Manager", New EventHandler(AddressOf MenuManagerClick))
        tb.Tag = "Manager"
        mnu.MenuItems.Add(tb)
        tb = New MenuItem("-")
        tb.Tag = "Options"
        mnu.MenuItems.Add(tb)
        tb = New MenuItem("About", New EventHandler(AddressOf MenuAboutClick))
        tb.Tag = "Panels"
        mnu.MenuItems.Add(tb)
        tb = New MenuItem("-")
        tb.Tag = "Options"
        mnu.MenuItems.Add(tb)
        tb = New MenuItem("Exit", New EventHandler(AddressOf MenuExitClick))
        tb.Tag = "Options"
        mnu.MenuItems.Add(tb)
        Return mnu
    End Function


    'Menu Functions
    Private Sub MenuOSClick(ByVal sender As Object, ByVal e As EventArgs)
        ' All siblings are unchecked first, including separators and the disabled label. The
        ' clicked item is then checked only if the settings were accepted, so a failed send leaves
        ' nothing checked.
        Dim mnu As MenuItem = sender
        For Each item As MenuItem In mnu.Parent.MenuItems
            item.Checked = False
        Next
        mnu.Checked = SetDefaultBootOS(mnu.Tag.ToString)
        ' For this fixed GUID the settings are still sent, but the item is never left checked and
        ' the reboot below is skipped.
        If mnu.Tag = "{9dea862c-5cdd-4e70-acc1-f32b344d4795}" Then
            mnu.Checked = False
        End If
        ' A missing "On-Select" value reads as False, so by default selecting a system does not
        ' reboot.
        If CBool(My.Computer.Registry.GetValue(regkey, "On-Select", False)) AndAlso Not mnu.Tag = "{9dea862c-5cdd-4e70-acc1-f32b344d4795}" Then
            Try
                service.RebootSystem()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    Private Sub LoadOs(ByVal m As MenuItem)
        LocalOperatingSystems = service.GetOperatingSystems
        Dim tb As MenuItem
        ' GUID of the first entry flagged as default, or Nothing when none is. Example: A and B
        ' both flagged gives A's GUID, so A is checked and B is not.
        Dim curOs As String = LocalOperatingSystems.osList.Find(Function(o) o.defaultOS)?.GUID
        For Each os As OperatingSystem In LocalOperatingSystems.osList
            ' Entries lacking a GUID or a name become separators instead of selectable items.
            If Not String.IsNullOrEmpty(os.GUID) AndAlso Not String.IsNullOrEmpty(os.Name) Then
                tb = New MenuItem(os.Name, New EventHandler(AddressOf MenuOSClick))
                If os.defaultOS Then
                    If os.GUID = curOs Then
                        tb.Checked = True
                    Else
                        tb.Checked = False
                    End If
                End If
                tb.Tag = os.GUID
                tb.RadioCheck = True
                m.MenuItems.Add(tb)
            Else
                tb = New MenuItem("-")
                m.MenuItems.Add(tb)
            End If
        Next
        tb = New MenuItem("-")
        m.MenuItems.Add(tb)
        ' Disabled label closing the submenu; MenuOSClick unchecks it along with the real entries.
        tb = New MenuItem("Reboot-To 2.0 Update 3")
        tb.Enabled = False
        m.MenuItems.Add(tb)
    End Sub

    Private Function SetDefaultBootOS(ByVal guid As String) As Boolean
        ' Every entry whose GUID matches is flagged and every other entry cleared, then the whole
        ' list is sent. A True result needs "complete" somewhere in the reply, in any case.
        For Each os As OperatingSystem In LocalOperatingSystems.osList
            os.defaultOS = (os.GUID = guid)
        Next
        ' SetDefaultBootOS changes the shared list in place before sending, so the flags stay
        ' changed even when the reply does not contain "complete".
        Dim resp As String = service.SendSettings(LocalOperatingSystems)
        If resp.ToLower.Contains("complete") Then
            Return True
        End If
        Return False
    End Function
    Private Sub MenuRebootClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' An exception from the reboot is shown in a message box, so it does not escape the
            ' menu handler.
            service.RebootSystem()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub MenuManagerClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim m As MenuItem
        ' The item is searched for by Tag in the current menu. If it is missing, m stays Nothing,
        ' the error from setting Enabled is swallowed, and the manager still starts.
        Try
            For Each mt As MenuItem In NotifyIcon.ContextMenu.MenuItems
                If mt.Tag = "Manager" Then
                    m = mt
                    Exit For
                End If
            Next
            m.Enabled = False
        Catch ex As Exception
        End Try
        Try
            Using p As New Process
                With p.StartInfo
                    .FileName = (AppPath & "\Manager\Reboot-To Manager.exe")
                    .WorkingDirectory = AppPath & "\Manager"
                    .UseShellExecute = True
                    p.Start()
                    ' DoEvents keeps the tray responsive while waiting, and the 75 ms sleep spaces
                    ' out the polling. The Manager item stays disabled until the process exits.
                    While Not p.HasExited
                        Application.DoEvents()
                        Thread.Sleep(75)
                    End While
                    p.Close()
                    p.Dispose()
                End With
            End Using
        Catch ex As Exception
            ' Shown for any failure to start, including a missing executable under the Manager
            ' folder.
            MsgBox("Unable to start the manager application." & vbNewLine & "Is the manager application in .\Manager\ ?")
        End Try
        Try
            ' Searched again so that the item in whichever menu is current on return gets
            ' re-enabled.
            For Each mt As MenuItem In NotifyIcon.ContextMenu.MenuItems
                If mt.Tag = "Manager" Then
                    m = mt
                    Exit For
                End If
            Next
            m.Enabled = True
        Catch ex As Exception
        End Try
    End Sub
    Private Sub MenuOptionsClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim m As MenuItem
        Try
            For Each mt As MenuItem In NotifyIcon.ContextMenu.MenuItems
                If mt.Tag = "Panels" AndAlso mt.Text = "Options" Then
                    m = mt
                    Exit For
                End If
            Next
            m.Enabled = False
        Catch ex As Exception
        End Try
        ' ShowDialog blocks until the Options window closes, so the item is re-enabled only
        ' afterwards. LoadTrayMenu keeps it disabled if the menu is rebuilt meanwhile.
        Dim p As New Options
        p.ShowDialog(Me)
        p.Dispose()
        Try
            For Each mt As MenuItem In NotifyIcon.ContextMenu.MenuItems
                If mt.Tag = "Panels" AndAlso mt.Text = "Options" Then
                    m = mt
                    Exit For
                End If
            Next
            m.Enabled = True
        Catch ex As Exception
        End Try
    End Sub
    Private Sub MenuAboutClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim m As MenuItem
        Try
            For Each mt As MenuItem In NotifyIcon.ContextMenu.MenuItems
                If mt.Tag = "Panels" AndAlso mt.Text = "About" Then
                    m = mt
                    Exit For
                End If
            Next
            m.Enabled = False
        Catch ex As Exception
        End Try
        ' Using disposes the form once its modal dialog closes.
        Using frm As New SysFunctions
            frm.ShowDialog(Me)
        End Using
        Try
            For Each mt As MenuItem In NotifyIcon.ContextMenu.MenuItems
                If mt.Tag = "Panels" AndAlso mt.Text = "About" Then
                    m = mt
                    Exit For
                End If
            Next
            m.Enabled = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuExitClick(sender As Object, e As EventArgs)
        'Exit reboot to menu
        If Not exitDialog.Visible Then
            exitDialog.StartPosition = FormStartPosition.CenterScreen
            ' CreateSubKey opens the key or creates it, so GetValue always has a key; a missing nc
            ' value reads as False and the dialog is shown.
            Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\System Functions\Reboot-To", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Dim noConfirm As Boolean = key.GetValue("nc", False)
            key.Close()
            If noConfirm = False Then
                ' Cancel returns before Dispose, so the same exitDialog instance can be shown
                ' again on the next Exit click.
                If exitDialog.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                ElseIf exitDialog.chkNoConfirm.Checked Then
                    ' Later exits read this value and skip the dialog.
                    My.Computer.Registry.SetValue(regkey, "nc", True)
                End If
            End If
            exitDialog.Dispose()
        Else
            exitDialog.BringToFront()
            Exit Sub
        End If
        ' Reached only when the user confirmed or confirmation is turned off.
        NotifyIcon.Visible = False
        NotifyIcon.Dispose()
        Application.Exit()
    End Sub
End Class
