Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.drameLor.FrmConfirming
        End Sub

    End Class

End Namespace
