''' <summary>
''' Small wrappers that return the current Windows user name, the same name in upper case, and the
''' id of the running process.
''' </summary>
Public Module BRATELIOEnvironment

  Public Function GetUserName() As String
    GetUserName = Environment.UserName
  End Function
  Public Function GetUserNameUCASE() As String
    GetUserNameUCASE = UCase(GetUserName())
  End Function
  Public Function GetCurrentProcessId() As Integer
    Return Process.GetCurrentProcess.Id
  End Function

End Module
