''' <summary>
''' Dialog whose OK button closes it with DialogResult.OK.
''' </summary>
Public Class FHelp

    Private Sub BOK_Click(sender As Object, e As EventArgs) Handles BOK.Click
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
