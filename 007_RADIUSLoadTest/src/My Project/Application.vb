Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' Opens MainForm's default instance as the application's startup window at launch.
            Me.MainForm = Global.RADIUS_Load_Test.MainForm
        End Sub
    End Class
End Namespace
