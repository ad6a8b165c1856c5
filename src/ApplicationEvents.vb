Namespace My

    Partial Friend Class MyApplication

        'A port that won't open or a value that isn't a number is shown, and the window goes on working
        Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            MsgBox(e.Exception.Message)
            e.ExitApplication = False
        End Sub
    End Class
End Namespace
