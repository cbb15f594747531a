''' <summary>
''' Terminates processes through WMI by querying Win32_Process and calling Terminate on each match.
''' BRATELIOTerminateExe matches the executable name and escapes backslash and single quote for the
''' WQL string literal. When usrname is not empty, it keeps only processes whose GetOwner user
''' equals it. BRATELIOTerminateExeByPID matches one process id, and both return True if Terminate
''' was called at least once.
''' </summary>
Public Module BRATELIOProcess

  ''' <summary>
  ''' Alle Prozesse mit dem Namen 'exename' werden geschossen,
  ''' die unter username laufen ("" d.h. alle)
  ''' </summary>
  Public Function BRATELIOTerminateExe(exename As String, usrname As String) As Boolean
    BRATELIOTerminateExe = False
    Dim pr As Object
    Dim safeName As String = exename.Replace("\", "\\").Replace("'", "\'")
    For Each pr In GetObject("winmgmts:").ExecQuery("Select Name from Win32_Process Where Name = '" & safeName & "'")
      If "" = usrname Then
        pr.Terminate()
        BRATELIOTerminateExe = True
      Else
        Dim un As String = ""
        pr.GetOwner(un)
        If un = usrname Then pr.Terminate() : BRATELIOTerminateExe = True
      End If
    Next

  End Function

  ''' <summary>
  ''' Processbeenden
  ''' </summary>
  Public Function BRATELIOTerminateExeByPID(pid As Long) As Boolean
    BRATELIOTerminateExeByPID = False
    For Each pr In GetObject("winmgmts:").ExecQuery("Select ProcessID from Win32_Process Where ProcessID = " & pid)
      pr.Terminate()
      BRATELIOTerminateExeByPID = True
    Next

  End Function

End Module
