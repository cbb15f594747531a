''' <summary>
''' A dialog window that closes itself when OK is clicked.
''' </summary>
Public Class BRATELIOForm_Hinweis

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
