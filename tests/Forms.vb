Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers for driving the programs' forms from a test: the UI thread's messages are pumped
''' while waiting, as the program's own message loop would. The stand-ins run in this process and
''' print what they handle into Log.
''' </summary>
Public Module Forms
    Private ReadOnly output As New StringWriter
    Private service As RebootServices.RebootService

    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    Public ReadOnly Property Log As String
        Get
            SyncLock output
                Return output.ToString
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' (Re)starts the reboot service stand-in on 8091 with a fresh state from the data file.
    ''' </summary>
    Public Sub StartService(Optional ByVal dataFile As String = "RebootServices.xml")
        StopService()
        Console.SetOut(TextWriter.Synchronized(output))
        SyncLock output
            output.GetStringBuilder.Clear()
        End SyncLock
        service = New RebootServices.RebootService(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dataFile))
        service.Start()
    End Sub

    Public Sub StopService()
        If service IsNot Nothing Then service.Stop()
        service = Nothing
    End Sub

    Public Sub SetRegistryValue(ByVal name As String, ByVal value As Object)
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\System Functions\Reboot-To", name, value)
    End Sub
End Module
