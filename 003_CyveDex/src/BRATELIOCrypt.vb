''' <summary>
''' AES (ECB) for "[C]"-encrypted config and statement texts. This build carries no cipher:
''' encrypted texts are not decoded, and the data files shipped with the program are plain text.
''' </summary>
Public Module BRATELIOCrypt
    Public Function AES_ECB(ByVal text As String, ByVal key As String, ByVal encrypt As Boolean) As String
        Throw New NotSupportedException("Verschlüsselte Texte ([C]) können von diesem Build nicht gelesen oder geschrieben werden.")
    End Function
End Module
