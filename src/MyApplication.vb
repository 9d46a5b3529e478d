Namespace My
    ' The start: My.MyApplication (MyType WindowsForms) runs frmMain as the main window.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New frmMain()
        End Sub
    End Class
End Namespace
