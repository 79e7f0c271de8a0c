Imports System.IO
Imports System.Net

''' <summary>
''' The updater with its update server reached through a proxy, as http_proxy does for the
''' program: the web stand-in on 8092, or 127.0.0.1:1 where nothing listens.
''' </summary>
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' The updater reads this file from the test's base directory; tests overwrite it, and Dispose
    ''' writes the shipped bytes back.
    ''' </summary>
    Private ReadOnly versionFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "version.txt")
    Private ReadOnly setupFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Setup.exe")
    ''' <summary>
    ''' This is Shared, so it is read before the first instance is built and before any test writes
    ''' to versionFile, which keeps the shipped content for every restore.
    ''' </summary>
    Private Shared ReadOnly shippedVersion As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "version.txt"))

    Public Sub New()
        StartWeb()
        ' This sets the default proxy for the whole process, so the updater's own requests in this
        ' process go to port 8092. Tests that point the proxy elsewhere depend on the next test
        ' instance setting it back here.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:8092")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restoring the file here means a version written by one test cannot change what later
        ' tests see.
        File.WriteAllBytes(versionFile, shippedVersion)
        TakeQuitMessages()
    End Sub

    ''' <summary>
    ''' Shows a new form and waits until its status label reads exactly the given text. On failure,
    ''' the actual label text becomes the assertion message. The form is returned still shown, and
    ''' callers dispose it.
    ''' </summary>
    Private Function Start(ByVal status As String) As Reboot_To.Main
        Dim f As New Reboot_To.Main
        f.Show()
        Assert.True(WaitFor(Function() f.lblStatus.Text = status), f.lblStatus.Text)
        Return f
    End Function

    <Fact>
    Public Sub NewerVersionOnTheServerEnablesUpdate()
        Using f As Reboot_To.Main = Start("Status: Update available.")
            Assert.True(f.btnUpdate.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SameOrUnreadableVersionFindsNoUpdate()
        ' Also where the decimal separator is a comma: the server's version keeps its dot.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Each value is written to the version file before a fresh form checks the server, so
            ' every value gets its own check.
            For Each version As String In {"2.3", "2.4 beta"}
                File.WriteAllText(versionFile, version)
                Using f As Reboot_To.Main = Start("Status: No update found.")
                    Assert.False(f.btnUpdate.Enabled)
                End Using
            Next
        Finally
            ' This runs in Finally so the German culture cannot carry into later tests even when
            ' an assertion fails.
            Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub UnreachableServerShowsErrorAndChangesShowsIt()
        ' Nothing listens on port 1, so every request through this proxy fails.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Dim expected As Exception = Nothing
        ' A direct check under the same failing proxy gives the exception whose message the
        ' Changes button should later show.
        Reboot_To.UpdateChecker.CheckSoftwareVersions(expected)
        Dim shown As String = ""
        Using f As Reboot_To.Main = Start("Status: Error...")
            Assert.True(f.Visible)
            Assert.False(f.btnUpdate.Enabled)
            ' The callback keeps the shown text so it can be compared with the exception message
            ' once the form is disposed.
            WhenMessageBox(Sub(text) shown = text)
            f.btnChanges.PerformClick()
        End Using
        Assert.Equal(expected.Message, shown)
    End Sub

    <Fact>
    Public Sub CloseEndsTheUpdaterButNothingElseCloses()
        Dim f As Reboot_To.Main = Start("Status: Update available.")
        ' Close alone must leave the form visible; only the Close button disposes it.
        f.Close()
        Assert.True(f.Visible)
        f.btnClose.PerformClick()
        Assert.True(f.IsDisposed)
    End Sub

    ''' <summary>
    ''' Update in a process of its own (UpdaterRun), saving to a new folder; with downloadProxy, the
    ''' download goes through that proxy. Returns what it printed, then its exit code.
    ''' </summary>
    Private Function RunUpdate(ByVal target As String, Optional ByVal downloadProxy As String = "") As String
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        ' The target is quoted so a temp path with spaces stays one argument. An empty
        ' downloadProxy leaves just that one argument.
        Dim run As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdaterRun.exe"), """" & target & """ " & downloadProxy)
        run.UseShellExecute = False
        run.RedirectStandardOutput = True
        ' The child's update check also goes through the proxy on 8092; the second argument only
        ' takes effect later, for the download.
        run.EnvironmentVariables("http_proxy") = "http://127.0.0.1:8092"
        Using p As Process = Process.Start(run)
            ' Reading starts before the wait so a full output pipe cannot stall the child while
            ' the test waits for it to exit.
            Dim output As Task(Of String) = p.StandardOutput.ReadToEndAsync
            Dim ended As Boolean = p.WaitForExit(60000)
            If Not ended Then p.Kill()
            Assert.True(ended, output.Result)
            ' The exit code goes last so tests can check it with EndsWith.
            Return output.Result & "exit code " & p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub UpdateDownloadsAndStartsTheSetupThenEnds()
        Dim target As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"), "SFRT-Setup.exe")
        ' Only log entries added after this point belong to this run.
        Dim logged As Integer = Log.Length
        Dim output As String = RunUpdate(target)
        ' For a 1000-byte setup, the last line printed would be "Status: Downloading: 1000 out of
        ' 1000 (100%)", with the status text followed by the bar value.
        Dim size As Long = New FileInfo(setupFile).Length
        Assert.Contains("suggested: SFRT-2.4-Setup.exe", output)
        Assert.Contains("Status: Downloading: " & size & " out of " & size & " (100%)", output)
        Assert.Contains("Setup stand-in started with: /SILENT /CLOSEAPPLICATIONS /NORESTARTAPPLICATIONS", output)
        ' The setup comes from the update server over TLS, through the proxy's tunnel.
        Assert.Contains("CONNECT updates.example:443" & Environment.NewLine & "GET /download.php?file=SFRT", Log.Substring(logged))
        Assert.Equal(File.ReadAllBytes(setupFile), File.ReadAllBytes(target))
        Assert.EndsWith(" /SILENT /CLOSEAPPLICATIONS /NORESTARTAPPLICATIONS" & Environment.NewLine, File.ReadAllText(Path.Combine(Path.GetDirectoryName(target), "Setup.log")))
    End Sub

    <Fact>
    Public Sub FailedDownloadShowsTheErrorAndStartsNothing()
        ' The check succeeds through 8092, but the download through port 1 fails. UpdaterRun then
        ' presses Close, so the process ends with code 0.
        Dim output As String = RunUpdate(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"), "SFRT-Setup.exe"), "http://127.0.0.1:1")
        Assert.Contains("Status: Error...", output)
        Assert.DoesNotContain("Setup stand-in started", output)
        Assert.EndsWith("exit code 0", output)
    End Sub

    <Fact>
    Public Sub UpdateCheckerCalls()
        Dim except As Exception = Nothing
        Assert.Equal(File.ReadAllText(versionFile), Reboot_To.UpdateChecker.CheckSoftwareVersions(except))
        Assert.Null(except)
        ' IsNewer is True only when the second value is greater; equal values give False.
        Assert.True(Reboot_To.UpdateChecker.IsNewer(2.3, 2.4))
        Assert.False(Reboot_To.UpdateChecker.IsNewer(2.4, 2.3))
        Assert.False(Reboot_To.UpdateChecker.IsNewer(2.3, 2.3))
        Assert.Equal(File.ReadAllBytes(setupFile), Reboot_To.UpdateChecker.DownloadNewerVersion())
        Assert.Equal(File.ReadAllBytes(setupFile), Reboot_To.UpdateChecker.DownloadBinaryData("http://updates.example/download.php?file=SFRT"))
        Assert.Null(Reboot_To.UpdateChecker.DownloadBinaryData("http://updates.example/download.php?file=other"))
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        ' On failure, the check returns "error" and sets except to a WebException.
        Assert.Equal("error", Reboot_To.UpdateChecker.CheckSoftwareVersions(except))
        Assert.IsType(Of WebException)(except)
    End Sub
End Class
