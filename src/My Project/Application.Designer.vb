Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.STMprogrammableSweepEditor.FormUI
        End Sub
    End Class
End Namespace
