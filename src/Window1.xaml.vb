Public Class Window1

    ''' <summary>
    ''' The main window shows this same instance on every Credits double-click, and a closed
    ''' window cannot be shown again, so closing only hides it. The application's own shutdown
    ''' ignores the cancel and closes it.
    ''' </summary>
    Private Sub Window1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Hide()
    End Sub

End Class
