''' <summary>
''' Writes the current My.Settings values to storage when Save is clicked, then closes the form.
''' </summary>
Public Class FConfig

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        My.Settings.Save()
        Me.Close()
    End Sub

End Class
