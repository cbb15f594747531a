''' <summary>
''' Pairs an object name with a string-keyed dictionary of Privileg entries.
''' </summary>
Public Class ObjCollPriv

    Public m_ObjName As String
    Public m_Coll As Dictionary(Of String, Privileg)

End Class
