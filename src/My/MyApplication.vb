Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' Makes frmExternalQueryRunner the form the application starts with.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New frmExternalQueryRunner
        End Sub
    End Class
End Namespace
