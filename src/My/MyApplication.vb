' Reports an unhandled exception by showing its full text in a message box, then logging a crash
' note and the exception text.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            MessageBox.Show("Application crashed due to the following unhandled exception. " & e.Exception.ToString() & Environment.NewLine & "You may need to install .NET 2.0 or higher.")
            ' MessageBox.Show blocks, so these log entries are written only after the box closes.
            Me.Log.WriteEntry("An application crash ocurred")
            Me.Log.WriteEntry(e.Exception.ToString())
        End Sub

    End Class

End Namespace
