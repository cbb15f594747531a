''' <summary>
''' Holds one shared Long constant, vbTime, with the value 1000.
''' </summary>
Friend Module BRATELIOCommandLineConsts
    Public Const vbTime As Long = 1000L
End Module
