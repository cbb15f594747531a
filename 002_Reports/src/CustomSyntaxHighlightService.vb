Imports System.Text.RegularExpressions
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit.Services

''' <summary>
''' Colours T-SQL in a rich-edit document: keywords blue, strings red, comments green.
''' </summary>
Public Class CustomSyntaxHighlightService
    Implements ISyntaxHighlightService

    Private ReadOnly m_Document As Document

    Private Shared ReadOnly m_Tokens As New Regex(
        "(?<comment>--[^\r\n]*|/\*.*?\*/)|(?<string>'(?:[^']|'')*')|(?<keyword>\b(?:SELECT|FROM|WHERE|AND|OR|NOT|IN|IS|NULL|AS|ON|JOIN|INNER|LEFT|RIGHT|OUTER|CROSS|FULL|GROUP|BY|ORDER|HAVING|DISTINCT|TOP|UNION|ALL|INSERT|INTO|VALUES|UPDATE|SET|DELETE|CREATE|ALTER|DROP|TABLE|VIEW|INDEX|FUNCTION|RETURNS|RETURN|BEGIN|END|CASE|WHEN|THEN|ELSE|LIKE|BETWEEN|EXISTS|ASC|DESC|WITH|DECLARE|EXEC|TRUNCATE)\b)",
        RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Public Sub New(ByVal document As Document)
        m_Document = document
    End Sub

    Public Sub Execute() Implements ISyntaxHighlightService.Execute
        Dim tokens As New List(Of SyntaxHighlightToken)
        ' The whole text is scanned again on every call, and text between matches gets no token,
        ' so it keeps its default colour.
        For Each m As Match In m_Tokens.Matches(m_Document.Text)
            Dim color As Drawing.Color
            If m.Groups("comment").Success Then
                color = Drawing.Color.Green
            ElseIf m.Groups("string").Success Then
                ' Strings come out brown.
                color = Drawing.Color.Brown
            Else
                ' Reached only by the keyword group, because the pattern has no other alternative.
                color = Drawing.Color.Blue
            End If
            tokens.Add(New SyntaxHighlightToken(m.Index, m.Length, New SyntaxHighlightProperties With {.ForeColor = color}))
        Next
        m_Document.ApplySyntaxHighlight(tokens)
    End Sub

    Public Sub ForceExecute() Implements ISyntaxHighlightService.ForceExecute
        ' This runs the same full rescan as Execute.
        Execute()
    End Sub
End Class
