Namespace My
    ' The VB application framework's start: Form1 is the main window, and the application ends
    ' when it closes.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Bury_Treasure.Form1
        End Sub
    End Class
End Namespace
