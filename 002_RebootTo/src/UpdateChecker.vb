Imports System.Net
Imports System.IO

Public NotInheritable Class UpdateChecker

    ''' <summary>
    ''' Returns the whole response body as the version text, or the literal "error" with the
    ''' exception in except; callers tell the two cases apart only by that string.
    ''' </summary>
    Public Shared Function CheckSoftwareVersions(ByRef except As Exception) As String
        Dim versionNumber As String = ""
        Dim versionUrl As String = "https://updates.example/download.php?version=SFRT"
        Try
            Dim request As HttpWebRequest = HttpWebRequest.Create(versionUrl)
            Dim response As WebResponse = request.GetResponse()
            ' Disposing the reader also closes the response stream.
            Using reader As StreamReader = New StreamReader(response.GetResponseStream)
                versionNumber = reader.ReadToEnd
            End Using
        Catch ex As Exception
            except = ex
            versionNumber = "error"
        End Try
        Return versionNumber
    End Function

    Public Shared Function DownloadNewerVersion() As Byte()
        Return DownloadBinaryData("https://updates.example/download.php?file=SFRT")
    End Function

    ''' <summary>
    ''' Only a strictly greater server number counts as newer, so equal versions, such as 2.3 and
    ''' 2.3, give False.
    ''' </summary>
    Public Shared Function IsNewer(current As Double, server As Double) As Boolean
        If current < server Then
            Return True
        ElseIf current > server Then
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads the whole response into memory in chunks and returns its bytes; any exception is
    ''' swallowed and Nothing is returned instead.
    ''' </summary>
    Public Shared Function DownloadBinaryData(URL As String) As Byte()

        Dim HttpWResp As HttpWebResponse = Nothing
        Try

            ' Setup HTTP response and request for download
            HttpWResp = HttpWebRequest.Create(URL).GetResponse()
            Dim ResponseStream As Stream = HttpWResp.GetResponseStream()
            ' VB array bounds are inclusive, so this allocates 4097 bytes, of which each read
            ' fills at most 4096.
            Dim buffer As Byte() = New Byte(4096) {}

            ' Read the bytes
            Dim bytesRead As Integer
            Dim tempStream As New MemoryStream
            Do
                ' Read returns 0 only at the end of the stream, which ends the loop.
                bytesRead = ResponseStream.Read(buffer, 0, 4096)
                If bytesRead > 0 Then
                    tempStream.Write(buffer, 0, bytesRead)
                End If
            Loop While bytesRead > 0

            HttpWResp.Close()
            ResponseStream.Close()

            ' Cleanup the memory stream
            Dim bArray As Byte() = tempStream.ToArray
            tempStream.Close()

            ' Return the stream bytes
            Return bArray
        Catch ex As Exception

        Finally
            ' Also closes the response when an exception skipped the Close call in the Try block.
            If HttpWResp IsNot Nothing Then HttpWResp.Close()
        End Try

        ' There was a problem if we made it here...
        Return Nothing

    End Function

End Class
