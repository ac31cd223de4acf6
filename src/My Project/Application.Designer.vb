Namespace My
    ' Starts the program on Mainserver, the main window.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.CalbeNor.Mainserver
        End Sub
    End Class
End Namespace
