Imports DevExpress.DataAccess.UI.Sql

''' <summary>
''' The query builder run for the SQL window's visual editor.
''' </summary>
Public Class MyQueryBuilderRunner
    Inherits QueryBuilderRunner

    Public Sub New(ByVal dbSchema As DevExpress.DataAccess.Sql.DBSchema, ByVal sqlDataConnection As DevExpress.DataAccess.Sql.SqlDataConnection, ByVal context As QueryBuilderEditQueryContext)
        MyBase.New(dbSchema, sqlDataConnection, context)
    End Sub
End Class
