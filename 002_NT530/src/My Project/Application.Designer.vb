Namespace My

    ''' <summary>
    ''' My.Application starts the program with Form1 as its main form.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.NT530校时工具.Form1
        End Sub
    End Class
End Namespace
