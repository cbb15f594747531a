' Stand-in for DevExpress's WinForms controls (DataAccess and its visual query builder), built on
' System.Windows.Forms and System.Data.SqlClient. The query builder is a plain dialog: one table of
' the connected database and a choice of its fields.
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.DataAccess.Sql

Namespace DevExpress.DataAccess.ConnectionParameters
    Public Enum MsSqlAuthorizationType
        Windows
        SqlServer
    End Enum

    Public MustInherit Class DataConnectionParametersBase
        Friend MustOverride Function ToConnectionString() As String
    End Class

    Public Class MsSqlConnectionParameters
        Inherits DataConnectionParametersBase
        Public Sub New(serverName As String, databaseName As String, userName As String, password As String, authorizationType As MsSqlAuthorizationType)
            Me.ServerName = serverName
            Me.DatabaseName = databaseName
            Me.UserName = userName
            Me.Password = password
            Me.AuthorizationType = authorizationType
        End Sub
        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property UserName As String
        Public Property Password As String
        Public Property AuthorizationType As MsSqlAuthorizationType
        Friend Overrides Function ToConnectionString() As String
            Dim b As New SqlConnectionStringBuilder With {.DataSource = ServerName, .InitialCatalog = DatabaseName}
            If AuthorizationType = MsSqlAuthorizationType.SqlServer Then
                b.UserID = UserName
                b.Password = Password
            Else
                b.IntegratedSecurity = True
            End If
            Return b.ConnectionString
        End Function
    End Class
End Namespace

