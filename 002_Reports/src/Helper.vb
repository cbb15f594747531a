''' <summary>
''' Returns a file name's extension, dot included, in upper case.
''' </summary>
Module Helper

    Function GetExtension(ByVal fileName As String) As String
        Return (Right(fileName, fileName.Length - fileName.LastIndexOf(".", System.StringComparison.Ordinal))).ToUpper
    End Function

End Module
