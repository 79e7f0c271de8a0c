' Stand-in for the Reboot-To setup program that the updater downloads and starts. It prints the
' arguments it was started with, appends them to Setup.log beside it, and ends.
Imports System.IO

Module Setup
    Sub Main(ByVal args() As String)
        Dim line As String = String.Join(" ", args)
        Console.WriteLine("Setup stand-in started with: " & line)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Setup.log"), DateTime.Now.ToString("s") & " " & line & Environment.NewLine)
    End Sub
End Module
