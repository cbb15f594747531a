Namespace Classes
''' <summary>
''' A leading privilege and the names of the privileges subordinate to it.
''' </summary>
Public Class CFührend
    Public M_Führend As String = ""
    Public M_Unterlegen As New Collection

    Public Sub Init(ByVal name As String)
        M_Führend = name
    End Sub
End Class
End Namespace
