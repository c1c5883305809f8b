Namespace My
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.LorraNor.LorraNorForm
        End Sub

    End Class
End Namespace
