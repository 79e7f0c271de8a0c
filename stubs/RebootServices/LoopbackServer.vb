' Part of the RebootServices stand-in: accepts connections on 127.0.0.1 one after another and
' hands each to Handle, for the reboot service and the web servers.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public MustInherit Class LoopbackServer
    Private ReadOnly port As Integer
    Private listener As TcpListener

    Protected Sub New(ByVal port As Integer)
        Me.port = port
    End Sub

    Public Sub Start()
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub Serve()
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Exit Do
            End Try
            Using client
                Try
                    Handle(client)
                Catch ex As Exception
                    Console.WriteLine("error: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Protected MustOverride Sub Handle(ByVal client As TcpClient)
End Class
