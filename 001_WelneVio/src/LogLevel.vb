''' <summary>
''' Level of a log entry (Logger.WriteLogEntry): 0 = error, 1 = warning, 2 = info.
''' </summary>
Public Enum LogLevel As Integer
    [Error] = 0
    Warning = 1
    Info = 2
End Enum
