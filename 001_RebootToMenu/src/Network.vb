' Talks to a service on localhost TCP port 8091 using short text commands, and each call opens its
' own socket and closes it afterward. GetOperatingSystems sends "collect" and turns the XML reply
' into a GetOSystems. SendSettings sends "set", waits for an acknowledgement, then sends the
' serialized GetOSystems. RebootSystem sends "rbt". ToXml, FromXml and the UTF-8 helpers move data
' between objects, text and bytes.
Imports System.IO
Imports System.Text
Imports System.Net.Sockets
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO.Compression

Public Class Network
    Private sep As String = Environment.NewLine & "======SFRebootServices======" & Environment.NewLine

    ''' <summary>
    ''' The message shape used in both directions: root SFRebootTo holding MachineName and a BCDData
    ''' array of OperatingSystem entries.
    ''' </summary>
    <XmlRoot("SFRebootTo")>
    Public Class GetOSystems
        <XmlElement("MachineName")>
        Public MachineName As String = Environment.MachineName
        <XmlArray("BCDData")>
        Public osList As New List(Of OperatingSystem)
    End Class

    Public Function GetOperatingSystems() As GetOSystems

        Dim nc As Socket = New Socket(SocketType.Stream, ProtocolType.Tcp)
        nc.Connect("localhost", 8091)
        nc.Send(ToBytes("collect"))
        ' A VB array bound is the last index, so the buffer holds ReceiveBufferSize + 1 bytes.
        Dim buffer(nc.ReceiveBufferSize) As Byte
        ' The reply may come in several parts: it is read until its root ends or the service closes.
        Dim reply As New MemoryStream
        Dim count As Integer
        Do
            count = nc.Receive(buffer)
            reply.Write(buffer, 0, count)
        Loop Until count = 0 OrElse BytesToString(reply.ToArray).Contains("</SFRebootTo>")
        nc.Close()
        Dim resp As String = BytesToString(reply.ToArray).Trim()
        Return FromXml(resp)
    End Function

    ''' <summary>
    ''' Returns the service's final reply text, or "ERROR" when the first reply to "set" lacks "ok".
    ''' </summary>
    Public Function SendSettings(ByVal settings As GetOSystems) As String
        Dim settingsXml As String = ToXml(settings)
        Dim nc As Socket = New Socket(SocketType.Stream, ProtocolType.Tcp)
        nc.Connect("localhost", 8091)
        nc.Send(ToBytes("set"))
        Dim buffer(nc.ReceiveBufferSize) As Byte
        nc.Receive(buffer)
        Dim resp As String = BytesToString(buffer).Trim()
        ' This is a case-insensitive substring test, so "OK" and "ok" followed by a newline both
        ' pass.
        If resp.ToLower.Contains("ok") Then
            nc.Send(ToBytes(settingsXml))
            buffer = New Byte(nc.ReceiveBufferSize) {}
            Dim count As Integer = nc.Receive(buffer)
            nc.Close()
            ' Only the count bytes actually received are decoded, and the result comes from this
            ' one Receive call.
            Return Encoding.UTF8.GetString(buffer, 0, count)
        End If
        nc.Close()
        Return "ERROR"
    End Function

    ''' <summary>
    ''' Sends the command without waiting for a reply. With no return type declared, the function
    ''' returns Nothing as Object.
    ''' </summary>
    Public Function RebootSystem()
        Dim nc As Socket = New Socket(SocketType.Stream, ProtocolType.Tcp)
        nc.Connect("localhost", 8091)
        nc.Send(ToBytes("rbt"))
        nc.Close()
    End Function

    ''' <summary>
    ''' Returns the XmlSerializer output as UTF-8 text.
    ''' </summary>
    Private Function ToXml(ByVal oSystems As GetOSystems) As String
        Dim stream As MemoryStream = New MemoryStream()
        Dim serialize As XmlSerializer = New XmlSerializer(oSystems.GetType())
        serialize.Serialize(stream, oSystems)
        Dim outputString As String = Encoding.UTF8.GetString(stream.ToArray())
        stream.Close()
        Return outputString
    End Function

    Private Function FromXml(ByVal xml As String) As GetOSystems
        Dim stream As MemoryStream = New MemoryStream()
        Dim resp() As Byte = Encoding.UTF8.GetBytes(xml)
        stream.Write(resp, 0, resp.Length)
        ' Rewinds the stream after writing; otherwise Deserialize would start reading at the end.
        stream.Seek(0, SeekOrigin.Begin)
        Dim ser As XmlSerializer = New XmlSerializer(GetType(GetOSystems))
        Return DirectCast(ser.Deserialize(stream), GetOSystems)
    End Function

    Private Function ToBytes(ByVal input As String) As Byte()
        Return Encoding.UTF8.GetBytes(input)
    End Function

    Private Function BytesToString(ByVal input As Byte()) As String
        Return Encoding.UTF8.GetString(input)
    End Function

    ''' <summary>
    ''' Gzips the bytes and returns them as Base64 text; DecompressResource reverses this.
    ''' </summary>
    Private Function CompressTag(ByVal input As Byte()) As String
        Dim output As Byte() = Nothing
        Dim ms As MemoryStream = New MemoryStream
        Dim gz As GZipStream = New GZipStream(ms, CompressionMode.Compress)

        gz.Write(input, 0, input.Length)
        ' The GZipStream is closed before ToArray so that the gzip trailer is written into ms.
        gz.Close()

        output = ms.ToArray()

        ms.Close()
        Return Convert.ToBase64String(output)
    End Function

    Private Shared Function DecompressResource(ByVal base64 As String) As Byte()
        Dim output As Byte() = Nothing
        Try
            Dim bytesToDecompress As Byte() = Convert.FromBase64String(base64)
            Dim tmp(512) As Byte
            Dim stream As MemoryStream = New MemoryStream(bytesToDecompress)
            Dim Compress As GZipStream = New GZipStream(stream, CompressionMode.Decompress)
            Dim decompressedStream As MemoryStream = New MemoryStream
            Dim bytesReadfromStream As Integer = 0

            ' Reads at most 512 bytes per pass (tmp has 513 elements). InlineAssignHelper stores
            ' the count inside the condition, and the loop ends when Read returns 0.
            While InlineAssignHelper(bytesReadfromStream, Compress.Read(tmp, 0, tmp.Length - 1)) >= 1
                decompressedStream.Write(tmp, 0, bytesReadfromStream)
            End While
            Compress.Close()
            stream.Close()
            output = decompressedStream.ToArray
        Catch ex As Exception
            ' On any failure the exception text is shown, and the function returns Nothing.
            MsgBox(ex.ToString)
        Finally
        End Try
        Return output
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

End Class
