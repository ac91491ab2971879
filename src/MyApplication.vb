Namespace My
    Partial Friend Class MyApplication
        ' The main window opens first; the other modules reach it as frmTorreRioTop.
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TorreRio.frmTorreRioTop
        End Sub
    End Class
End Namespace
