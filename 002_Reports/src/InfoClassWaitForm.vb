''' <summary>
''' State shared between the thread that runs a query and the wait form's thread, which polls it
''' every 100 ms: texts to show, the abort request, the command to cancel and the close request.
''' </summary>
Public Class InfoClassWaitForm
    Public g_Headline As String = ""
    Public g_txt As String = ""
    Public m_AbortVisible As Boolean
    Public toFront As Boolean
    Public m_CancelAction As Boolean = False
    Public g_currentCommand As System.Data.SqlClient.SqlCommand
    Public g_CloseForm As Boolean
End Class
