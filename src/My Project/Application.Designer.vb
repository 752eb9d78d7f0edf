Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.cyvaNix.Form1
        End Sub
    End Class
End Namespace
