Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.RemoteOnOff.FmOnOff
        End Sub

    End Class
End Namespace
