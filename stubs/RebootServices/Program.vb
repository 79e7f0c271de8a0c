' The RebootServices stand-in program: the local reboot service (RebootService.vb) and the web
' servers (WebServer.vb) that Reboot-To talks to, on 127.0.0.1.
Imports System.IO
Imports System.Threading

Module Program
    ''' <summary>
    ''' Starts the reboot service and the web servers; with the argument "web", the web servers only.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        If Not args.Contains("web") Then
            Dim service As New RebootService(Path.Combine(folder, "RebootServices.xml"))
            service.Start()
            Console.WriteLine("Reboot service stand-in on 127.0.0.1:8091")
        End If
        Dim web As New WebServer(folder)
        web.Start()
        Console.WriteLine("Web server stand-in on 127.0.0.1:8092")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
