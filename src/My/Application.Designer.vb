Namespace My
    ' The program's start: My.Application opens FRM_UPDATE as its main form.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.UPDATE_REST.FRM_UPDATE
        End Sub
    End Class
End Namespace
