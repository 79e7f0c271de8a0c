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
    Private web As RebootServices.WebServer

    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' Runs action once condition holds, from the message loop that is running then (a modal
    ''' dialog's own loop included), so a test can answer the dialogs it opens.
    ''' </summary>
    Public Sub OnceTrue(ByVal condition As Func(Of Boolean), ByVal action As Action)
        Dim timer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   If condition() Then
                                       timer.Dispose()
                                       action()
                                   End If
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Ending the program (Application.Exit, or the error dialog's report) leaves quit messages that
    ''' end the next message loops. The ended program runs none, so after each test they are taken
    ''' with throwaway dialogs until one stays open.
    ''' </summary>
    Public Sub TakeQuitMessages()
        Dim quits As Boolean = True
        While quits
            Using f As New Form, timer As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler timer.Tick, Sub()
                                           quits = False
                                           timer.Stop()
                                           f.Close()
                                       End Sub
                timer.Start()
                f.ShowDialog()
            End Using
        End While
    End Sub

    Public Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible)
    End Function

    ''' <summary>
    ''' The next message box: its text goes to answer, and it is closed.
    ''' </summary>
    Public Sub WhenMessageBox(ByVal answer As Action(Of String))
        Dim box As Func(Of Form) = Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name = "MessageBoxForm" AndAlso f.Visible)
        OnceTrue(Function() box() IsNot Nothing,
                 Sub()
                     Dim f As Form = box()
                     answer(CStr(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                     f.Close()
                 End Sub)
    End Sub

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

    ''' <summary>
    ''' Starts the web servers' stand-in on 8092 once for the test run; reports go beside the tests.
    ''' </summary>
    Public Sub StartWeb()
        If web IsNot Nothing Then Return
        Console.SetOut(TextWriter.Synchronized(output))
        web = New RebootServices.WebServer(AppDomain.CurrentDomain.BaseDirectory)
        web.Start()
    End Sub

    Public Sub StopService()
        If service IsNot Nothing Then service.Stop()
        service = Nothing
    End Sub

    Public Const RebootToKey As String = "HKEY_CURRENT_USER\SOFTWARE\System Functions\Reboot-To"
    Public Const RunKey As String = "HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Run"

    Public Sub SetRegistryValue(ByVal name As String, ByVal value As Object)
        My.Computer.Registry.SetValue(RebootToKey, name, value)
    End Sub
End Module
