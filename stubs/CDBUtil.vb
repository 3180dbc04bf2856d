' Stand-in for the outside library POSMySQL: only the CDBUtil members that BackOfficeSettingSQL calls,
' running the SQL through MySql.Data.
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection) As DataTable
            Return List(sql, conn, Nothing)
        End Function

        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction) As DataTable
            Dim table As New DataTable
            Using adapter As New MySqlDataAdapter(New MySqlCommand(sql, conn, trans))
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ' Returns the number of rows affected.
        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection) As Integer
            Return sqlExecute(sql, conn, Nothing)
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction) As Integer
            Using command As New MySqlCommand(sql, conn, trans)
                Return command.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace
