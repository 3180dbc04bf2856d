' Stand-in for the outside library POSDBSQLFront: only the POSUtilSQL members that BackOfficeSettingSQL calls.
' InsertErrorDetail writes to the stub's own table StubErrorDetail (see stubs/StubErrorDetail.sql).
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSDBSQLFront
    Public Class POSUtilSQL
        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection) As DateTime
            Return dbUtil.List("Select NOW() as CurrentDateTime", conn).Rows(0)("CurrentDateTime")
        End Function

        ' Returns a quoted literal, such as '2026-03-01 10:00:00'.
        Public Shared Function FormatDateTimeForMySQL(ByVal value As DateTime) As String
            Return value.ToString("\'yyyy-MM-dd HH:mm:ss\'", Globalization.CultureInfo.InvariantCulture)
        End Function

        ' Returns a quoted literal, such as '2026-03-01'.
        Public Shared Function FormatDateForMySql(ByVal value As DateTime) As String
            Return value.ToString("\'yyyy-MM-dd\'", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Sub InsertErrorDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal text As String)
            Using command As New MySqlCommand("Insert INTO StubErrorDetail(ErrorDate, ErrorText) VALUES(NOW(), @text)", conn)
                command.Parameters.AddWithValue("@text", text)
                command.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
