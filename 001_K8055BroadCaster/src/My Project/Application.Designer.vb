Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.K8055BroadCaster.frmMain
        End Sub
    End Class
End Namespace
