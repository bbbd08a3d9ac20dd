' Records unhandled application exceptions, message then stack trace, in the PSDebug log.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            ' Append writes nothing unless InitDebug has enabled debugging.
            PSDebug.Append("Unhandled Exception: " & Environment.NewLine & e.Exception.Message & Environment.NewLine & e.Exception.StackTrace)
        End Sub

    End Class

End Namespace
