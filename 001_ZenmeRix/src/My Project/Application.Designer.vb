Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ZenmeRix.frmMain
        End Sub
    End Class
End Namespace
