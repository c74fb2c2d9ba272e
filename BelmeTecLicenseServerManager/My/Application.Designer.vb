Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.BelmeTec_License_Server_Manager.Form1
        End Sub
    End Class
End Namespace
