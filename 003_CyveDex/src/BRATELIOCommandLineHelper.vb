''' <summary>
''' Reads named arguments such as "/Report:a.cfg;b.cfg" from a command line.
''' </summary>
Public Module BRATELIOCommandLineHelper
    ''' <summary>
    ''' True when one argument starts with prefix (case-insensitive); value then holds the text
    ''' after the prefix.
    ''' </summary>
    Public Function CheckArgs(ByVal args() As String, ByVal prefix As String, ByRef value As Object) As Boolean
        If args Is Nothing Then Return False
        For Each a As String In args
            If a IsNot Nothing AndAlso a.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                value = a.Substring(prefix.Length)
                Return True
            End If
        Next
        Return False
    End Function
End Module
