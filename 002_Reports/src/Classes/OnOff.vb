Namespace Classes
''' <summary>
''' The on/off state of a filter (CFilter.OnOff): Off = no checkbox, the filter always applies;
''' OnWithoutSQL = checkbox unchecked; OnWithSQL = checkbox checked.
''' </summary>
Public Enum OnOff As Integer
    Off = 0
    OnWithoutSQL = 1
    OnWithSQL = 2
End Enum
End Namespace
