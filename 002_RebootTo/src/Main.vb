Imports System.IO

Public Class Main
#Region "Variables"

    ''' <summary>
    ''' These delegates let the version-check thread and the WebClient callbacks run their work on
    ''' the UI thread through Me.Invoke, because the form's controls may only be touched from the
    ''' thread that created them.
    ''' </summary>
    Private Delegate Sub UpdateProgressDelegate(ByVal e As System.Net.DownloadProgressChangedEventArgs)
    Private Delegate Sub ExecuteUpdateDelegate()
    Private Delegate Sub UpdateUIDelegate(ByVal enable As Boolean, ByVal problem As Boolean)

    ''' <summary>
    ''' Path picked in the save dialog; btnUpdate_Click sets it before Download starts, and
    ''' ExecuteUpdate later launches the same file as the installer.
    ''' </summary>
    Private Shared localFile As String
    ''' <summary>
    ''' Raw server text, kept as a string so the suggested file name repeats it exactly; it is set
    ''' only when the server version is newer.
    ''' </summary>
    Private Shared serverVersion As String

    ''' <summary>
    ''' Text shown by the Changes button; the error paths overwrite it with the exception message.
    ''' </summary>
    Private Shared changesLog As String = String.Empty
    ''' <summary>
    ''' Compared with the parsed server number in checkVersion; for example, a server reply of "2.4"
    ''' gives 2.4, which is greater than 2.3, so an update is offered.
    ''' </summary>
    Private currentVersion As Double = 2.3

    Private checkThread As System.Threading.Thread
    Private downThread As System.Threading.Thread
    ''' <summary>
    ''' Chooses the message box icon in ShowChangeLog: Information when True, Error when False.
    ''' </summary>
    Private Shared gotChanges As Boolean

#End Region

    ''' <summary>
    ''' Every close request is cancelled except Application.Exit and Windows shutdown, so btnClose
    ''' is the user's only way out, and it is disabled while a download runs.
    ''' </summary>
    Private Sub Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.ApplicationExitCall Or e.CloseReason = CloseReason.WindowsShutDown Then
            e.Cancel = False
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub Main_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblStatus.Text = "Status: Checking server version."
        Me.Icon = My.Resources.filekill_16x16
        SysMenuOptions.RemoveCloseButton(Me)
    End Sub

    Private Sub Main_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' The check starts in Shown, after the form is visible, and runs off the UI thread so the
        ' blocking web request cannot freeze the window; IsBackground stops it from keeping the
        ' process alive.
        checkThread = New Threading.Thread(AddressOf checkVersion)
        checkThread.IsBackground = True
        checkThread.SetApartmentState(Threading.ApartmentState.MTA)
        checkThread.Start(currentVersion)
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        Using s As New SaveFileDialog
            s.Filter = "Setup Program|*.exe"
            ' For example, serverVersion "2.4" suggests "SFRT-2.4-Setup.exe".
            s.FileName = "SFRT-" + serverVersion + "-Setup.exe"
            s.Title = "Please select a download location for the updated setup..."
            s.OverwritePrompt = True
            If s.ShowDialog(Me) = DialogResult.OK Then
                localFile = s.FileName
                ' An existing file is deleted first; if the delete throws, its message is shown
                ' and no download starts, so both buttons stay enabled.
                If File.Exists(localFile) Then
                    Try
                        System.IO.File.Delete(localFile)
                        ' Both buttons stay disabled until a failure path calls UpdateUI, which
                        ' enables them again.
                        btnUpdate.Enabled = False
                        btnClose.Enabled = False
                        Download()
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                Else
                    btnUpdate.Enabled = False
                    btnClose.Enabled = False
                    Download()
                End If
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Runs on checkThread and maps each outcome to UpdateUI(enable, problem): newer gives (True,
    ''' False), equal, older or unparsable gives (False, False), and a failed request gives (False,
    ''' True).
    ''' </summary>
    Private Sub checkVersion(version As Double)

        Dim serverVersion As Double
        Dim except As Exception = Nothing

        Dim versionResult As String = UpdateChecker.CheckSoftwareVersions(except)

        If versionResult <> "error" Then
            ' InvariantCulture makes "2.4" parse with a dot as the decimal separator under any
            ' user locale.
            If Double.TryParse(versionResult, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, serverVersion) Then
                If UpdateChecker.IsNewer(version, serverVersion) Then
                    ' The class name is needed because the local Double of the same name hides the
                    ' shared field.
                    Main.serverVersion = versionResult
                    If Not String.IsNullOrEmpty(changesLog) Then
                        gotChanges = True
                    Else
                        gotChanges = False
                    End If
                    Me.Invoke(New UpdateUIDelegate(AddressOf UpdateUI), True, False)
                Else
                    Me.Invoke(New UpdateUIDelegate(AddressOf UpdateUI), False, False)
                End If
            Else
                Me.Invoke(New UpdateUIDelegate(AddressOf UpdateUI), False, False)
            End If
        Else
            ' The request's exception message becomes the Changes text, shown with the error icon.
            changesLog = except.Message
            gotChanges = False
            Me.Invoke(New UpdateUIDelegate(AddressOf UpdateUI), False, True)
        End If

    End Sub

    Private Sub Download()
        Using w As New System.Net.WebClient
            AddHandler w.DownloadProgressChanged, New System.Net.DownloadProgressChangedEventHandler(AddressOf ProgressChanged)
            AddHandler w.DownloadFileCompleted, New System.ComponentModel.AsyncCompletedEventHandler(AddressOf DownloadComplete)
            w.DownloadFileAsync(New Uri("https://updates.example/download.php?file=SFRT"), localFile)
        End Using
    End Sub

    ''' <summary>
    ''' On failure, Update is enabled again and the status reads Error so the user can retry; on
    ''' success, the installer is started on the UI thread.
    ''' </summary>
    Private Sub DownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error IsNot Nothing Then
            changesLog = e.Error.Message
            gotChanges = False
            Me.Invoke(New UpdateUIDelegate(AddressOf UpdateUI), True, True)
            Return
        End If
        Me.Invoke(New ExecuteUpdateDelegate(AddressOf ExecuteUpdate))
    End Sub

    Private Sub ExecuteUpdate()
        Dim setup As New Process
        With setup.StartInfo
            .Arguments = "/SILENT /CLOSEAPPLICATIONS /NORESTARTAPPLICATIONS"
            .FileName = localFile
        End With
        Try
            ' If the setup cannot start, both buttons come back and the error moves to the Changes
            ' text; the early Return keeps this process running.
            setup.Start()
        Catch ex As Exception
            changesLog = ex.Message
            gotChanges = False
            UpdateUI(True, True)
            Return
        End Try
        ' Kill ends the process at once without raising FormClosing, which would otherwise cancel
        ' the close.
        Process.GetCurrentProcess.Kill()
    End Sub

    Private Sub ProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Me.Invoke(New UpdateProgressDelegate(AddressOf UpdateProgress), e)
    End Sub

    Private Sub UpdateProgress(ByVal e As System.Net.DownloadProgressChangedEventArgs)
        ProgressBar1.Style = ProgressBarStyle.Continuous
        ' For example, 512000 of 1024000 bytes received reports 50 percent.
        ProgressBar1.Value = e.ProgressPercentage
        lblStatus.Text = "Status: " + "Downloading: " + e.BytesReceived.ToString + " out of " + e.TotalBytesToReceive.ToString
    End Sub

    ''' <summary>
    ''' enable affects only the Update button, while Close is always enabled again; problem picks
    ''' the error status whatever enable is.
    ''' </summary>
    Private Sub UpdateUI(ByVal enable As Boolean, ByVal problem As Boolean)
        btnUpdate.Enabled = enable
        btnClose.Enabled = True
        If Not problem Then
            If enable Then
                lblStatus.Text = "Status: Update available."
            Else
                lblStatus.Text = "Status: No update found."
            End If
        Else
            lblStatus.Text = "Status: Error..."
        End If
        ProgressBar1.Style = ProgressBarStyle.Continuous
    End Sub

    Private Sub ShowChangeLog(ByVal changeLog As String)
        If gotChanges Then
            MessageBox.Show(Me, changeLog, "Updater", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show(Me, changeLog, "Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub btnChanges_Click(sender As Object, e As EventArgs) Handles btnChanges.Click
        ShowChangeLog(changesLog)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Application.Exit()
    End Sub

End Class
