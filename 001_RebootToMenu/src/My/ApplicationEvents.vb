Namespace My

    ' The following events are available for MyApplication:
    '
    ' UnhandledException: Raised if the application encounters an unhandled exception.
    Partial Friend Class MyApplication

        ''' <summary>
        ''' An error the program does not handle goes to ErrorDialog under code 900, for which the
        ''' dialog offers to send a report.
        ''' </summary>
        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            Using dlg As New ErrorDialog
                dlg.errstr = e.Exception.Message
                dlg.err = 900
                dlg.ex = e.Exception
                dlg.ShowDialog()
            End Using
        End Sub

    End Class

End Namespace
