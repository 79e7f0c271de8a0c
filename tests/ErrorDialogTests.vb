Imports System.IO

''' <summary>
''' Errors the tray program does not handle reach ErrorDialog through My.Application's
''' UnhandledException, as in the program; the report goes to the web stand-in on 8092.
''' </summary>
Public Class ErrorDialogTests
    Implements IDisposable

    ''' <summary>
    ''' Starts the tray program with the reboot service stopped, so loading fails with code 900 and
    ''' the error dialog opens. The tests then drive that dialog: its buttons and the report it
    ''' posts to the local web server on port 8092, which saves reports beside the test binaries.
    ''' The constructor points the ReportUrl setting at that server before Main loads.
    ''' StartWithServiceDown sets up the dialog's answer before showing Main, because the dialog
    ''' opens modally during the load. Dispose closes Main and drains the quit messages the program
    ''' leaves.
    ''' </summary>
    Private Shared ReadOnly app As New Reboot_To_Menu.My.MyApplication
    Private main As Reboot_To_Menu.Main

    Public Sub New()
        StartWeb()
        StopService()
        Reboot_To_Menu.My.MySettings.Default("ReportUrl") = "http://127.0.0.1:8092/ErrorReports/ReportUploader.php?program=RebootTo"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If main IsNot Nothing Then main.Dispose()
        TakeQuitMessages()
    End Sub

    ''' <summary>
    ''' Starts the tray program with the reboot service down; answer gets the dialog that shows.
    ''' </summary>
    Private Sub StartWithServiceDown(ByVal answer As Action(Of Reboot_To_Menu.ErrorDialog))
        Assert.NotNull(app)
        ' Registered before Show, so the timer fires from the modal loop of the dialog that opens
        ' while Main loads.
        OnceTrue(Function() OpenForm(Of Reboot_To_Menu.ErrorDialog)() IsNot Nothing, Sub() answer(OpenForm(Of Reboot_To_Menu.ErrorDialog)()))
        main = Reboot_To_Menu.My.MyProject.Forms.Main
        main.Show()
    End Sub

    <Fact>
    Public Sub StartWithTheServiceDownShowsCode900AndOnlyOkClosesIt()
        Dim text As String = ""
        Dim sendVisible, openAfterClose As Boolean
        StartWithServiceDown(Sub(d)
                                 text = d.Label1.Text
                                 sendVisible = d.btn_send.Visible
                                 ' Close leaves the dialog visible, so only Button1 ends it and
                                 ' lets Show return.
                                 d.Close()
                                 openAfterClose = d.Visible
                                 d.Button1.PerformClick()
                             End Sub)
        ' The label holds the error text, a CRLF and the code.
        Assert.Matches("^Error: .+\r\nCode: 900$", text)
        Assert.True(sendVisible)
        Assert.True(openAfterClose)
        Assert.Null(OpenForm(Of Reboot_To_Menu.ErrorDialog)())
    End Sub

    <Fact>
    Public Sub SendErrorReportPostsTheReportAndShowsTheReply()
        Dim reply As String = ""
        Dim progress As Boolean
        StartWithServiceDown(Sub(d)
                                 WhenMessageBox(Sub(t)
                                                    reply = t
                                                    progress = d.ProgressBar1.Visible AndAlso d.ProgressBar1.Value = 100
                                                End Sub)
                                 d.btn_send.PerformClick()
                             End Sub)
        Assert.True(progress)
        Assert.StartsWith("Report saved as ", reply)
        ' The reply reads "Report saved as <name> (<n> bytes).", so the fourth space-separated
        ' word is the file name; a saved name is the program, a dash and a timestamp with no
        ' spaces, such as RebootTo-20240101-120000-000.txt.
        Dim file As New FileInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorReports", reply.Split(" "c)(3)))
        Assert.EndsWith("(" & file.Length & " bytes).", reply)
        Dim report As String = IO.File.ReadAllText(file.FullName)
        Assert.Contains("Reboot_To_Menu.Main.Main_Load", report)
        ' The report has the startup path followed by a blank line and then the loaded images
        ' section.
        Assert.Contains(Application.StartupPath & vbCrLf & vbCrLf & "====== Loaded Images ======", report)
        Assert.Contains("Reboot-To.exe", report)
    End Sub

    <Fact>
    Public Sub OtherCodesOfferNoReport()
        ' A code other than 900 hides the send button.
        Using d As New Reboot_To_Menu.ErrorDialog With {.errstr = "x", .err = 1}
            d.Show()
            Assert.False(d.btn_send.Visible)
            d.Button1.PerformClick()
        End Using
    End Sub
End Class
