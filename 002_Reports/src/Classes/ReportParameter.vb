' Holds report options with defaults and fills them in GetFromCfg from a SWBLCCfgReader,
' optionally starting from another ReportParameter. The copy is applied first, and configuration
' values are then read in order: the global or metadata section, then SCHEDULER, then LOOP. A
' configuration value replaces the current one only when it is non-empty, so blank keys keep the
' default or copied value. The scheduler save path falls back to a folder under the common
' application data path when nothing supplies it.
Imports CyveDex
Imports CyveDex.SWBLCCfgReader

Namespace Classes
Public Class ReportParameter


    ''' <summary>
    ''' Nullable flags, where Nothing means no value was supplied. LoadLayout can be set by a copy
    ''' or the config, while OnlyViewItems and ViewItemsSort are set only from the config.
    ''' </summary>
    Public Property LoadLayout As Boolean? = Nothing

    Public Property OnlyViewItems As Boolean? = Nothing

    Public Property ViewItemsSort As Boolean? = Nothing


    Public Property ShowDBFieldnames As Boolean = False

    Public Property SchedulerSavePath As String = ""

    Public Property SchedulerSaveFilename As String = ""

    Public Property SchedulerSendEmpty As Boolean = True

    Public Property SchedulerSaveEmpty As Boolean = True

    Public Property SchedulerMailHeader As String = "Automated report"

    Public Property SchedulerMailBody As String = "Automated report"


    ''' <summary>
    ''' LoopSavePath has no fallback, unlike SchedulerSavePath, so it stays "" unless a copy or the
    ''' LOOP section supplies it.
    ''' </summary>
    Public Property LoopSavePath As String = ""

    Public Property LoopSaveFilename As String = ""

    Public Property LoopSendEmpty As Boolean = True

    Public Property LoopSaveEmpty As Boolean = True

    Public Property LoopMailHeader As String = "Automated report"

    Public Property LoopMailBody As String = "Automated report"

    Public Property LoopFallbackMail As String = ""


    ''' <summary>
    ''' Copies from copyrp first so that configuration values read afterwards take precedence.
    ''' OnlyViewItems and ViewItemsSort are not copied and keep their current values unless the
    ''' config sets them.
    ''' </summary>
    Public Sub GetFromCfg(ByRef cfg As SWBLCCfgReader, Optional ByRef copyrp As ReportParameter = Nothing)
        ' Prefers a "Metadaten" section when the file has one and otherwise reads the same keys
        ' from "Globals".
        Dim section = "Globals"
        If cfg.SectionExists("Metadaten") Then
            section = "Metadaten"
        End If

        If copyrp IsNot Nothing Then
            LoadLayout = copyrp.LoadLayout
            ShowDBFieldnames = copyrp.ShowDBFieldnames

            SchedulerSavePath = copyrp.SchedulerSavePath
            SchedulerSaveFilename = copyrp.SchedulerSaveFilename
            SchedulerMailHeader = copyrp.SchedulerMailHeader
            SchedulerMailBody = copyrp.SchedulerMailBody
            SchedulerSendEmpty = copyrp.SchedulerSendEmpty
            SchedulerSaveEmpty = copyrp.SchedulerSaveEmpty

            LoopSavePath = copyrp.LoopSavePath
            LoopSaveFilename = copyrp.LoopSaveFilename
            LoopMailHeader = copyrp.LoopMailHeader
            LoopMailBody = copyrp.LoopMailBody
            LoopFallbackMail = copyrp.LoopFallbackMail
            LoopSendEmpty = copyrp.LoopSendEmpty
            LoopSaveEmpty = copyrp.LoopSaveEmpty
        End If

        ' GetSection acts as a condition here, and the GetValue calls inside read keys from the
        ' section it selects; a missing section skips the whole block.
        If cfg.GetSection(section) Then
            ' An empty result leaves the earlier value untouched. Non-empty text is turned into a
            ' Boolean by IsYesOrTrue.
            If cfg.GetValue("LOADLAYOUTS") <> "" Then
                LoadLayout = IsYesOrTrue(cfg.GetValue("LOADLAYOUTS"))
            End If
            If cfg.GetValue("SHOWDBFIELDNAMES") <> "" Then
                ShowDBFieldnames = IsYesOrTrue(cfg.GetValue("SHOWDBFIELDNAMES"))
            End If
            If cfg.GetValue("ONLYVIEWITEMS") <> "" Then
                OnlyViewItems = IsYesOrTrue(cfg.GetValue("ONLYVIEWITEMS"))
            End If
            If cfg.GetValue("VIEWITEMSSORT") <> "" Then
                ViewItemsSort = IsYesOrTrue(cfg.GetValue("VIEWITEMSSORT"))
            End If
        End If

        If cfg.GetSection("SCHEDULER") Then
            If cfg.GetValue("SAVEPATH") <> "" Then
                SchedulerSavePath = cfg.GetValue("SAVEPATH")
                ' Removes one trailing backslash, so "C:\Reports\" becomes "C:\Reports", while
                ' "C:\Reports\\" becomes "C:\Reports\".
                If Right(SchedulerSavePath, 1) = "\" Then
                    SchedulerSavePath = Left(SchedulerSavePath, Len(SchedulerSavePath) - 1)
                End If
            End If
            If cfg.GetValue("SaveFilename") <> "" Then
                SchedulerSaveFilename = cfg.GetValue("SaveFilename")
            End If
            If cfg.GetValue("MAILHEADER") <> "" Then
                SchedulerMailHeader = cfg.GetValue("MAILHEADER")
            End If
            If cfg.GetValue("MAILBODY") <> "" Then
                SchedulerMailBody = cfg.GetValue("MAILBODY")
            End If
            If cfg.GetValue("SENDEMPTY") <> "" Then
                SchedulerSendEmpty = IsYesOrTrue(cfg.GetValue("SENDEMPTY"))
            End If
            If cfg.GetValue("SAVEEMPTY") <> "" Then
                SchedulerSaveEmpty = IsYesOrTrue(cfg.GetValue("SAVEEMPTY"))
            End If
        End If

        ' Applies when neither the copy nor SCHEDULER set a path, giving
        ' Path.Combine(CommonAppDataPath, "SchedulerReports").
        If SchedulerSavePath = "" Then
            SchedulerSavePath = System.IO.Path.Combine(Application.CommonAppDataPath, "SchedulerReports")
        End If

        ' The LOOP section reuses the same key names as SCHEDULER, but its values go only into the
        ' Loop properties.
        If cfg.GetSection("LOOP") Then
            If cfg.GetValue("SAVEPATH") <> "" Then
                LoopSavePath = cfg.GetValue("SAVEPATH")
                ' Uses the same single trailing-backslash trim as the scheduler path.
                If Right(LoopSavePath, 1) = "\" Then
                    LoopSavePath = Left(LoopSavePath, Len(LoopSavePath) - 1)
                End If
            End If
            If cfg.GetValue("SaveFilename") <> "" Then
                LoopSaveFilename = cfg.GetValue("SaveFilename")
            End If
            If cfg.GetValue("MAILHEADER") <> "" Then
                LoopMailHeader = cfg.GetValue("MAILHEADER")
            End If
            If cfg.GetValue("MAILBODY") <> "" Then
                LoopMailBody = cfg.GetValue("MAILBODY")
            End If
            If cfg.GetValue("FALLBACKMAIL") <> "" Then
                LoopFallbackMail = cfg.GetValue("FALLBACKMAIL")
            End If
            If cfg.GetValue("SENDEMPTY") <> "" Then
                LoopSendEmpty = IsYesOrTrue(cfg.GetValue("SENDEMPTY"))
            End If
            If cfg.GetValue("SAVEEMPTY") <> "" Then
                LoopSaveEmpty = IsYesOrTrue(cfg.GetValue("SAVEEMPTY"))
            End If
        End If

        If SchedulerSavePath = "" Then
            SchedulerSavePath = System.IO.Path.Combine(Application.CommonAppDataPath, "SchedulerReports")
        End If
    End Sub


End Class

End Namespace
