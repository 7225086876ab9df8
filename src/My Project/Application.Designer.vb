Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.seDirector_Updater.Main
        End Sub
    End Class
End Namespace
