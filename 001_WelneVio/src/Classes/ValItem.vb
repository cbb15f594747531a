Namespace Classes
''' <summary>
''' A pair of values, e.g. a staff id (MVal1) and its user ids joined by ", " (MVal2).
''' </summary>
Public Class ValItem
    Public Property MVal1 As String = ""
    Public Property MVal2 As String = ""
End Class
End Namespace
