' Builds one report definition, either from values passed to the two short constructors or by
' reading a UTF-8 config file in the third constructor, and later yields the final SQL through
' GetSelect. The file constructor reads scalar settings from a metadata section, then reads list
' settings section by section. It hands each filter line to AddFilterToList, which either creates
' CFilter objects or defers to the engine. GetSelect then splices the filter joins of the loaded
' filters into the Select text. The shared CReportEngine supplies string replacement, the filter
' path and form lookup, so it must be passed in before any of this runs.
Imports System.Windows.Forms
Imports DevExpress.XtraTreeList.Data
Imports CyveDex

Namespace Classes

    Public Class Report

        Public Property Name As String = ""

        Public Property Description As String = ""

        Public Property Filename As String = ""

        Public Property Id As Integer = 0

        ''' <summary>
        ''' Filters stays Nothing unless a constructor passes a list or the file has a Filter
        ''' section; GetSelect checks for Nothing before iterating.
        ''' </summary>
        Public Property Filters As List(Of CFilter) = Nothing

        Public Property PreSelect As String = ""

        Public Property PreFuncSelect As String = ""

        Public Property PreFilter As List(Of String)


        ''' <summary>
        ''' Holds the main query; it may contain the marker "--&lt;-FILTERJOIN", which GetSelect
        ''' replaces with the joins of the active filters.
        ''' </summary>
        Public Property SSelect As String = ""

        Public Property View As List(Of String) = Nothing

        Public Property Group As List(Of String) = Nothing

        Public Property Forms As List(Of Form) = Nothing

        Public Property PreFunctions As List(Of String) = Nothing

        Public Property PrePreFunctions As List(Of String) = Nothing

        ''' <summary>
        ''' When True, GetSelect drops the filter joins unless the engine's MustFillFilters is set.
        ''' </summary>
        Public Property Unfiltered As Boolean = False

        Public Property LoopSelect As String = ""

        Public Property ShowVarInSplash As String = ""

        Public Property SchedulerSendToField As String = ""

        ''' <summary>
        ''' The default "FOLDER" remains when neither the metadata section nor the LOOP section sets
        ''' SCHEDULERSAVETYPE.
        ''' </summary>
        Public Property SchedulerSaveType As String = "FOLDER"

        Public Property SchedulerSendTo As String = ""

        ''' <summary>
        ''' Filled from the report file in the file constructor, with the engine's own parameters
        ''' passed as the second argument.
        ''' </summary>
        Public m_ReportParameter As ReportParameter = New ReportParameter

        Dim m_ReportEngine As CReportEngine


        ''' <summary>
        ''' Sets only name, id and query; all list properties stay Nothing.
        ''' </summary>
        Sub New(name As String, id As Integer, sSelect As String, reportE As CReportEngine)

            m_ReportEngine = reportE
            Me.Name = name
            Me.Id = id
            Me.SSelect = sSelect

        End Sub

        Sub New(name As String, id As Integer, filters As List(Of CFilter), preSelect As String, sSelect As String, reportE As CReportEngine)

            m_ReportEngine = reportE
            Me.Name = name
            Me.Id = id
            Me.Filters = filters
            Me.PreSelect = preSelect
            Me.SSelect = sSelect

        End Sub


        ''' <summary>
        ''' An empty sPath returns right after the passed values are stored, so no file is read and
        ''' the empty-Select check at the end is skipped.
        ''' </summary>
        Sub New(reportname As String, reportid As Integer, sPath As String, reportE As CReportEngine, unfilteredReport As Boolean)

            Dim cfg As SWBLCCfgReader
            Dim isect As String

            m_ReportEngine = reportE

            Filename = sPath
            Unfiltered = unfilteredReport
            Id = reportid
            Name = reportname


            If sPath = "" Then
                Return
            End If

            ' A missing file raises error 513 with a translated message instead of returning a
            ' half-filled report.
            If Not SWBLIOFuncs.FileExists(sPath) Then
                Err.Raise(513, , BRATELIOTranslation.SWBLFMT1("ReportEngine_1", sPath, "Libs"))
            End If

            cfg = New SWBLCCfgReader(System.Text.Encoding.UTF8)
            ' The engine configures the reader before the report file is read into it.
            m_ReportEngine.GetCFGVars(cfg)

            'report filename
            cfg.GetCFG(sPath, False)

            ' A "Metadaten" section takes precedence over "Globals"; only one of the two is read.
            isect = "Globals"
            If (cfg.SectionExists("Metadaten")) Then
                isect = "Metadaten"
            End If

            m_ReportParameter.GetFromCfg(cfg, m_ReportEngine.m_ReportParameter)


            If (cfg.GetSection(isect)) Then


                ' Name, Description and ID go through the engine's ReplaceStrings, while the
                ' scheduler values below are taken verbatim; an ID that is not numeric after
                ' replacement makes CInt throw.
                If (cfg.GetValue("Name") <> "") Then
                    Name = m_ReportEngine.ReplaceStrings(cfg.GetValue("Name"), False)
                End If


                If (cfg.GetValue("Description") <> "") Then
                    Description = m_ReportEngine.ReplaceStrings(cfg.GetValue("Description"), False)
                End If

                If (cfg.GetValue("ID") <> "") Then
                    Id = CInt(m_ReportEngine.ReplaceStrings(cfg.GetValue("ID"), False))
                End If

                If (cfg.GetValue("SchedulerSendToField") <> "") Then
                    SchedulerSendToField = cfg.GetValue("SchedulerSendToField")
                End If

                If (cfg.GetValue("SCHEDULERSAVETYPE") <> "") Then
                    SchedulerSaveType = cfg.GetValue("SCHEDULERSAVETYPE")
                End If

                If (cfg.GetValue("SchedulerSendTo") <> "") Then
                    SchedulerSendTo = cfg.GetValue("SchedulerSendTo")
                End If

            End If

            ' This section is read after the metadata section, so its values for
            ' SchedulerSendToField and SCHEDULERSAVETYPE overwrite those set there.
            If (cfg.GetSection("LOOP")) Then

                If (cfg.GetValue("Select") <> "") Then
                    LoopSelect = cfg.GetValue("Select")
                End If

                If (cfg.GetValue("ShowVarInSplash") <> "") Then
                    ShowVarInSplash = cfg.GetValue("ShowVarInSplash")
                End If

                If (cfg.GetValue("SchedulerSendToField") <> "") Then
                    SchedulerSendToField = cfg.GetValue("SchedulerSendToField")
                End If

                If (cfg.GetValue("SCHEDULERSAVETYPE") <> "") Then
                    SchedulerSaveType = cfg.GetValue("SCHEDULERSAVETYPE")
                End If

            End If

            If (cfg.GetSection("Filter")) Then
                If IsNothing(Filters) Then
                    Filters = New List(Of CFilter)
                End If
                If (cfg.GetSectionCount > 0) Then

                    ' Section lines are 1-based; blank or whitespace-only lines are skipped, so
                    ' they produce no filter.
                    For i = 1 To cfg.GetSectionCount
                        If Trim(cfg.GetSectionLine(i)) <> "" Then
                            AddFilterToList(cfg.GetSectionLine(i), cfg)
                        End If
                    Next


                End If

            End If

            If (cfg.GetSection("PreSelects")) Then
                PreSelect = cfg.GetCurrentSectionText(" ")
            End If

            If (cfg.GetSection("PreFuncSelects")) Then
                PreFuncSelect = cfg.GetCurrentSectionText(" ")
            End If

            If (cfg.GetSection("PreForms")) Then
                If IsNothing(Forms) Then
                    Forms = New List(Of Form)
                End If
                ' The whole section, joined with spaces, is treated as one form name, so at most
                ' one form is added per file.
                Forms.Add(reportE.GetFormByName(cfg.GetCurrentSectionText(" ")))
            End If

            If (cfg.GetSection("Select")) Then

                SSelect = cfg.GetCurrentSectionText(vbCrLf)
                ' A Select section holding only line breaks and spaces counts as empty, which
                ' triggers the error at the end.
                If Trim(SSelect.Replace(vbCrLf, "")) = "" Then SSelect = ""


            End If

            ' View, Group, PreFilter, PreFunctions and PrePreFunctions all follow the same
            ' pattern: create the list if needed, then append each non-blank line in file order.
            If (cfg.GetSection("View")) Then
                If IsNothing(View) Then
                    View = New List(Of String)
                End If
                If (cfg.GetSectionCount > 0) Then

                    For i = 1 To cfg.GetSectionCount
                        If Trim(cfg.GetSectionLine(i)) <> "" Then
                            View.Add(cfg.GetSectionLine(i))
                        End If
                    Next

                End If

            End If

            If (cfg.GetSection("Group")) Then
                If IsNothing(Group) Then
                    Group = New List(Of String)
                End If
                If (cfg.GetSectionCount > 0) Then

                    For i = 1 To cfg.GetSectionCount
                        If Trim(cfg.GetSectionLine(i)) <> "" Then
                            Group.Add(cfg.GetSectionLine(i))
                        End If
                    Next

                End If
            End If

            If (cfg.GetSection("PreFilter")) Then
                If IsNothing(PreFilter) Then
                    PreFilter = New List(Of String)
                End If
                If (cfg.GetSectionCount > 0) Then

                    For i = 1 To cfg.GetSectionCount
                        If Trim(cfg.GetSectionLine(i)) <> "" Then
                            PreFilter.Add(cfg.GetSectionLine(i))
                        End If
                    Next

                End If
            End If

            If (cfg.GetSection("PreFunctions")) Then
                If IsNothing(PreFunctions) Then
                    PreFunctions = New List(Of String)
                End If
                If (cfg.GetSectionCount > 0) Then

                    For i = 1 To cfg.GetSectionCount
                        If Trim(cfg.GetSectionLine(i)) <> "" Then
                            PreFunctions.Add(cfg.GetSectionLine(i))
                        End If
                    Next

                End If
            End If

            If (cfg.GetSection("PrePreFunctions")) Then
                If IsNothing(PrePreFunctions) Then
                    PrePreFunctions = New List(Of String)
                End If
                If (cfg.GetSectionCount > 0) Then

                    For i = 1 To cfg.GetSectionCount
                        If Trim(cfg.GetSectionLine(i)) <> "" Then
                            PrePreFunctions.Add(cfg.GetSectionLine(i))
                        End If
                    Next

                End If
            End If


            ' Every file-based report must end up with a Select; otherwise error 513 is raised
            ' after all other sections have been read.
            If SSelect = "" Then
                Err.Raise(513, , BRATELIOTranslation.SWBLFMT1("ReportEngine_12", sPath, "Libs"))

                Return
            End If

        End Sub

        ''' <summary>
        ''' Parses one Filter section line of the form "name" or "name,flag", where flag goes
        ''' through CBool; without a comma the flag defaults to True. Example: "Kunde,False" loads
        ''' "Kunde_Filter.cfg" from the engine's filter path with filterOnlySelect False. Text after
        ''' the comma that CBool cannot read throws.
        ''' </summary>
        Private Sub AddFilterToList(line As String, ByRef cfg As SWBLCCfgReader)
            Dim sFilter As String
            Dim filterOnlySelect As Boolean

            If line.Contains(",") Then
                sFilter = line.Split(","c)(0)
                filterOnlySelect = CBool(Trim(line.Split(","c)(1)))
            Else
                sFilter = line
                filterOnlySelect = True
            End If


            ' The SYSTEM. and # branches use the full line, not sFilter, so any ",flag" suffix is
            ' still part of the text they pass on.
            If line.StartsWith("SYSTEM.") Then
                m_ReportEngine.AddSystemFilterToReport(Me, line.Replace("SYSTEM.", ""))
            ElseIf line.StartsWith("SELECT") Then

            ElseIf line.StartsWith("#") Then

                ' A leading "#" means the filter is defined inside the same report file, so the
                ' reader is passed along with the text after the "#".
                Filters.Add(New CFilter(Mid(line, 2), cfg, m_ReportEngine, filterOnlySelect))

            Else
                Filters.Add(New CFilter(IO.Path.Combine(m_ReportEngine.m_CfgFilterPath, sFilter + "_Filter.cfg"), m_ReportEngine, filterOnlySelect))
            End If
        End Sub

        ''' <summary>
        ''' Returns SSelect with every "--&lt;-FILTERJOIN" marker replaced by the FilterJoin texts
        ''' of filters whose state is Off or OnWithSQL, joined by single spaces. Example: two such
        ''' filters with "JOIN a" and "JOIN b" give "JOIN a JOIN b"; with none, the marker becomes
        ''' empty.
        ''' </summary>
        Function GetSelect() As String
            Dim sHaving As String
            Dim sRet As String

            ' Joins apply when the report is filtered or the engine forces filling; a Nothing or
            ' empty filter list always just removes the marker.
            If (m_ReportEngine.MustFillFilters Or Not Unfiltered) AndAlso Not Filters Is Nothing AndAlso Filters.Count > 0 Then


                sHaving = ""
                For Each filter As CFilter In Filters
                    If filter.OnOff = OnOff.Off Or filter.OnOff = OnOff.OnWithSQL Then
                        sHaving = sHaving + IIf(sHaving <> "", " ", "") + filter.FilterJoin
                    End If
                Next

                sRet = Replace(SSelect, "--<-FILTERJOIN", sHaving)


            Else
                sRet = Replace(SSelect, "--<-FILTERJOIN", "")
            End If

            Return sRet

        End Function


    End Class


End Namespace
