''' <summary>
''' Pairs an object name with a string-keyed dictionary of Profil entries.
''' </summary>
Public Class ObjCollProf

    Public m_ObjName As String
    Public m_Coll As Dictionary(Of String, Profil)

End Class
