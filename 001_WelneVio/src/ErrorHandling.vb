''' <summary>
''' Declares four public subs, each taking one Exception and returning nothing.
''' </summary>
Module ErrorHandling
    Public Sub LogError(e As Exception)

    End Sub
    Public Sub ShowError(e As Exception)

    End Sub
    Public Sub LogErrorToText(e As Exception)

    End Sub
    Public Sub LogErrorToDatabase(e As Exception)

    End Sub
End Module
