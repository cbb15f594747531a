Imports System.Data.Common
Imports CyveDex
Imports Reports.Classes
Imports WelneVio.Modules

''' <summary>
''' The program's report engine: reports read and write through GBasisDataReport, and the names in
''' a report's PrePreFunctions/PreFunctions/PreFilter sections start the program's calculations.
''' Created when module Globals is first used, so the constructor must not touch the database.
''' </summary>
Friend Class CWelneVioReportEngine
    Inherits CReportEngine

    ''' <summary>Procedures a report may run before it is shown, by name (case-insensitive).</summary>
    Private ReadOnly m_Functions As New Dictionary(Of String, Action)(StringComparer.OrdinalIgnoreCase) From {
        {"CalculateProfilabweichungen", AddressOf CalculateProfilabweichungen},
        {"KursPrivilegienErzeugen", AddressOf KursPrivilegienErzeugen},
        {"OeUserPrivilegienNeu", AddressOf OeUserPrivilegienNeu},
        {"SetR4PlusBerechtigungserläuterungCollection", AddressOf SetR4PlusBerechtigungserläuterungCollection},
        {"FillReportDict", AddressOf FillReportDict},
        {"FillFilterDict", AddressOf FillFilterDict},
        {"AliasErzeugen", Sub() AliasErzeugen()}}

    Public Overrides Function ExecuteQueryReader(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional ByVal useDistinct As Boolean = False) As DbDataReader
        Return GBasisDataReport.ExecuteQueryReader(sCommand, von, bis, useDistinct)
    End Function

    Public Overrides Function ExecuteCommandNonQuery(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional ByVal replaceChr34 As Boolean = True) As Integer
        Return GBasisDataReport.ExecuteCommandNonQuery(sCommand, von, bis, replaceChr34)
    End Function

    Public Overrides Function FillUpSelTable(ByVal repTabName As String, ByVal feldName As String, ByRef lbox As DevExpress.XtraGrid.Views.Grid.GridView, Optional ByVal feldname2 As String = "", Optional ByVal feldname3 As String = "", Optional ByVal mustbeselected As Boolean = False, Optional ByVal fillifnotenabled As Boolean = True) As Long
        Return Helper.FillUpSelTable(repTabName, feldName, lbox, feldname2, feldname3, mustbeselected, fillifnotenabled)
    End Function

    Public Overrides Sub SetVonAndBisDatabaseVariables(ByVal von As String, ByVal bis As String, ByVal reloadCreateStatements As Boolean)
        GBasisDataReport.SetVonAndBisDatabaseVariables(von, bis, reloadCreateStatements)
    End Sub

    ''' <summary>Runs the named procedures in order; stops when the user cancels.</summary>
    Public Overrides Sub ExecutePreFunctions(sFunctions As List(Of String))
        For Each name In sFunctions
            If m_HelpClass.m_CancelAction Then Exit Sub
            Dim proc As Action = Nothing
            If m_Functions.TryGetValue(Trim(name), proc) Then
                proc()
            Else
                BRATELIODialogs.ErrMsgBox("Unbekannte Funktion '" & name & "' in der Reportkonfiguration.")
            End If
        Next
    End Sub

    ''' <summary>Runs a filter's function with the filter control's text.</summary>
    Public Overrides Sub ExecuteFunction(ByVal sFunction As String, ByVal sParameter As String)
        Select Case UCase(Trim(sFunction))
            Case "SETSTICHTAG"
                SetStichtag(sParameter)
            Case "ALIASERZEUGEN"
                AliasErzeugen(SWBLCCfgReader.IsYesOrTrue(sParameter))
            Case "DOKURSREPORTQUERY"
                DoKursReportQuery(sParameter)
            Case Else
                BRATELIODialogs.ErrMsgBox("Unbekannte Funktion '" & sFunction & "' in der Filterkonfiguration.")
        End Select
    End Sub

    ''' <summary>
    ''' SYSTEM.Stichtag[,visible]: a date picker within the imported pool's period that sets the key
    ''' date. The period is read again, because a key date set before narrowed G_Von..G_Bis to it.
    ''' </summary>
    Public Overrides Sub AddSystemFilterToReport(ByVal report As Report, ByVal FilterName As String)
        Dim parts() As String = FilterName.Split(","c)
        Dim name As String = Trim(parts(0))
        Dim visible As Boolean = parts.Length < 2 OrElse CBool(Trim(parts(1)))
        If report.Filters Is Nothing Then report.Filters = New List(Of CFilter)
        Select Case UCase(name)
            Case "STICHTAG"
                GBasisDataReport.SetVonAndBis("S_KURS_Imports")
                Dim von As Date = If(G_Von < DateTimePicker.MinimumDateTime, DateTimePicker.MinimumDateTime, G_Von)
                Dim bis As Date = If(G_Bis < von, von, G_Bis)
                report.Filters.Add(New CFilter(name, New DateTimePicker With {.Value = bis}, von, bis, "SetStichtag", Me, visible))
            Case Else
                BRATELIODialogs.ErrMsgBox("Unbekannter Systemfilter '" & name & "' in " & report.Filename)
        End Select
    End Sub
End Class
