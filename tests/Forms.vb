Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers for driving the programs' forms from a test: the UI thread's messages are pumped
''' while waiting, as the program's own message loop would.
''' </summary>
Public Module Forms
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return condition()
    End Function
End Module
