Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global._0_ГЛР_DORRERA_24.frmMain
        End Sub

    End Class

End Namespace
