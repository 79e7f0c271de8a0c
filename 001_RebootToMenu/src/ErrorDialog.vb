' Shows an error message and code, and for code 900 offers to send a diagnostic report. The send
' button starts Report_Writer, which builds the report text on a background thread from ex, OS and
' application details and the process's loaded modules. When it completes, the report is posted to
' My.Settings.ReportUrl and the server's reply is shown. The form can only close through its two
' buttons, which set canclose first.
Imports System.Threading
Imports System.ComponentModel

Public Class ErrorDialog

    Public errstr As String

    Public err As Integer

    Public ex As Exception

    ''' <summary>
    ''' FormClosing cancels every close while this is False, and only the two button handlers set
    ''' it.
    ''' </summary>
    Private canclose As Boolean

    Private Sub ErrorDialog_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If canclose = False Then
            e.Cancel = True
        End If
    End Sub

    Private Sub ErrorDialog_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' With the close button removed and FormClosing guarded, the user must pick a button.
        SysMenuOptions.RemoveCloseButton(Me)
        Me.Icon = My.Resources.sf_logo
        Me.Label1.Text = "Error: " & Me.errstr & vbCrLf & "Code: " & Me.err
        ' Only code 900 offers the report, so ex must be set by the caller before sending.
        If Me.err = 900 Then
            Me.btn_send.Visible = True
        Else
            Me.btn_send.Visible = False
        End If
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        canclose = True
        Me.Close()
    End Sub

    Private Sub btn_send_Click(sender As System.Object, e As System.EventArgs) Handles btn_send.Click
        Me.btn_send.Enabled = False
        Me.Button1.Enabled = False
        Me.ProgressBar1.Visible = True
        Me.btn_send.Text = "Please wait..."
        ' RunWorkerAsync returns at once; pumping messages while IsBusy lets the progress and
        ' completion handlers run on the UI thread while this handler waits.
        Me.Report_Writer.RunWorkerAsync()
        While Me.Report_Writer.IsBusy
            Application.DoEvents()
            Thread.Sleep(50)
        End While
        ' The caller sees Ignore after a report attempt, unlike the plain close from Button1.
        Me.DialogResult = Windows.Forms.DialogResult.Ignore
        canclose = True
        Me.Close()
    End Sub

    Private Sub Report_Writer_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Report_Writer.DoWork
        Me.Report_Writer.ReportProgress(10)
        Dim date_time = DateTime.Now
        Dim report As String = String.Empty
        ' Only one level of inner exception is included.
        If Not Me.ex.InnerException Is Nothing Then
            report = "error report: " & vbCrLf & date_time.ToString & vbCrLf & Me.ex.Message & vbCrLf & vbCrLf & Me.ex.StackTrace & vbCrLf & vbCrLf & Me.ex.Source & vbCrLf & "============" & vbCrLf & Me.ex.InnerException.Message & vbCrLf & vbCrLf & Me.ex.InnerException.StackTrace & vbCrLf & vbCrLf & Me.ex.InnerException.Source
        Else
            report = "error reprot: " & vbCrLf & date_time.ToString & vbCrLf & Me.ex.Message & vbCrLf & vbCrLf & Me.ex.StackTrace & vbCrLf & vbCrLf & Me.ex.Source
        End If
        Me.Report_Writer.ReportProgress(30)
        report = report & vbCrLf & My.Computer.Info.OSFullName & ":" & My.Computer.Info.OSPlatform & ":" & My.Computer.Info.OSVersion & " : " & My.Application.Info.Version.ToString & vbCrLf &
        Application.StartupPath & vbCrLf & vbCrLf & "====== Loaded Images ======" & vbCrLf
        Dim proc = Process.GetCurrentProcess
        ' Each loaded module adds its name, version info, entry point and path; the 50 ms pause
        ' per module adds time to the loop.
        For Each loadedModule As ProcessModule In proc.Modules
            report = report & loadedModule.ModuleName & vbCrLf & _
            loadedModule.FileVersionInfo.ToString & vbCrLf & _
            loadedModule.EntryPointAddress.ToInt64 & vbCrLf & _
            loadedModule.FileName & vbCrLf & _
            "--- --- --- === --- --- ---" & vbCrLf
            Thread.Sleep(50)
        Next
        Me.Report_Writer.ReportProgress(100)
        e.Result = report
    End Sub

    Private Sub Report_Writer_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles Report_Writer.ProgressChanged
        ' Values above 100 are never passed to the progress bar.
        If e.ProgressPercentage <= 100 Then
            Me.ProgressBar1.Value = e.ProgressPercentage
        End If
    End Sub

    Private Sub Report_Writer_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Report_Writer.RunWorkerCompleted
        Try
            Dim url As String = My.Settings.ReportUrl
            Using client As New Net.WebClient
                Dim policy As New Net.Cache.RequestCachePolicy(Net.Cache.RequestCacheLevel.NoCacheNoStore)
                client.CachePolicy = policy
                Dim values As New Specialized.NameValueCollection
                values.Add("report", e.Result)
                ' The whole report is posted as a single "report" form field, and the server's
                ' reply is decoded as UTF-8.
                Dim output As Byte() = client.UploadValues(url, "POST", values)
                Dim returned As String = System.Text.Encoding.UTF8.GetString(output)
                ' A reply containing "unknown" in any case is shown as a critical message,
                ' anything else as information.
                If returned.ToLower.Contains("unknown") Then
                    MsgBox(returned, MsgBoxStyle.Critical, Me.Text)
                Else
                    MsgBox(returned, MsgBoxStyle.Information, Me.Text)
                End If
            End Using
        Catch ex As Exception
            'Do nothing.
        End Try
    End Sub
End Class
