Public Module BRATELIODebug
  Public Enum DebType As Integer ' Typ eines Eintrags
    tERROR = 1 ' Fehler
    tINFO = 2 ' Info
    tDebug = 4 ' Nur für Debug
    tMail = 5 ' Mail
    tSystem = 6 ' vom System
    tToFileOnly = 7 ' nur in Datei schreiben

  End Enum
  ''' <summary>
  ''' Default logger; BRATELIOInit can replace it with a subclass that overrides DebugPrint.
  ''' </summary>
  Public G_Debug As New SWBLCDebug


  Public Class SWBLCDebug
    Public Overridable Sub DebugPrint(logtype As DebType, logtext As String)
      BRATELIOLogToFile(logtype, logtext)
    End Sub

  End Class
  Public Sub BRATELIODebugPrint(logtype As DebType, logtext As String)
    ' If G_Debug was set to Nothing, the entry is dropped silently.
    If G_Debug IsNot Nothing Then
      G_Debug.DebugPrint(logtype, logtext)
    End If

  End Sub


  ''' <summary>
  ''' Log - Einträge löschen
  ''' </summary>
  Public Sub BRATELIODeleteFileLog()
    If G_LogPfad <> "" Then
      Try
        ' Same path as BRATELIOLogToFile builds; errors such as a missing file are ignored.
        Kill(G_LogPfad & "\" & G_ProgramNameShort & "-Log-" & BRATELIOEnvironment.GetUserName() & ".txt")
      Catch ex As Exception

      End Try
    End If
  End Sub

  Public Sub BRATELIOLogToFile(logtype As DebType, str As String)
    Dim sList As String
    If G_LogEnabled Then
      If G_LogPfad <> "" Then
        ' One line: timestamp;type number;quoted text, e.g. tINFO puts 2 in the middle field.
        sList = Now & ";" & logtype & ";" & """" & str & """"
        AddTextToFile(sList, G_LogPfad & "\" & G_ProgramNameShort & "-Log-" & BRATELIOEnvironment.GetUserName() & ".txt", "")
      End If
    End If
  End Sub


  Public Function BRATELIOGetExceptionText(ex As Exception) As String
    Return String.Format("{0}" & vbCrLf & "Module: {1}" & vbCrLf & "Stack: {2}", ex.Message, ex.Source, ex.StackTrace)
  End Function


End Module
