Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The tray program as My.Application starts it (the default instance of Main), with the reboot
''' service stand-in on 8091. Menu items are clicked as a user would.
''' </summary>
Public Class MenuTests
    Implements IDisposable

    Private ReadOnly main As Reboot_To_Menu.Main

    Public Sub New()
        StartService()
        SetRegistryValue("On-Select", False)
        main = Reboot_To_Menu.My.MyProject.Forms.Main
        main.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SetRegistryValue("On-Select", False)
        main.NotifyIcon.Dispose()
        main.Dispose()
    End Sub

    Private Function Item(ByVal text As String) As MenuItem
        Return main.NotifyIcon.ContextMenu.MenuItems.Cast(Of MenuItem).First(Function(m) m.Text = text)
    End Function

    Private Function Systems() As MenuItem()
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
        Assert.Contains("command: collect", Log)
    End Sub

    <Fact>
    Public Sub ChoosingAnEntrySetsItAndRebootsWhenRebootOnSelectionIsOn()
        SetRegistryValue("On-Select", True)
        Systems()(2).PerformClick()
        Assert.True(Systems()(2).Checked)
        Assert.False(Systems()(1).Checked)
        Assert.True(WaitFor(Function() Log.Contains("reboot requested into Windows (Testing)")), Log)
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
        Assert.Single(Regex.Matches(Log, "reboot requested"))
    End Sub

    <Fact>
    Public Sub RebootNowSendsRbt()
        Item("Reboot Now").PerformClick()
        Assert.True(WaitFor(Function() Log.Contains("command: rbt" & Environment.NewLine & "reboot requested into Windows {")), Log)
    End Sub

    <Fact>
    Public Sub NamelessEntryIsASeparatorAndAnUnknownChoiceStaysUnchecked()
        File.WriteAllText("Other.xml", File.ReadAllText("RebootServices.xml").Replace("1b0", "2c0").Replace("<Name>Windows</Name>", "<Name></Name>"))
        StartService("Other.xml")
        main.NotifyIcon.ContextMenu = main.LoadTrayMenu()
        Assert.Equal({"Windows Boot Manager", "-", "Windows (Testing)"}, Systems.Take(3).Select(Function(m) m.Text))
        StartService()
        Systems()(2).PerformClick()
        Assert.False(Systems()(2).Checked)
        Assert.Contains("not applied", Log)
    End Sub

    <Fact>
    Public Sub RebuiltMenuKeepsDisabledPanelsAndTheCheckedEntry()
        Item("Options").Enabled = False
        Systems()(2).PerformClick()
        main.NotifyIcon.ContextMenu = main.LoadTrayMenu()
        Assert.False(Item("Options").Enabled)
        Assert.True(Item("About").Enabled)
        Assert.True(Systems()(2).Checked)
        Assert.False(Systems()(1).Checked)
    End Sub
End Class
