Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The tray program as My.Application starts it (the default instance of Main), with the reboot
''' service stand-in on 8091. Menu items are clicked as a user would.
''' </summary>
Public Class MenuTests
    Implements IDisposable

    ''' <summary>
    ''' Exercises the tray program's menu against the reboot service on port 8091. Each test gets a
    ''' fresh service, which also clears Log, sets On-Select and nc to False, and shows the default
    ''' Main instance; Dispose resets those values, blanks the Run entry, disposes the icon and the
    ''' form, and drains leftover quit messages. Items are found by their text and clicked. Results
    ''' are then read from Log, the registry and the check marks. Every dialog a click opens is
    ''' answered by an OnceTrue set up before the click, because the click does not return while the
    ''' modal dialog is open.
    ''' </summary>
    Private ReadOnly main As Reboot_To_Menu.Main

    Public Sub New()
        StartService()
        SetRegistryValue("On-Select", False)
        SetRegistryValue("nc", False)
        main = Reboot_To_Menu.My.MyProject.Forms.Main
        main.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SetRegistryValue("On-Select", False)
        SetRegistryValue("nc", False)
        My.Computer.Registry.SetValue(RunKey, "Reboot-To", "")
        main.NotifyIcon.Dispose()
        main.Dispose()
        TakeQuitMessages()
    End Sub

    Private Function Item(ByVal text As String) As MenuItem
        ' First throws when no top-level item has that text, so a renamed item fails the test
        ' here.
        Return main.NotifyIcon.ContextMenu.MenuItems.Cast(Of MenuItem).First(Function(m) m.Text = text)
    End Function

    Private Function Systems() As MenuItem()
        ' The children of Operating Systems: the service's entries, a "-" separator and the
        ' version label, in that order.
        Return Item("Operating Systems").MenuItems.Cast(Of MenuItem).ToArray
    End Function

    <Fact>
    Public Sub ResourcesLoad()
        Assert.Equal(New Size(16, 16), Reboot_To_Menu.My.Resources.sf_logo.Size)
        Assert.Equal(New Size(24, 24), Reboot_To_Menu.My.Resources.imgMain24.Size)
    End Sub

    <Fact>
    Public Sub StartListsTheServicesEntriesThenTheVersionLabel()
        Assert.Equal({"Windows Boot Manager", "Windows", "Windows (Testing)", "-", "Reboot-To 2.0 Update 3"}, Systems.Select(Function(m) m.Text))
        Assert.False(Systems()(4).Enabled)
        ' Building the menu sent collect to the service.
        Assert.Contains("command: collect", Log)
        ' The service's default entry shows checked.
        Assert.Equal({1}, Enumerable.Range(0, 3).Where(Function(j) Systems()(j).Checked))
    End Sub

    ''' <summary>
    ''' Connections to the service on 8091 that the service has closed and this side has not.
    ''' </summary>
    Private Shared Function HalfClosed() As Integer
        ' Reads Linux's socket tables; 1F9B is port 8091 in hex and state 08 is CLOSE_WAIT,
        ' matched on the remote address column, so each match is a client socket to the service
        ' that was not closed.
        Return {"/proc/net/tcp", "/proc/net/tcp6"}.SelectMany(Function(f) File.ReadAllLines(f)).Count(Function(line) line.Contains(":1F9B 08 "))
    End Function

    <Fact>
    Public Sub RepliesAreReadWholeAndEachConnectionIsClosed()
        ' A reply to collect that comes in two parts.
        StopService()
        ' The service is replaced by a bare listener so the reply's timing can be controlled.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 8091)
        listener.Start()
        Dim reply() As Byte = File.ReadAllBytes("RebootServices.xml")
        Dim serve As Task = Task.Run(Sub()
                                         Using c As Net.Sockets.TcpClient = listener.AcceptTcpClient
                                             c.GetStream.Read(New Byte(99) {}, 0, 100)
                                             ' The reply arrives as 100 bytes, then the rest after
                                             ' 200 ms, so a reader that stops after one read would
                                             ' build the menu from a truncated reply.
                                             c.GetStream.Write(reply, 0, 100)
                                             Threading.Thread.Sleep(200)
                                             c.GetStream.Write(reply, 100, reply.Length - 100)
                                         End Using
                                     End Sub)
        Try
            main.NotifyIcon.ContextMenu = main.LoadTrayMenu()
        Finally
            ' In Finally so the listener is always stopped and StartService can take port 8091
            ' again.
            serve.Wait()
            listener.Stop()
        End Try
        Assert.Equal({"Windows Boot Manager", "Windows", "Windows (Testing)"}, Systems.Take(3).Select(Function(m) m.Text))

        ' The answer to set comes back as the service sent it, and no connection stays open.
        StartService()
        ' Finalizing abandoned sockets before the count means any later rise comes from the calls
        ' below.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim open As Integer = HalfClosed()
        Dim network As New Reboot_To_Menu.Network
        ' The reply keeps its trailing newline; the default entry at index 1 supplies the expected
        ' tag.
        Assert.Equal("set complete: the default boot entry is " & Systems()(1).Tag & Environment.NewLine, network.SendSettings(network.GetOperatingSystems))
        main.NotifyIcon.ContextMenu = main.LoadTrayMenu()
        ' WaitFor returns False after 1 second if the count never rises, which is what the test
        ' requires.
        Assert.False(WaitFor(Function() HalfClosed() > open, 1))
    End Sub

    <Fact>
    Public Sub ChoosingEntriesInTurnSetsEachAndRebootsWhenRebootOnSelectionIsOn()
        SetRegistryValue("On-Select", True)
        ' 2 first, then 1, so each click moves the default away from the entry that is the default
        ' at the start.
        For Each i As Integer In {2, 1}
            Systems()(i).PerformClick()
            Assert.Equal({i}, Enumerable.Range(0, 3).Where(Function(j) Systems()(j).Checked))
            ' The service prints its default when it is asked to reboot.
            Dim rebooted As String = "reboot requested into " & Systems()(i).Text & " " & Systems()(i).Tag & Environment.NewLine
            ' EndsWith makes sure this click's reboot line is the latest one, not one printed
            ' earlier in the loop.
            Assert.True(WaitFor(Function() Log.EndsWith(rebooted)), Log)
        Next
    End Sub

    <Fact>
    Public Sub BootManagerIsSentButNeverLeftCheckedAndNeverReboots()
        SetRegistryValue("On-Select", True)
        Systems()(0).PerformClick()
        Assert.False(Systems()(0).Checked)
        Assert.Contains("set complete", Log)
        ' The service handles one connection after another, so a reboot sent by the click would
        ' be printed before the one Reboot Now sends.
        Item("Reboot Now").PerformClick()
        Assert.True(WaitFor(Function() Log.Contains("reboot requested")))
        ' Exactly one reboot line, the one from Reboot Now, shows that the Boot Manager click did
        ' not reboot.
        Assert.Single(Regex.Matches(Log, "reboot requested"))
    End Sub

    <Fact>
    Public Sub RebootNowSendsRbt()
        Item("Reboot Now").PerformClick()
        ' rbt must be followed directly by a reboot into the current default Windows entry.
        Assert.True(WaitFor(Function() Log.Contains("command: rbt" & Environment.NewLine & "reboot requested into Windows {")), Log)
    End Sub

    <Fact>
    Public Sub NamelessEntryIsASeparatorAndAnUnknownChoiceStaysUnchecked()
        ' Changes every "1b0" in the data and empties the Windows entry's name; the nameless entry
        ' is shown as a separator.
        File.WriteAllText("Other.xml", File.ReadAllText("RebootServices.xml").Replace("1b0", "2c0").Replace("<Name>Windows</Name>", "<Name></Name>"))
        StartService("Other.xml")
        main.NotifyIcon.ContextMenu = main.LoadTrayMenu()
        Assert.Equal({"Windows Boot Manager", "-", "Windows (Testing)"}, Systems.Take(3).Select(Function(m) m.Text))
        ' The menu still holds the entries built from Other.xml. When one of them is clicked, the
        ' service restarted on the original data answers "not applied" and the entry stays
        ' unchecked.
        StartService()
        Systems()(2).PerformClick()
        Assert.False(Systems()(2).Checked)
        Assert.Contains("not applied", Log)
    End Sub

    <Fact>
    Public Sub RebuiltMenuKeepsDisabledPanelsAndTheCheckedEntry()
        Item("Options").Enabled = False
        Systems()(2).PerformClick()
        ' Rebuilding keeps an item that was disabled and checks the entry the service now reports
        ' as default.
        main.NotifyIcon.ContextMenu = main.LoadTrayMenu()
        Assert.False(Item("Options").Enabled)
        Assert.True(Item("About").Enabled)
        Assert.True(Systems()(2).Checked)
        Assert.False(Systems()(1).Checked)
    End Sub

    <Fact>
    Public Sub OptionsSavesBothChoicesAndShowsThemWhenOpenedAgain()
        Dim enabledWhileOpen As Boolean = True
        Dim shownAgain As String = ""
        OnceTrue(Function() OpenForm(Of Reboot_To_Menu.Options)() IsNot Nothing,
                 Sub()
                     Dim o As Reboot_To_Menu.Options = OpenForm(Of Reboot_To_Menu.Options)()
                     ' The Options item is disabled for as long as its dialog is open.
                     enabledWhileOpen = Item("Options").Enabled
                     o.chkOnSelect.Checked = True
                     o.chkStartup.Checked = True
                     o.OK_Button.PerformClick()
                 End Sub)
        Item("Options").PerformClick()
        Assert.False(enabledWhileOpen)
        Assert.True(Item("Options").Enabled)
        Assert.Equal("True", My.Computer.Registry.GetValue(RebootToKey, "On-Select", Nothing))
        ' The Run entry holds the executable path in quotes.
        Assert.Equal("""" & Application.ExecutablePath & """", My.Computer.Registry.GetValue(RunKey, "Reboot-To", Nothing))

        OnceTrue(Function() OpenForm(Of Reboot_To_Menu.Options)() IsNot Nothing,
                 Sub()
                     Dim o As Reboot_To_Menu.Options = OpenForm(Of Reboot_To_Menu.Options)()
                     shownAgain = o.chkOnSelect.Checked & " " & o.chkStartup.Checked
                     o.chkOnSelect.Checked = False
                     o.chkStartup.Checked = False
                     o.Cancel_Button.PerformClick()
                 End Sub)
        Item("Options").PerformClick()
        ' The second dialog opens with the boxes saved by the first.
        Assert.Equal("True True", shownAgain)
        ' After the second dialog is closed with Cancel_Button, the test expects On-Select to read
        ' "False" and the Run value to be gone.
        Assert.Equal("False", My.Computer.Registry.GetValue(RebootToKey, "On-Select", Nothing))
        Assert.Null(My.Computer.Registry.GetValue(RunKey, "Reboot-To", Nothing))
    End Sub

    <Fact>
    Public Sub AboutShowsNameAndVersionModally()
        Dim enabledWhileOpen As Boolean = True
        Dim text As String = ""
        OnceTrue(Function() OpenForm(Of Reboot_To_Menu.SysFunctions)() IsNot Nothing,
                 Sub()
                     Dim a As Reboot_To_Menu.SysFunctions = OpenForm(Of Reboot_To_Menu.SysFunctions)()
                     enabledWhileOpen = Item("About").Enabled
                     text = a.lblName.Text & " " & a.lblVersion.Text
                     a.OK_Button.PerformClick()
                 End Sub)
        Item("About").PerformClick()
        Assert.False(enabledWhileOpen)
        ' The two labels joined with a space read "Reboot-To Version" followed by the assembly
        ' version.
        Assert.Equal("Reboot-To Version " & GetType(Reboot_To_Menu.Main).Assembly.GetName.Version.ToString, text)
        Assert.True(Item("About").Enabled)
    End Sub

    <Fact>
    Public Sub OpenManagerKeepsTheItemDisabledUntilTheManagerExits()
        Dim enabledWhileRunning As Boolean = True
        ' The manager is looked for in the test folder; TrimEnd removes the trailing "/" of the
        ' base directory.
        main.AppPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim running As Func(Of Boolean) = Function()
                                              ' pkill with signal 0 only checks for a match and
                                              ' exits with 0 when a process matches.
                                              Using p As Process = Process.Start("pkill", "-0 -f ""Reboot-To Manager.exe""")
                                                  p.WaitForExit()
                                                  Return p.ExitCode = 0
                                              End Using
                                          End Function
        OnceTrue(running,
                 Sub()
                     enabledWhileRunning = Item("Open Manager").Enabled
                     ' Ending the manager lets the click, which waits for it to exit, return.
                     Process.Start("pkill", "-f ""Reboot-To Manager.exe""").WaitForExit()
                 End Sub)
        Item("Open Manager").PerformClick()
        Assert.False(enabledWhileRunning)
        Assert.True(Item("Open Manager").Enabled)
    End Sub

    <Fact>
    Public Sub OpenManagerWithoutTheManagerSaysSo()
        Dim message As String = ""
        ' The temp folder holds no manager, so starting it fails and a message box appears.
        main.AppPath = Path.GetTempPath.TrimEnd("/"c)
        WhenMessageBox(Sub(text) message = text)
        Item("Open Manager").PerformClick()
        Assert.StartsWith("Unable to start the manager application.", message)
        Assert.True(Item("Open Manager").Enabled)
    End Sub

    <Fact>
    Public Sub ExitCancelledKeepsTheProgramAndASecondExitOnlyBringsTheDialogForward()
        Dim dialogs As Integer
        OnceTrue(Function() OpenForm(Of Reboot_To_Menu.ClosingDialog)() IsNot Nothing,
                 Sub()
                     ' A second Exit while the dialog is open must not open a second dialog.
                     Item("Exit").PerformClick()
                     dialogs = Application.OpenForms.OfType(Of Reboot_To_Menu.ClosingDialog).Count
                     OpenForm(Of Reboot_To_Menu.ClosingDialog)().Cancel_Button.PerformClick()
                 End Sub)
        Item("Exit").PerformClick()
        Assert.Equal(1, dialogs)
        Assert.False(main.IsDisposed)
        Assert.True(main.NotifyIcon.Visible)
    End Sub

    <Fact>
    Public Sub ExitWithDoNotShowAgainEndsAndLaterExitsDoNotAsk()
        OnceTrue(Function() OpenForm(Of Reboot_To_Menu.ClosingDialog)() IsNot Nothing,
                 Sub()
                     Dim d As Reboot_To_Menu.ClosingDialog = OpenForm(Of Reboot_To_Menu.ClosingDialog)()
                     d.chkNoConfirm.Checked = True
                     d.Close_Button.PerformClick()
                 End Sub)
        Item("Exit").PerformClick()
        Assert.True(main.IsDisposed)
        ' The no-confirm choice is saved as the string "True" under nc.
        Assert.Equal("True", My.Computer.Registry.GetValue(RebootToKey, "nc", Nothing))

        Dim asked As Boolean = False
        ' The default instance is created again after the first Main has been disposed.
        Dim again As Reboot_To_Menu.Main = Reboot_To_Menu.My.MyProject.Forms.Main
        again.Show()
        OnceTrue(Function() OpenForm(Of Reboot_To_Menu.ClosingDialog)() IsNot Nothing,
                 Sub()
                     asked = True
                     OpenForm(Of Reboot_To_Menu.ClosingDialog)().Cancel_Button.PerformClick()
                 End Sub)
        again.NotifyIcon.ContextMenu.MenuItems.Cast(Of MenuItem).First(Function(m) m.Text = "Exit").PerformClick()
        ' With nc set, Exit closes the program without showing the dialog.
        Assert.False(asked)
        Assert.True(again.IsDisposed)
    End Sub
End Class
