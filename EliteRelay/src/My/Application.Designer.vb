Namespace My

    ' The application framework starts EliteRelay: FormMain, created through My.Forms, is the main
    ' form, so FormMain in other forms is this running window.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.EliteRelay.FormMain
        End Sub

    End Class

End Namespace
