Namespace My
    ' The start: Form1 is the main form of My.Application.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.JK_OPT_MT940_ING2KB.Form1
        End Sub
    End Class
End Namespace
