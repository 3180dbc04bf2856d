Imports System.IO

''' <summary>
''' A fresh database for one test class, loaded from src/Schema.sql and the stub's error table, with
''' a CDBUtil and an open connection as a caller hands them to the library.
''' </summary>
Public Class DatabaseFixture
    Implements IDisposable

    Public ReadOnly DbUtil As New CDBUtil
    Public ReadOnly Conn As MySqlConnection

    Public Sub New()
        Dim builder As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("BACKOFFICE_DB"), "Server=127.0.0.1;Port=3306;User ID=backoffice;Password=backoffice"))
        Dim databaseName As String = "bo_test_" & Guid.NewGuid().ToString("N")
        builder.Database = ""
        Conn = New MySqlConnection(builder.ConnectionString)
        Conn.Open()
        Execute("CREATE DATABASE " & databaseName)
        Conn.ChangeDatabase(databaseName)
        Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")) &
                File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StubErrorDetail.sql")))
    End Sub

    ''' <summary>Empties every table, so each test starts from the bare schema.</summary>
    Public Sub Clear()
        Dim tables As New Text.StringBuilder
        For Each row As DataRow In Query("Select TABLE_NAME From information_schema.TABLES Where TABLE_SCHEMA = DATABASE()").Rows
            tables.Append("DELETE FROM " & row(0) & ";")
        Next
        Execute(tables.ToString())
    End Sub

    Public Sub Execute(ByVal sql As String)
        DbUtil.sqlExecute(sql, Conn)
    End Sub

    Public Function Query(ByVal sql As String) As DataTable
        Return DbUtil.List(sql, Conn)
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        Return Query(sql).Rows(0)(0)
    End Function

    ''' <summary>Runs the calls in one transaction and commits it, as a caller of the transaction-taking calls does.</summary>
    Public Sub InTransaction(ByVal calls As Action(Of MySqlTransaction))
        Dim trans As MySqlTransaction = Conn.BeginTransaction()
        calls(trans)
        trans.Commit()
    End Sub

    ''' <summary>The values of one column, joined with commas.</summary>
    Public Shared Function Column(ByVal table As DataTable, ByVal name As String) As String
        Return String.Join(",", table.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString()))
    End Function

    ''' <summary>The values of the first column of a query, joined with commas.</summary>
    Public Function Values(ByVal sql As String) As String
        Return String.Join(",", Query(sql).Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Function

    ''' <summary>Runs the call with a culture that writes "," as the decimal point.</summary>
    Public Shared Sub InCommaCulture(ByVal work As Action)
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            work()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Execute("DROP DATABASE " & Conn.Database)
        Conn.Close()
    End Sub
End Class
