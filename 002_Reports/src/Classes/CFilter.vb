' Builds one report filter, either as a date picker made directly from code or from a
' configuration file or prefixed sections of an already loaded one. The configuration constructors
' store the engine and give it the reader through GetCFGVars before Init runs, because Init relies
' on the engine's string replacement. Init copies the metadata, selection-table, Select, PreSelect
' and View sections into the public properties, and Type decides the default size. SaveState and
' LoadState persist only OnOff through a separate small file.
Imports System.Threading

Namespace Classes
Public Class CFilter
    ''' <summary>
    ''' Default size for list filters (Type 0); Init applies it before any explicit Width and Height
    ''' from the configuration override it.
    ''' </summary>
    Public Const C_DefaultFilterListWidth As Integer = 400
    Public Const C_DefaultFilterListHeight As Integer = 360
    Public Const C_DefaultFilterDatepickerWidth As Integer = 200
    Public Const C_DefaultFilterDatepickerHeight As Integer = 50

    Public Property Name As String = ""
    Public Property Filename As String = ""
    Public Property Id As Integer = 0
    ''' <summary>
    ''' 0 is a list filter and 1 a date filter; Init sets 1 only when the Type key reads DATE in any
    ''' letter case, and otherwise leaves the current value.
    ''' </summary>
    Public Property Type As Integer = 0
    Public Property Subitems As Integer = 0
    Public Property RepTabName As String = ""
    Public Property Feldname As String = ""
    Public Property Feldname2 As String = ""
    Public Property Feldname3 As String = ""
    Public Property PreselectedValue As String = ""
    Public Property Multiselect As Boolean = False
    Public Property SSelect As String = ""
    Public Property SPreSelect As String = ""
    Public Property Cont As Control = Nothing
    Public Property ExecuteFunction As String = ""
    Public Property Visible As Boolean = False
    ''' <summary>
    ''' Kept within 0 to 2: Init and LoadState map any other value to 0, so OnOff=5 or -1 becomes 0.
    ''' </summary>
    Public Property OnOff As Integer = 0
    Public Property Multithread As Boolean = False
    Public Property Temptable As Boolean = False
    Public Property Fields As String = ""
    Public Property FilterJoin As String = ""
    Public Property Width As Integer = 0
    Public Property Height As Integer = 0
    Public Property NowPlusDays As Integer = 0
    ''' <summary>
    ''' Stays Nothing when the configuration has no View section, so readers must test for Nothing.
    ''' </summary>
    Public Property View As List(Of String) = Nothing

    Public gThread As Threading.Thread = Nothing
    Public threadready As Boolean = False
    Dim m_ReportEngine As CReportEngine

    ''' <summary>
    ''' Wraps an existing date picker without reading any configuration and renames the picker to
    ''' the filter name. MinDate is set before MaxDate, and WinForms rejects a MinDate later than
    ''' the picker's current MaxDate, so von must not exceed that value at call time.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal dtp As DateTimePicker, ByVal von As Date, ByVal bis As Date, ByVal executeFunction As String, re As CReportEngine, Optional ByVal visible As Boolean = True)
            dtp.MinDate = von
            dtp.MaxDate = bis

            Me.ExecuteFunction = executeFunction
            Me.Visible = visible

            Me.Name = name

            Me.Width = C_DefaultFilterDatepickerWidth
            Me.Height = C_DefaultFilterDatepickerHeight

            Me.Cont = dtp
            Me.Cont.Name = name
            Me.Type = 1
        m_ReportEngine = re
    End Sub
    Public Sub New(ByVal sPath As String, re As CReportEngine, Optional ByVal visible As Boolean = True)

        Dim cfg As New CyveDex.SWBLCCfgReader(System.Text.Encoding.UTF8)
        m_ReportEngine = re
        ' GetCFGVars receives the reader before GetCFG loads the file, so whatever the engine sets
        ' on it is in place during parsing.
        m_ReportEngine.GetCFGVars(cfg)
        cfg.GetCFG(sPath, False)

        Me.Init(cfg, re, "", visible)
    End Sub
    ''' <summary>
    ''' For filters embedded in a loaded configuration; presec "Date" selects sections such as
    ''' Date_Globals, and the reader is not reloaded here.
    ''' </summary>
    Public Sub New(ByVal presec As String, ByRef cfg As CyveDex.SWBLCCfgReader, re As CReportEngine, Optional ByVal visible As Boolean = True)
        m_ReportEngine = re
        m_ReportEngine.GetCFGVars(cfg)
        Me.Init(cfg, re, presec, visible)
    End Sub

    Sub Init(ByRef cfg As CyveDex.SWBLCCfgReader, re As CReportEngine, presec As String, visible As Boolean)
        Me.Filename = cfg.m_Filename

        If presec <> "" Then
            presec += "_"
        End If

        Dim sec As String = presec + "Globals"
        ' Metadaten takes precedence over Globals whenever it exists.
        If cfg.SectionExists(presec + "Metadaten") Then sec = presec + "Metadaten"

        If cfg.GetSection(sec) Then
            Me.Name = m_ReportEngine.ReplaceStrings(cfg.GetValue("Name"))

            If IsNumeric(cfg.GetValue("Subitems")) Then
                ' IsNumeric accepts decimals, so "2.5" becomes 2 by CLng's round-to-even; the
                ' result is narrowed to Integer, and values outside that range raise an
                ' OverflowException.
                Me.Subitems = CLng(cfg.GetValue("Subitems"))
            Else
                Me.Subitems = 0
            End If

            Me.FilterJoin = cfg.GetValue("FilterJoin")

            ' Only a non-empty value overwrites Multiselect; FillUpSelTable is read afterwards, so
            ' its Multiselect wins when both sections set one.
            If cfg.GetValue("Multiselect") <> "" Then
                Me.Multiselect = CyveDex.SWBLCCfgReader.IsYesOrTrue(cfg.GetValue("Multiselect"))
            End If

            If IsNumeric(cfg.GetValue("OnOff")) Then
                Me.OnOff = CLng(cfg.GetValue("OnOff"))
            End If

            If Me.OnOff < 0 Or Me.OnOff > 2 Then Me.OnOff = 0

            If UCase(cfg.GetValue("Type")) = "DATE" Then Me.Type = 1

            ' Defaults are chosen after Type is known and before Width and Height are read, so
            ' explicit sizes always win.
            Select Case Me.Type
                Case 0
                    Me.Width = C_DefaultFilterListWidth
                    Me.Height = C_DefaultFilterListHeight
                Case 1
                    Me.Width = C_DefaultFilterDatepickerWidth
                    Me.Height = C_DefaultFilterDatepickerHeight
            End Select

            If IsNumeric(cfg.GetValue("NOWPLUSDAYS")) Then
                Me.NowPlusDays = CLng(cfg.GetValue("NOWPLUSDAYS"))
            End If

            If IsNumeric(cfg.GetValue("Width")) Then
                Me.Width = CLng(cfg.GetValue("Width"))
            End If

            If IsNumeric(cfg.GetValue("Height")) Then
                Me.Height = CLng(cfg.GetValue("Height"))
            End If

            Me.PreselectedValue = cfg.GetValue("PreselectedValue")

            Me.Multithread = CyveDex.SWBLCCfgReader.IsYesOrTrue(cfg.GetValue("Multithread"))
        End If

        If cfg.GetSection(presec + "FillUpSelTable") Then
            Me.RepTabName = cfg.GetValue("repTabName")
            Me.Feldname = cfg.GetValue("feldname")
            Me.Feldname2 = cfg.GetValue("feldname2")
            Me.Feldname3 = cfg.GetValue("feldname3")
            Me.RepTabName = cfg.GetValue("repTabName")
            Me.Fields = cfg.GetValue("Fields")

            If cfg.GetValue("Multiselect") <> "" Then
                Me.Multiselect = CyveDex.SWBLCCfgReader.IsYesOrTrue(cfg.GetValue("Multiselect"))
            End If
            Me.Temptable = CyveDex.SWBLCCfgReader.IsYesOrTrue(cfg.GetValue("Temptable"))
        End If

        If cfg.GetSection(presec + "Select") Then
            Me.SSelect = m_ReportEngine.ReplaceStringsSQL(cfg.GetCurrentSectionText(vbCrLf))
            ' Text made only of blank lines and spaces becomes the empty string, so callers can
            ' test SSelect for "" to detect an absent query.
            If Trim(Me.SSelect.Replace(vbCrLf, "")) = "" Then Me.SSelect = ""
        End If

        If cfg.GetSection(presec + "PreSelect") Then
            Me.SPreSelect = m_ReportEngine.ReplaceStringsSQL(cfg.GetCurrentSectionText(vbCrLf))
            If Trim(Me.SPreSelect.Replace(vbCrLf, "")) = "" Then Me.SPreSelect = ""
        End If

        If cfg.GetSection(presec + "View") Then
            If IsNothing(Me.View) Then
                Me.View = New List(Of String)
            End If

            If cfg.GetSectionCount > 0 Then
                ' Section lines are numbered from 1; blank lines are skipped, and other lines are
                ' added untrimmed in file order.
                For I As Long = 1 To cfg.GetSectionCount
                    If Trim(cfg.GetSectionLine(I)) <> "" Then
                        Me.View.Add(cfg.GetSectionLine(I))
                    End If
                Next
            End If
        End If

        Me.Visible = visible
    End Sub

    ''' <summary>
    ''' Writes only Globals/OnOff into a new file at fname; any failure is ignored.
    ''' </summary>
    Sub SaveState(ByVal fname As String)
        Try
            Dim wcfg As New CyveDex.SWBLCCfgReader(Nothing)
            wcfg.SetEntry("Globals", "OnOff", CStr(Me.OnOff))
            wcfg.WriteCFG(fname)
        Catch ex As Exception
            'Muss nichts tun, wenn kapot
        End Try
    End Sub
    Sub LoadState(ByVal fname As String)
        Try
            Dim rcfg As New CyveDex.SWBLCCfgReader(Nothing)
            m_ReportEngine.GetCFGVars(rcfg)
            rcfg.GetCFG(fname, False)

            Dim rOnOff As String = rcfg.GetSectionValue("Globals", "OnOff")
            ' A missing key or any text other than "1" or "2" resets OnOff to 0; if loading throws
            ' before this point, OnOff keeps its current value.
            Select Case rOnOff
                Case "1"
                    Me.OnOff = 1
                Case "2"
                    Me.OnOff = 2
                Case Else
                    Me.OnOff = 0
            End Select
        Catch ex As Exception
            'Muss nichts tun, wenn kapot
        End Try
    End Sub
End Class
End Namespace
