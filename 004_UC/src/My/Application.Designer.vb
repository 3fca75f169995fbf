Option Strict On
Option Explicit On

Namespace My

    'The compiler supplies the rest of MyApplication (MyType WindowsForms): Form1 is the main form
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.UC.Form1
        End Sub
    End Class
End Namespace
