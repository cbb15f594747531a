Namespace Classes
''' <summary>
''' One person in one OE (key: person number and OE id) with the privileges checked for
''' concurrency, CPrivilegKonk items keyed by privilege name.
''' </summary>
Public Class CUserKonk
    Public M_Key As String = ""
    Public M_Berechtigungen As New Collection

    Public Sub Init(ByVal key As String)
        M_Key = key
    End Sub
End Class
End Namespace
