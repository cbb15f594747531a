''' <summary>
''' A progress window that centres itself on the screen when it loads.
''' </summary>
Public Class BRATELIOForm_Progress

    Private Sub cmdAbort_Click(sender As Object, e As EventArgs) Handles cmdAbort.Click

    End Sub

    Private Sub Form_Progress_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.CenterToScreen()
    End Sub
End Class
