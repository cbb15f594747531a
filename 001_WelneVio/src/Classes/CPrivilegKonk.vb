Namespace Classes
''' <summary>
''' A privilege a user holds: its row ID in T_KURS_UserPrivilegien and its name.
''' </summary>
Public Class CPrivilegKonk
    Public MDatasetId As Integer
    Public MBerechtigung As String = ""
End Class
End Namespace
