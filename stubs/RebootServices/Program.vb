Imports System.IO
Imports System.Threading

Module Program
    Sub Main()
        Dim service As New RebootService(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RebootServices.xml"))
        service.Start()
        Console.WriteLine("Reboot service stand-in on 127.0.0.1:8091")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
