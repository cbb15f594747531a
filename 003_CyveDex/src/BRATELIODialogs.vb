''' <summary>
''' Wraps message boxes for errors, information and questions so that callers need not check how the
''' program was started. ErrMsgBox and InfoBox log first through BRATELIODebugPrint when
''' doDebugPrint is set, then show nothing while G_StartedByScheduler is True. Long texts go to a
''' BRATELIOForm_Hinweis dialog whose OK caption comes from SWBLFMT0. Under the scheduler,
''' QuestionMsgBox returns a default chosen by the caller, so unattended runs never wait for input.
''' </summary>
Public Module BRATELIODialogs


  Public Sub ErrMsgBox(msg As String, Optional title As String = Nothing, Optional doDebugPrint As Boolean = True)
    ' Logging happens before the scheduler check, so scheduled runs still record the error.
    If doDebugPrint Then BRATELIODebugPrint(DebType.tERROR, msg)

    If Not G_StartedByScheduler Then
      If title Is Nothing Then
        title = G_ProgramNameLong
      End If

      ' Texts over 1024 characters go to the BRATELIOForm_Hinweis text box; exactly 1024 still uses
      ' MsgBox.
      If Len(msg) > 1024 Then
        Dim frmHinweis = New BRATELIOForm_Hinweis
        frmHinweis.btnOK.Text = SWBLFMT0("BRATELIO_1", "Libs")
        frmHinweis.Text = title
        frmHinweis.tbHinweis.Text = msg
        frmHinweis.ShowDialog()
      Else
        MsgBox(msg, MsgBoxStyle.Critical, title)
      End If

    End If
  End Sub

  ''' <summary>
  ''' Informationsbox anzeigen
  ''' check für G_StartedByScheduler
  ''' </summary>
  ''' <param name="msg">Inhalt der Info</param>
  ''' <param name="headline">Überschrift - Optional</param>
  Public Sub InfoBox(msg As String, Optional headline As String = "", Optional doDebugPrint As Boolean = True, Optional copyableText As Boolean = False)
    If doDebugPrint Then BRATELIODebugPrint(DebType.tINFO, msg)

    If Not G_StartedByScheduler Then
      If headline = "" Then
        ' The default headline is built from the globals set in BRATELIOInit. For example, version
        ' "2.1" with build 7 gives "Name 2.1 (Build: 7)", and build 0 leaves out the build part.
        headline = G_ProgramNameLong & " " & G_ProgramVersion & IIf(G_ProgramInternalVersion > 0, " (Build: " & G_ProgramInternalVersion & ")", "")
      End If

      ' The boundary differs from ErrMsgBox. Here a 1023-character text uses MsgBox, while 1024
      ' characters, or copyableText set to True, opens the text box form.
      If Len(msg) < 1024 And Not copyableText Then
        MsgBox(msg, MsgBoxStyle.OkOnly, headline)
      Else
        Dim frmHinweis = New BRATELIOForm_Hinweis
        frmHinweis.btnOK.Text = SWBLFMT0("BRATELIO_1", "Libs")
        frmHinweis.Text = headline
        frmHinweis.tbHinweis.Text = msg
        frmHinweis.ShowDialog()
      End If

    End If
  End Sub


  ''' <summary>
  ''' Fragenbox anzeigen
  ''' check für G_StartedByScheduler
  ''' </summary>
  ''' <param name="msg">Inhalt der Frage</param>
  ''' <param name="buttons">MsgBoxStyle Construct, Default = vbYesNo</param>
  ''' <param name="headline">Überschrift</param>
  ''' <param name="defaultMsgBoxResult">Rückgabewert, falls G_StartedByScheduler</param>
  ''' <returns>MsgBoxResult</returns>
  Public Function QuestionMsgBox(msg As String, Optional buttons As MsgBoxStyle = MsgBoxStyle.YesNo,
                                Optional headline As String = "",
                                Optional defaultMsgBoxResult As MsgBoxResult = MsgBoxResult.Yes) As MsgBoxResult

    ' No logging happens on this path, so scheduled answers leave no trace in the log.
    If G_StartedByScheduler Then
      Return defaultMsgBoxResult
    End If

    If headline = "" Then
      headline = G_ProgramNameLong & " " & G_ProgramVersion & IIf(G_ProgramInternalVersion > 0, " (Build: " & G_ProgramInternalVersion & ")", "")
    End If

    ' The result is the button the user pressed, passed straight through from MsgBox.
    Return MsgBox(msg, buttons, headline)

  End Function
End Module
