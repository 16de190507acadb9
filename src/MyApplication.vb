Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' FrmMain's default instance opens as the program's start-up window.
            Me.MainForm = Global.ZTool.My.Forms.FrmMain
        End Sub
    End Class
End Namespace
