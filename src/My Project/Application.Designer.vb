Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global._3x3gyaku_gyouretsu.Form1
        End Sub
    End Class
End Namespace
