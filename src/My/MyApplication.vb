Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' The form's default instance, the same object that Scan reaches through
            ' Main.UpdateProgressBar.
            Me.MainForm = Global.RalreVia.Main
        End Sub

        Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
            My.Settings.Save()
        End Sub
    End Class
End Namespace