Namespace DevExpress.DataAccess.Sql
    ''' <summary>Tables of a database with their columns.</summary>
    Public Class DBSchema
        Public ReadOnly Property Tables As New SortedDictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    End Class

    Public Class SqlDataConnection
        Public Sub New(name As String, parameters As DataConnectionParametersBase)
            Me.Name = name
            Me.ConnectionParameters = parameters
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property ConnectionParameters As DataConnectionParametersBase

        ''' <summary>Reads the tables and views and their columns from the database.</summary>
        Public Function GetDBSchema() As DBSchema
            Dim schema As New DBSchema
            Using con As New SqlConnection(ConnectionParameters.ToConnectionString())
                con.Open()
                Using cmd As New SqlCommand("SELECT TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS ORDER BY TABLE_SCHEMA, TABLE_NAME, ORDINAL_POSITION", con)
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            Dim t = If(CStr(r(0)) = "dbo", "", CStr(r(0)) & ".") & CStr(r(1))
                            If Not schema.Tables.ContainsKey(t) Then schema.Tables.Add(t, New List(Of String))
                            schema.Tables(t).Add(CStr(r(2)))
                        End While
                    End Using
                End Using
            End Using
            Return schema
        End Function
    End Class

    Public MustInherit Class SqlQuery
        Public Property Name As String = "Query"
        Friend DataSource As SqlDataSource
        Friend MustOverride Function ToXml() As XElement
    End Class

    ''' <summary>SELECT of chosen columns from one table.</summary>
    Public Class SelectQuery
        Inherits SqlQuery
        Public Property Table As String = ""
        Public ReadOnly Property Columns As New List(Of String)

        Public Function GetSql(schema As DBSchema) As String
            Dim cols = If(Columns.Count = 0, "*", String.Join(", ", Columns.Select(Function(c) Quote(c))))
            Return "SELECT " & cols & vbCrLf & "FROM " & String.Join(".", Table.Split("."c).Select(Function(p) Quote(p)))
        End Function

        Private Shared Function Quote(name As String) As String
            Return "[" & name.Replace("]", "]]") & "]"
        End Function

        Friend Overrides Function ToXml() As XElement
            Return New XElement("Query", New XAttribute("Type", "SelectQuery"), New XAttribute("Name", Name),
                                New XElement("Table", New XAttribute("Name", Table)),
                                Columns.Select(Function(c) New XElement("Column", New XAttribute("Name", c))))
        End Function

        Friend Shared Function FromXml(x As XElement) As SelectQuery
            Dim q As New SelectQuery With {.Name = CStr(x.Attribute("Name")), .Table = CStr(x.Element("Table").Attribute("Name"))}
            q.Columns.AddRange(x.Elements("Column").Select(Function(c) CStr(c.Attribute("Name"))))
            Return q
        End Function
    End Class

    Public Class SqlQueryCollection
        Inherits List(Of SqlQuery)
    End Class

    ''' <summary>Queries over one connection, saved and loaded as XML.</summary>
    Public Class SqlDataSource
        Inherits Component
        Private m_Parameters As DataConnectionParametersBase

        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Property Name As String = ""
        Public Property ConnectionName As String = ""
        Public ReadOnly Property Queries As New SqlQueryCollection
        Public Property Connection As SqlDataConnection

        Public Property ConnectionParameters As DataConnectionParametersBase
            Get
                Return m_Parameters
            End Get
            Set(value As DataConnectionParametersBase)
                m_Parameters = value
                Connection = New SqlDataConnection(ConnectionName, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike DevExpress, whose RebuildResultSchema reads the result columns of each query from
        ''' the database, this stub opens no connection and only points each query back at this data
        ''' source.
        ''' </summary>
        Public Sub RebuildResultSchema()
            For Each q In Queries
                q.DataSource = Me
            Next
        End Sub

        Public Sub LoadFromXml(element As XElement)
            Queries.Clear()
            For Each x In element.Elements("Query")
                ' Only SelectQuery entries are restored. Other query types that DevExpress saves,
                ' such as custom SQL or stored procedure queries, are dropped without notice.
                If CStr(x.Attribute("Type")) = "SelectQuery" Then
                    Dim q = SelectQuery.FromXml(x)
                    q.DataSource = Me
                    Queries.Add(q)
                End If
            Next
        End Sub

        ''' <summary>The data source as XML: its connection, then the queries.</summary>
        Public Function SaveToXml() As XElement
            Dim root As New XElement("SqlDataSource", New XAttribute("Name", Name))
            root.Add(New XElement("Connection", New XAttribute("Name", ConnectionName), ""))
            For Each q In Queries
                root.Add(q.ToXml())
            Next
            Return root
        End Function
    End Class
End Namespace

Namespace DevExpress.DataAccess.UI.Sql
    Public Class QueryBuilderEditQueryContext
    End Class

    Public Delegate Function QueryBuilderRunnerFactory(dbSchema As DBSchema, sqlDataConnection As SqlDataConnection, context As QueryBuilderEditQueryContext) As QueryBuilderRunner

    ''' <summary>Shows the query builder dialog for one query.</summary>
    Public Class QueryBuilderRunner
        Private ReadOnly m_Schema As DBSchema
        ''' <summary>
        ''' Only the schema is kept and the connection and context arguments are ignored, so the
        ''' dialog shows just the tables that were read before it opened.
        ''' </summary>
        Public Sub New(dbSchema As DBSchema, sqlDataConnection As SqlDataConnection, context As QueryBuilderEditQueryContext)
            m_Schema = dbSchema
        End Sub

        ''' <summary>Lets the user pick a table and its fields; Nothing when cancelled.</summary>
        Public Overridable Function Run(query As SelectQuery) As SelectQuery
            Using f As New Form With {.Text = "Query Builder", .Width = 420, .Height = 460, .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog}
                Dim tables As New ComboBox With {.Left = 10, .Top = 10, .Width = 380, .DropDownStyle = ComboBoxStyle.DropDownList, .Name = "cbTables"}
                Dim fields As New CheckedListBox With {.Left = 10, .Top = 40, .Width = 380, .Height = 330, .CheckOnClick = True, .Name = "clbFields"}
                Dim ok As New Button With {.Text = "OK", .Left = 230, .Top = 380, .DialogResult = DialogResult.OK, .Name = "btnOK"}
                Dim cancel As New Button With {.Text = "Abbrechen", .Left = 315, .Top = 380, .DialogResult = DialogResult.Cancel}
                tables.Items.AddRange(m_Schema.Tables.Keys.ToArray())
                AddHandler tables.SelectedIndexChanged, Sub()
                                                            fields.Items.Clear()
                                                            For Each c In m_Schema.Tables(CStr(tables.SelectedItem))
                                                                fields.Items.Add(c, query IsNot Nothing AndAlso query.Columns.Contains(c))
                                                            Next
                                                        End Sub
                If query IsNot Nothing AndAlso tables.Items.Contains(query.Table) Then
                    tables.SelectedItem = query.Table
                ElseIf tables.Items.Count > 0 Then
                    tables.SelectedIndex = 0
                End If
                f.Controls.AddRange({tables, fields, ok, cancel})
                f.AcceptButton = ok
                f.CancelButton = cancel
                If f.ShowDialog() <> DialogResult.OK OrElse tables.SelectedItem Is Nothing Then Return Nothing
                Dim result As New SelectQuery With {.Table = CStr(tables.SelectedItem)}
                result.Columns.AddRange(fields.CheckedItems.Cast(Of String))
                Return result
            End Using
        End Function
    End Class

    Public NotInheritable Class SqlDataSourceUIHelper
        Private Sub New()
        End Sub

        Public Shared Function AddQueryWithQueryBuilder(dataSource As SqlDataSource, context As QueryBuilderEditQueryContext, createRunner As QueryBuilderRunnerFactory) As Boolean
            Dim q = createRunner(dataSource.Connection.GetDBSchema(), dataSource.Connection, context).Run(Nothing)
            If q Is Nothing Then Return False
            q.DataSource = dataSource
            dataSource.Queries.Add(q)
            Return True
        End Function

        Public Shared Function EditQueryWithQueryBuilder(query As SqlQuery, context As QueryBuilderEditQueryContext, createRunner As QueryBuilderRunnerFactory) As Boolean
            Dim ds = query.DataSource
            Dim q = createRunner(ds.Connection.GetDBSchema(), ds.Connection, context).Run(TryCast(query, SelectQuery))
            If q Is Nothing Then Return False
            q.DataSource = ds
            ds.Queries(ds.Queries.IndexOf(query)) = q
            Return True
        End Function
    End Class
End Namespace
