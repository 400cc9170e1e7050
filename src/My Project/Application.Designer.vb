Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SEExport.SEExport
        End Sub
    End Class
End Namespace
