''' <summary>
''' Imports a material or product cost CSV into a cost group, as the back office site does:
''' Example.exe material|product FILE.csv COST_GROUP_ID STAFF_ID
''' </summary>
Module Program
    ''' <summary>
    ''' Returns the process exit code: 2 for a wrong argument count or mode word, 1 when the CSV
    ''' cannot be read or the save reports failure, and 0 only when the save succeeds.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        ' Only the count and the mode word are checked here; a cost group or staff ID that is not
        ' an integer makes CInt throw later, after the CSV has been read, instead of printing this
        ' usage text.
        If args.Length <> 4 OrElse (args(0) <> "material" AndAlso args(0) <> "product") Then
            Console.Error.WriteLine("Usage: Example.exe material|product FILE.csv COST_GROUP_ID STAFF_ID")
            Return 2
        End If
        ' When the environment variable is set it wins; otherwise the built-in local connection
        ' string is used.
        Dim connectionString As String = If(Environment.GetEnvironmentVariable("BACKOFFICE_DB"), "Server=127.0.0.1;Port=3306;User ID=backoffice;Password=backoffice;Database=backoffice")
        Dim dbUtil As New POSMySQL.POSControl.CDBUtil
        Dim resultText As String = ""
        Dim saved As Boolean

        Using conn As New MySqlConnection(connectionString)
            conn.Open()
            If args(0) = "material" Then
                Dim rows As List(Of ImportMaterialCostTable_Data) = Nothing
                ' The same predicate picks the insert/skip label printed for each row and the rows
                ' passed to the save, so the printed plan matches what is written; a row with an
                ' empty code is skipped even if it passed every CSV check.
                Dim canSave As Predicate(Of ImportMaterialCostTable_Data) = Function(r) r.CanInsertData AndAlso r.MaterialCode <> ""
                If Not clsBackOfficeSetting.Import_MateiralCost_FromCSVToList(dbUtil, conn, args(1), rows, resultText) Then
                    Console.WriteLine(resultText)
                    Return 1
                End If
                For Each row As ImportMaterialCostTable_Data In rows
                    Console.WriteLine("{0} | {1} | {2} | {3} | {4}", row.MaterialCode, row.MaterialName, row.Cost, If(canSave(row), "insert", "skip"), row.ErrorText)
                Next
                ' Only the filtered rows reach the save, and resultText is overwritten with the
                ' save's own message, which is what gets printed after the connection closes.
                saved = clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(dbUtil, conn, CInt(args(2)), rows.FindAll(canSave), CInt(args(3)), resultText)
            Else
                Dim rows As List(Of ImportProductCostTable_Data) = Nothing
                Dim canSave As Predicate(Of ImportProductCostTable_Data) = Function(r) r.CanInsertData AndAlso r.ProductCode <> ""
                If Not clsBackOfficeSetting.Import_ProductCost_FromCSVToList(dbUtil, conn, args(1), rows, resultText) Then
                    Console.WriteLine(resultText)
                    Return 1
                End If
                For Each row As ImportProductCostTable_Data In rows
                    Console.WriteLine("{0} | {1} | {2} | {3}/{4} | {5} | {6}", row.ProductCode, row.ProductName, row.Cost, row.CostMonth, row.CostYear, If(canSave(row), "insert", "skip"), row.ErrorText)
                Next
                saved = clsBackOfficeSetting.Import_ProductCost_AddProductCostList(dbUtil, conn, CInt(args(2)), rows.FindAll(canSave), CInt(args(3)), resultText)
            End If
        End Using

        Console.WriteLine("Saved: {0} {1}", saved, resultText)
        Return If(saved, 0, 1)
    End Function
End Module
