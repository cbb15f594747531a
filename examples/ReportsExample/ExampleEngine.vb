Imports System.Data.Common
Imports System.Data.SqlClient
Imports Reports.Classes

''' <summary>
''' The caller's part of the report engine: where reports read and write (a SQL Server database) and
''' its connection details for the SQL window's visual editor. This example has no system filters.
''' Its report window shows the SQL button, and the swap button switches the column headers between
''' field names and the field texts of config/dbfields.cfg.
''' </summary>
Public Class ExampleEngine
    Inherits CReportEngine

    Private ReadOnly m_ConnectionString As String

    Public Sub New(connectionString As String)
        m_ConnectionString = connectionString
        EnableShowSQLButton = True
    End Sub

    Public Overrides Function HasIndividualColumnHeaders() As Boolean
        Return True
    End Function

    ''' <summary>The text of a field line "name|type|text" in dbfields.cfg; the name when it has none.</summary>
    Public Overrides Function GetDBFieldText(ByVal s As String) As String
        For Each line In IO.File.ReadLines(IO.Path.Combine(m_CfgConfigPath, "dbfields.cfg"))
            Dim parts() As String = line.Split("|"c)
            If parts.Length > 2 AndAlso String.Equals(parts(0), s, StringComparison.OrdinalIgnoreCase) Then Return parts(2)
        Next
        Return s
    End Function

    Public Overrides Function ExecuteQueryReader(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional ByVal useDistinct As Boolean = False) As DbDataReader
        Dim con As New SqlConnection(m_ConnectionString)
        con.Open()
        Return New SqlCommand(sCommand, con).ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Public Overrides Function ExecuteCommandNonQuery(ByVal sCommand As String, Optional ByVal von As String = "", Optional ByVal bis As String = "", Optional ByVal replaceChr34 As Boolean = True) As Integer
        Using con As New SqlConnection(m_ConnectionString)
            con.Open()
            Return New SqlCommand(sCommand, con).ExecuteNonQuery()
        End Using
    End Function

    Public Overrides Sub AddSystemFilterToReport(ByVal report As Report, ByVal FilterName As String)
        Throw New ArgumentException("Dieses Beispiel kennt keinen Systemfilter " & FilterName)
    End Sub

    Public Overrides Sub GetConnectionParameters(ByRef server As String, ByRef db As String, ByRef user As String, ByRef pw As String)
        Dim b As New SqlConnectionStringBuilder(m_ConnectionString)
        server = b.DataSource
        db = b.InitialCatalog
        user = b.UserID
        pw = b.Password
    End Sub
End Class
