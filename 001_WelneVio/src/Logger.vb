''' <summary>
''' Writes one tab-separated line per call to a text file named by date and user under the folder
''' given at construction. The file name is fixed in the constructor, so a logger kept past midnight
''' keeps writing to the first day's file. WriteLogEntry builds a timestamp, level, stack-trace
''' location, optional current object and message, creates the file if it is missing, then appends
''' through CyveDex.SWBLIOFuncs.AddTextToFile.
''' </summary>
Public Class Logger
    Dim LogPath As String
    Dim LogFile As String
    Dim logFQN As String

    Public currentObjekt As String

    Public Sub New(plogpath As String)
        LogPath = plogpath
        ' Month and day are zero-padded, so month 3 becomes "03".
        LogFile = Now.Year & ToTwoDigits(Now.Month.ToString) & ToTwoDigits(Now.Day.ToString) & "_" & Environment.UserName & " _IKSM_Log.txt"
        logFQN = IO.Path.Combine(LogPath, LogFile)
    End Sub

    Private Function ToTwoDigits(s As String) As String
        Dim r As String

        If s.Length = 1 Then
            r = "0" & s
        Else
            r = s
        End If

        ToTwoDigits = r

    End Function

    Public Sub WriteLogEntry(level As Integer, message As String, ex As System.Exception) 'level 0 = Error; 1 = warning, 2 = info)
        Dim logString As String
        Dim file As IO.FileStream

        logString = Now.ToLongTimeString

        Select Case level
            Case 0
                logString = logString & vbTab & "ERROR"
            Case 1
                logString = logString & vbTab & "WARNING"
            Case Else
                logString = logString & vbTab & "INFO"
        End Select

        ' ex must not be Nothing, since its StackTrace is read.
        logString = logString & vbTab & LocateErrorFileAndLine(ex) & vbTab

        If currentObjekt <> "" Then
            logString = logString & " -- " & currentObjekt & " -- "
        End If

        logString = logString & message

        If Not CyveDex.SWBLIOFuncs.FileExists(logFQN) Then

            file = IO.File.Create(logFQN)

            file.Close()
        End If

        CyveDex.SWBLIOFuncs.AddTextToFile(logString, logFQN, "")
    End Sub
    ''' <summary>
    ''' This gets the right most 'in path\file vb:linenumber into a variable as a string
    ''' </summary>
    ''' <param name="ex">This is the excpetion</param>
    ''' <returns>This is the roughly formatted error location string</returns>
    Private Function LocateErrorFileAndLine(ex As System.Exception) As String
        Dim r As String

        ' InStrRev returns 0 when " in " is absent, which counts as False.
        If InStrRev(ex.StackTrace, " in ") Then
            r = Right(ex.StackTrace, ex.StackTrace.Length - (InStrRev(ex.StackTrace, " in ") + 3))
        Else
            r = ""
        End If

        LocateErrorFileAndLine = r

    End Function


End Class
