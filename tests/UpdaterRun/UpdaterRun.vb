' Test helper for UpdaterTests: runs the updater's window in a process of its own, as the updater
' ends its process once it has started the setup. It answers the save dialog with the path given
' as its argument, and prints the suggested name and each status line with the progress bar. A
' second argument is a proxy for the download; an error then shown is answered with Close.
Imports System.Reflection
Imports System.Threading

Module UpdaterRun
    Sub Main(ByVal args() As String)
        Dim f As New Reboot_To.Main
        Dim find As Func(Of String, Control) = Function(name) f.Controls.Find(name, True)(0)
        Dim bar As ProgressBar = CType(find("ProgressBar1"), ProgressBar)
        AddHandler find("lblStatus").TextChanged, Sub(sender, e) Console.WriteLine(CType(sender, Control).Text & " (" & bar.Value & "%)")
        AddHandler find("lblStatus").TextChanged, Sub(sender, e) If CType(sender, Control).Text = "Status: Error..." Then CType(find("btnClose"), Button).PerformClick()
        f.Show()
        While Not find("btnUpdate").Enabled
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        If args.Length > 1 Then Net.WebRequest.DefaultWebProxy = New Net.WebProxy(args(1))
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x IsNot f AndAlso x.Visible)
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                                   Dim save As FileDialog = CType(dialog.GetType.GetField("owner", flags).GetValue(dialog), FileDialog)
                                   Console.WriteLine("suggested: " & save.FileName)
                                   CType(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(save), ComboBox).Text = args(0)
                                   CType(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(save), Button).PerformClick()
                               End Sub
        timer.Start()
        CType(find("btnUpdate"), Button).PerformClick()
        Application.Run(f)
    End Sub
End Module
