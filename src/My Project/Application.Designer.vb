Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Wuchtbock.MainForm
        End Sub
    End Class
End Namespace
