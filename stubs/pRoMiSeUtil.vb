' Stand-in for the outside library pRoMiSeUtil: only ReplaceSuitableStringForSQL, which BackOfficeSettingSQL calls.
Namespace pRoMiSeUtil
    Public Class pRoMiSeUtil
        ' Makes text safe inside a MySQL single-quoted literal: backslashes and quotes are doubled.
        Public Shared Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            If text Is Nothing Then Return ""
            Return text.Replace("\", "\\").Replace("'", "''")
        End Function
    End Class
End Namespace
