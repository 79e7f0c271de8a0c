' Stand-in for the local reboot service that Reboot-To talks to on 127.0.0.1:8091. The real one
' is a Windows service that sets the next boot entry and reboots the machine; this one keeps the
' boot entries in memory, starting from RebootServices.xml beside it, and only prints a reboot
' request. One command per connection: collect, set (then the settings' XML) and rbt.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq

Public Class RebootService
    Inherits LoopbackServer
    Private state As XDocument

    Public Sub New(ByVal dataFile As String)
        MyBase.New(8091)
        state = XDocument.Load(dataFile)
        state.Root.Element("MachineName").Value = Environment.MachineName
    End Sub

    Protected Overrides Sub Handle(ByVal client As TcpClient)
        Dim s As Socket = client.Client
        s.ReceiveTimeout = 5000
        Dim command As String = Encoding.UTF8.GetString(Receive(s, Nothing)).Trim()
        Console.WriteLine("command: " & command)
        Select Case command
            Case "collect"
                s.Send(Encoding.UTF8.GetBytes(state.ToString()))
            Case "set"
                s.Send(Encoding.UTF8.GetBytes("ok"))
                Dim reply As String = Apply(XDocument.Load(New MemoryStream(Receive(s, "</SFRebootTo>"))))
                Console.WriteLine(reply)
                s.Send(Encoding.UTF8.GetBytes(reply & Environment.NewLine))
            Case "rbt"
                Dim os As XElement = Systems(state).FirstOrDefault(Function(x) CBool(x.Element("defaultOS")))
                If os Is Nothing Then
                    Console.WriteLine("reboot requested (no default entry)")
                Else
                    Console.WriteLine("reboot requested into " & CStr(os.Element("Name")) & " " & CStr(os.Element("GUID")))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Reads once, or until the text holds endMarker or the client stops sending.
    ''' </summary>
    Private Function Receive(ByVal s As Socket, ByVal endMarker As String) As Byte()
        Dim data As New MemoryStream
        Dim buffer(8191) As Byte
        Do
            Dim n As Integer = s.Receive(buffer)
            data.Write(buffer, 0, n)
            If n = 0 OrElse endMarker Is Nothing OrElse Encoding.UTF8.GetString(data.ToArray).Contains(endMarker) Then
                Return data.ToArray
            End If
        Loop
    End Function

    Private Shared Function Systems(ByVal doc As XDocument) As IEnumerable(Of XElement)
        Return doc.Root.Element("BCDData").Elements("OperatingSystem")
    End Function

    ''' <summary>
    ''' The known entry that the sent list flags becomes the one default.
    ''' </summary>
    Private Function Apply(ByVal sent As XDocument) As String
        Dim known As List(Of String) = Systems(state).Select(Function(x) CStr(x.Element("GUID"))).ToList
        Dim guid As String = Flagged(sent).FirstOrDefault(Function(g) known.Contains(g))
        If guid Is Nothing Then
            Return "not applied: the list flags no boot entry that this service knows"
        End If
        For Each os As XElement In Systems(state)
            os.Element("defaultOS").Value = If(CStr(os.Element("GUID")) = guid, "true", "false")
        Next
        Return "set complete: the default boot entry is " & guid
    End Function

    Private Shared Function Flagged(ByVal doc As XDocument) As List(Of String)
        Return Systems(doc).Where(Function(x) CBool(x.Element("defaultOS"))).Select(Function(x) CStr(x.Element("GUID"))).ToList
    End Function
End Class
