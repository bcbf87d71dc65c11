Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GartaNex.FrmMain
        End Sub
    End Class
End Namespace
