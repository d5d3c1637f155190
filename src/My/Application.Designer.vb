Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Printer_Driver_Manager.frmMain
        End Sub
    End Class
End Namespace
