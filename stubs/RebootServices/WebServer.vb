' Stand-in for the web servers that Reboot-To talks to, on 127.0.0.1:8092: the error report
' uploader (/ErrorReports/ReportUploader.php) and the update server (/download.php, which answers
' ?version=SFRT with version.txt and ?file=SFRT with the setup stand-in, Setup.exe). A request may
' come straight or through a proxy, with the whole address in its request line; one for https comes
' through the proxy's tunnel (CONNECT), which is answered with TLS under updates.example.pfx.
' Reports are saved under ErrorReports beside it.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' Handles one request per connection and always answers with Connection: close and a
''' Content-Length. Anything other than the two known paths, or a download.php query without a
''' matching pair, gets 404. An upload whose program query value is not in KnownPrograms is not
''' saved and gets a 200 reply naming the unknown program. A saved report is named from the program
''' and the local time to the millisecond.
''' </summary>
Public Class WebServer
    Inherits LoopbackServer
    Private Shared ReadOnly KnownPrograms() As String = {"RebootTo"}
    Private ReadOnly folder As String

    Public Sub New(ByVal folder As String)
        MyBase.New(8092)
        Me.folder = folder
    End Sub

    Protected Overrides Sub Handle(ByVal client As TcpClient)
        Dim stream As Stream = client.GetStream
        Dim head() As String = ReadHead(stream).Split({vbCrLf}, StringSplitOptions.None)
        Dim request() As String = head(0).Split(" "c)
        If request(0) = "CONNECT" Then
            Console.WriteLine(request(0) & " " & request(1))
            Send(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
            Dim tls As New SslStream(stream)
            tls.AuthenticateAsServer(New X509Certificate2(Path.Combine(folder, "updates.example.pfx")))
            stream = tls
            head = ReadHead(stream).Split({vbCrLf}, StringSplitOptions.None)
            request = head(0).Split(" "c)
        End If
        Dim target As New Uri(New Uri("http://127.0.0.1:8092"), request(1))
        Dim length As Integer = 0
        For Each line As String In head
            If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15).Trim)
            If line.Equals("Expect: 100-continue", StringComparison.OrdinalIgnoreCase) Then Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        Next
        Dim body(length - 1) As Byte
        Dim read As Integer = 0
        While read < length
            read += stream.Read(body, read, length - read)
        End While
        Console.WriteLine(request(0) & " " & target.PathAndQuery)
        Dim query As Dictionary(Of String, String) = ParseForm(target.Query.TrimStart("?"c))
        Dim answer() As Byte = Nothing
        Select Case target.AbsolutePath
            Case "/ErrorReports/ReportUploader.php"
                answer = Encoding.UTF8.GetBytes(SaveReport(query, ParseForm(Encoding.UTF8.GetString(body))))
            Case "/download.php"
                If query.Contains(New KeyValuePair(Of String, String)("version", "SFRT")) Then answer = File.ReadAllBytes(Path.Combine(folder, "version.txt"))
                If query.Contains(New KeyValuePair(Of String, String)("file", "SFRT")) Then answer = File.ReadAllBytes(Path.Combine(folder, "Setup.exe"))
        End Select
        If answer Is Nothing Then
            Reply(stream, "404 Not Found", Encoding.UTF8.GetBytes("Not found"))
        Else
            Reply(stream, "200 OK", answer)
        End If
    End Sub

    Private Function SaveReport(ByVal query As Dictionary(Of String, String), ByVal form As Dictionary(Of String, String)) As String
        Dim program As String = If(query.ContainsKey("program"), query("program"), "")
        If Not KnownPrograms.Contains(program) Then
            Return "Unknown program: " & program
        End If
        Dim reports As String = Path.Combine(folder, "ErrorReports")
        Directory.CreateDirectory(reports)
        Dim file As String = Path.Combine(reports, program & "-" & DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") & ".txt")
        IO.File.WriteAllText(file, form("report"))
        Dim reply As String = "Report saved as " & Path.GetFileName(file) & " (" & New FileInfo(file).Length & " bytes)."
        Console.WriteLine(reply)
        Return reply
    End Function

    Private Shared Function ReadHead(ByVal stream As Stream) As String
        Dim head As New StringBuilder
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Exit Do
            head.Append(ChrW(b))
        Loop Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
        Return head.ToString
    End Function

    Private Shared Function ParseForm(ByVal text As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        For Each pair As String In text.Split("&"c)
            Dim parts() As String = pair.Split({"="c}, 2)
            If parts.Length = 2 Then
                values(Uri.UnescapeDataString(parts(0).Replace("+", " "))) = Uri.UnescapeDataString(parts(1).Replace("+", " "))
            End If
        Next
        Return values
    End Function

    Private Shared Sub Send(ByVal stream As Stream, ByVal text As String)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Sub Reply(ByVal stream As Stream, ByVal status As String, ByVal body() As Byte)
        Send(stream, "HTTP/1.1 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(body, 0, body.Length)
    End Sub
End Class
