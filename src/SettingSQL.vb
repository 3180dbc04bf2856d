' Builds and runs the SQL behind data import and cost tables. It returns flat listings of
' materials with their units and of products with their hierarchy, and it writes to the material
' and product cost tables and the cost groups. Cost rows follow a delete-then-insert pattern:
' DeleteGroupOfMaterialOrProductCostTable clears a cost group, each StringForAdd method formats
' one VALUES tuple, and the AddGroupOf methods insert the comma-joined tuples. Writes take the
' caller's transaction, so a new cost group, its shop links and its cost rows can commit or roll
' back together.
Imports POSMySQL.POSControl

Class SettingSQL
    ''' <summary>
    ''' Returns one row for each pairing of a non-deleted material with a non-deleted unit ratio of
    ''' its small unit, together with the group, dept and large-unit names. A material with no such
    ''' ratio is left out, and one with two ratios appears twice.
    ''' </summary>
    Public Shared Function ListAllMaterialAndUnitNameForImportData(ByVal dbUtil As CDBUtil _
                                                                   , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                                   ) As System.Data.DataTable
        Dim CommandSQL As String

        CommandSQL = "Select mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, " & _
                  "md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                  " m.MaterialID, m.MaterialCode, m.MaterialName, m.MaterialTypeID, m.MaterialTaxType, " & _
                  "ul.UnitLargeName, " & _
                  " ur.UnitLargeRatio, ur.UnitSmallRatio, ul.UnitLargeID, ur.UnitSmallID " & _
                  "From MaterialGroup mg, MaterialDept md, Materials m, UnitLarge ul, UnitRatio ur " & _
                  "Where mg.MaterialGroupID = md.MaterialGroupID AND " & _
                  "md.MaterialDeptID = m.MaterialDeptID AND " & _
                  "mg.Deleted = 0 AND " & _
                  "md.Deleted = 0 AND " & _
                  " m.Deleted = 0 AND " & _
                  "m.UnitSmallID = ur.UnitSmallID AND ur.Deleted = 0 AND " & _
                  "ur.UnitLargeID = ul.UnitLargeID " & _
                  ""

        ListAllMaterialAndUnitNameForImportData = dbUtil.List(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns each non-deleted product with its dept, its group and the ProductLevel its group
    ''' belongs to, flattened into one row per product.
    ''' </summary>
    Public Shared Function ListAllProductNameForImportData(ByVal dbUtil As CDBUtil _
                                                             , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                             ) As System.Data.DataTable
        Dim CommandSQL As String

        CommandSQL = "Select pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                  " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, p.ProductSet, p.VATType " & _
                  "From ProductLevel pl, ProductGroup pg, ProductDept pd, Products p " & _
                  "Where pl.ProductLevelID = pg.ProductLevelID AND " & _
                  "pg.ProductGroupID = pd.ProductGroupID AND " & _
                  "pd.ProductDeptID = p.ProductDeptID AND " & _
                  " pg.Deleted = 0 AND " & _
                  "pd.Deleted = 0 AND " & _
                  "p.Deleted = 0 " & _
                  ""

        ListAllProductNameForImportData = dbUtil.List(CommandSQL, objCnn)
    End Function


    ''' <summary>
    ''' Formats one MaterialCostTable tuple. The decimals use InvariantCulture, so the separator is
    ''' a dot: IDs 7, 2, 3 and 1 with cost 12.5 and ratio 1000 give "(7, 2, 12.5, 3, 1, 1000)". A
    ''' comma-decimal culture would split each value into two SQL values.
    ''' </summary>
    Public Shared Function StringForAddMaterialCostTable(ByVal materialID As Integer _
                                                         , ByVal materialCostGroupID As Integer _
                                                         , ByVal materialCost As Decimal _
                                                         , ByVal unitLargeID As Integer _
                                                         , ByVal unitSmallID As Integer _
                                                         , ByVal unitSmallRatio As Decimal) As String
        StringForAddMaterialCostTable = "(" & materialID & ", " & materialCostGroupID & ", " & _
                                        materialCost.ToString(CultureInfo.InvariantCulture) & ", " & unitLargeID & ", " & unitSmallID & ", " & _
                                        unitSmallRatio.ToString(CultureInfo.InvariantCulture) & ")"
    End Function

    ''' <summary>
    ''' Inserts the comma-joined tuples from StringForAddMaterialCostTable. The tuple order maps
    ''' materialCost to MaterialPrice and unitLargeID to SelectUnitLargeID.
    ''' </summary>
    Public Shared Function AddGroupOfMaterialCostTable(ByVal dbUtil As CDBUtil _
                                                       , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                       , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                       , ByVal groupOfMaterialCostTable As String _
                                                       ) As Integer
        Dim CommandSQL As String

        CommandSQL = "INSERT INTO MaterialCostTable(MaterialID, " & _
                  "MaterialCostGroupID, MaterialPrice, SelectUnitLargeID, UnitSmallID, UnitSmallRatio) VALUES " & _
                  groupOfMaterialCostTable

        AddGroupOfMaterialCostTable = dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Product counterpart of StringForAddMaterialCostTable; for example, (15, 3, 42.75) gives
    ''' "(15, 3, 42.75)".
    ''' </summary>
    Public Shared Function StringForAddProductCostTable(ByVal productID As Integer _
                                                         , ByVal productCostGroupID As Integer _
                                                         , ByVal productCost As Decimal) As String
        StringForAddProductCostTable = "(" & productID & ", " & productCostGroupID & ", " & _
                                        productCost.ToString(CultureInfo.InvariantCulture) & ")"
    End Function

    ''' <summary>
    ''' Inserts the tuples from StringForAddProductCostTable in one statement within the caller's
    ''' transaction.
    ''' </summary>
    Public Shared Function AddGroupOfProductCostTable(ByVal dbUtil As CDBUtil _
                                                       , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                       , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                       , ByVal groupOfProductCostTable As String _
                                                       ) As Integer
        Dim CommandSQL As String

        CommandSQL = "INSERT INTO ProductCostTable(ProductID, " & _
                  "ProductCostGroupID, ProductCost) VALUES " & _
                  groupOfProductCostTable

        AddGroupOfProductCostTable = dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)
    End Function


    ''' <summary>
    ''' Deletes the cost rows of one cost group from MaterialCostTable or ProductCostTable. With an
    ''' empty groupOfID every row of that cost group is removed; otherwise only the listed material
    ''' or product IDs are.
    ''' </summary>
    Public Shared Function DeleteGroupOfMaterialOrProductCostTable(ByVal dbUtil As CDBUtil _
                                                       , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                       , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                       , ByVal isMaterialCostTable As Boolean _
                                                       , ByVal costGroupID As Integer _
                                                       , ByVal groupOfID As String _
                                                       ) As Integer
        Dim CommandSQL As String
        Dim strIDColumn As String
        Dim strIDCostGroup As String
        Dim strCostTable As String

        ' The table, the cost-group column and the ID column are picked together, so one call
        ' never mixes material and product names.
        If isMaterialCostTable = True Then
            strCostTable = "MaterialCostTable"
            strIDCostGroup = "MaterialCostGroupID "
            strIDColumn = "MaterialID"
        Else
            strCostTable = "ProductCostTable"
            strIDCostGroup = "ProductCostGroupID "
            strIDColumn = "ProductID"
        End If

        CommandSQL = "Delete From " & strCostTable & " Where " & strIDCostGroup & " = " & costGroupID

        ' Example: the product table, costGroupID 3 and groupOfID "8,9" yield a delete from
        ' ProductCostTable where ProductCostGroupID = 3 AND ProductID IN (8,9).
        If groupOfID <> "" Then
            CommandSQL = CommandSQL & " AND " & strIDColumn & " IN (" & CheckedIDList(groupOfID) & ") "
        End If

        DeleteGroupOfMaterialOrProductCostTable = dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Stamps the staff member and time of the latest change on a material or product cost group.
    ''' updateDate is spliced in unquoted, so it must arrive as a ready SQL expression.
    ''' </summary>
    Public Shared Function UpdateMaterialOrProductCostGroupUpdateDate(ByVal dbUtil As CDBUtil _
                                                       , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                       , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                       , ByVal isMaterialCostGroup As Boolean _
                                                       , ByVal costGroupID As Integer _
                                                       , ByVal staffID As Integer _
                                                       , ByVal updateDate As String _
                                                       ) As Integer
        Dim CommandSQL As String
        Dim strCostGroup As String
        Dim strIDCostGroup As String

        If isMaterialCostGroup = True Then
            strCostGroup = "MaterialCostGroup"
            strIDCostGroup = "MaterialCostGroupID "
        Else
            strCostGroup = "ProductCostGroup"
            strIDCostGroup = "ProductCostGroupID "
        End If

        CommandSQL = "Update " & strCostGroup & " Set UpdateStaffID = " & staffID & _
                  ", UpdateDate = " & updateDate & " Where " & strIDCostGroup & _
                  " = " & costGroupID
        UpdateMaterialOrProductCostGroupUpdateDate = dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Lists every product cost group in start-date order, with the month and year split out by
    ''' MySQL.
    ''' </summary>
    Public Shared Function GetAllProductCostGroup(ByVal dbUtil As CDBUtil _
                                                  , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                  ) As System.Data.DataTable
        Dim CommandSQL As String

        CommandSQL = "Select ProductCostGroupID, StartDate, " & _
                     "Month(StartDate) as StartMonth, Year(StartDate) as StartYear From ProductCostGroup " & _
                     "Order By StartDate, ProductCostGroupID "
        GetAllProductCostGroup = dbUtil.List(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Creates a product cost group and returns its new ID, which is the current maximum plus one.
    ''' startDate, endDate and updateDate are spliced in unquoted and must be ready SQL expressions;
    ''' only the name is quoted and escaped.
    ''' </summary>
    Public Shared Function AddNewProductCostGroup(ByVal dbUtil As CDBUtil _
                                                  , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                  , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                  , ByVal costGroupName As String _
                                                  , ByVal startDate As String _
                                                  , ByVal endDate As String _
                                                  , ByVal staffID As Integer _
                                                  , ByVal updateDate As String _
                                                  ) As Integer
        Dim CommandSQL As String
        Dim dt As DataTable
        Dim intMaxCostGroupID As Integer

        CommandSQL = "Select Max(ProductCostGroupID) as MaxCostGroupID From ProductCostGroup "
        ' The read runs on the caller's transaction, so the maximum includes rows that transaction
        ' has already inserted.
        dt = dbUtil.List(CommandSQL, objCnn, objTrans)
        ' MAX on an empty table gives one NULL row, so both fallbacks start numbering at 1. A
        ' maximum of 5 gives 6.
        If dt.Rows.Count = 0 Then
            intMaxCostGroupID = 1
        Else
            If Not IsDBNull(dt.Rows.Item(0).Item("MaxCostGroupID")) Then
                intMaxCostGroupID = dt.Rows.Item(0).Item("MaxCostGroupID") + 1
            Else
                intMaxCostGroupID = 1
            End If
        End If

        ' The same staff ID and date fill both the insert and the update columns of a new group.
        CommandSQL = "Insert INTO ProductCostGroup(ProductCostGroupID, CostGroupName, StartDate, EndDate, " & _
                     "InsertStaffID, InsertDate, UpdateStaffID, UpdateDate) VALUES(" & _
                     intMaxCostGroupID & ", '" & _
                     pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(costGroupName) & "', " & _
                     startDate & "," & endDate & ", " & _
                     staffID & ", " & updateDate & ", " & _
                     staffID & ", " & updateDate & ") "
        dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)

        ' Returns the computed ID rather than the sqlExecute result, so callers can link shops and
        ' cost rows to the new group.
        AddNewProductCostGroup = intMaxCostGroupID
    End Function

    ''' <summary>
    ''' Rebuilds the shop links of one product cost group. Existing links are removed first so that
    ''' repeated calls don't duplicate rows. Then every non-deleted ProductLevel with IsShop = 1 and
    ''' an ID above 1 is linked.
    ''' </summary>
    Public Shared Function AddAllShopInProductCostShopLink(ByVal dbUtil As CDBUtil _
                                                           , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                           , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                           , ByVal costGroupID As Integer _
                                                           ) As Integer
        Dim CommandSQL As String

        CommandSQL = "Delete From ProductCostGroupLinkShop Where ProductCostGroupID = " & costGroupID
        dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)

        CommandSQL = "Insert INTO ProductCostGroupLinkShop(ProductCostGroupID, ProductLevelID) " & _
                     "Select " & costGroupID & ", ProductLevelID From ProductLevel Where IsShop = 1 AND " & _
                     "ProductLevelID > 1 AND Deleted = 0"
        ' Returns what sqlExecute reports for the insert; the result of the delete is dropped.
        AddAllShopInProductCostShopLink = dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Same check as in KDSSettingSQL: null or blank input passes unchanged, and any part that is
    ''' not an optionally signed whole number throws ArgumentException before SQL is built.
    ''' </summary>
    Private Shared Function CheckedIDList(ByVal groupOfID As String) As String
        If groupOfID Is Nothing OrElse groupOfID.Trim() = "" Then Return groupOfID
        Dim idValue As Long
        For Each idPart As String In groupOfID.Split(","c)
            If Not Long.TryParse(idPart.Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, idValue) Then
                Throw New ArgumentException("Invalid ID list", "groupOfID")
            End If
        Next
        Return groupOfID
    End Function
End Class
