Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SELDANOR.GPP1.Common.EncoderCal.Form1
        End Sub
    End Class
End Namespace
