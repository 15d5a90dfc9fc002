Namespace My

    'The application framework's start: TTManager is the main form.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TTManager.TTManager
        End Sub
    End Class
End Namespace
