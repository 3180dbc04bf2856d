' Builds and runs the SQL behind the back-office settings screens: shared config rows, per-shop
' and per-computer links to outside systems, inventory departments, member activation rules,
' material overhead costs and shop areas. Each Public Shared method takes a CDBUtil and an open
' MySqlConnection from the caller, builds one or more statements as text, and returns either the
' DataTable from dbUtil.List or the Integer from dbUtil.sqlExecute. The class has no fields.
' Writes repeat a few shapes: delete then insert to replace a row, make sure row ID 1 exists and
' then update it, read MAX(key) + 1 and then insert, and set Deleted = 1 to remove a row softly.
' Methods that take a MySqlTransaction run each of their statements inside it, so the caller
' commits or rolls back the whole group. Text values placed inside quotes go through
' ReplaceSuitableStringForSQL first, and ID lists go through ToIntegerIDList or
' CheckNumericValuesList.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports BackOfficeImportDataModule
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSDBSQLFront

Public Class BackOfficeSettingSQL

    ''' <summary>
    ''' Passes every argument unchanged to LoadMaterialCostTableFromCSVFileToList and returns its
    ''' Boolean. materialCostList and resultText are ByRef, so whatever that call assigns to them
    ''' reaches the caller.
    ''' </summary>
    Public Shared Function Import_MateiralCost_FromCSVToList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal csvFileName As String, ByRef materialCostList As List(Of ImportMaterialCostTable_Data), ByRef resultText As String) As Boolean
        Return LoadMaterialCostTableFromCSVFileToList(dbUtil, conn, csvFileName, materialCostList, resultText)
    End Function

    Public Shared Function GetCancanPaymentSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal payTypeID As Integer) As DataTable
        ' The LEFT OUTER JOIN keeps the pay type row even when it has no config row yet, and the
        ' cp columns then come back as DBNull. A payTypeID that matches no PayType row gives an
        ' empty table. Unlike ListCancanPaymentSetting, no Deleted or EDCType filter applies here.
        Dim sql As String = "Select pt.TypeID, pt.PayType, pt.DisplayName, cp.* From PayType pt LEFT OUTER JOIN Cancan_PaymentConfigSetting cp ON pt.TypeID = cp.PayTypeID Where pt.TypeID = " & payTypeID

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateCancanPaymentSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal payTypeID As Integer, ByVal description As String, ByVal paymentGateway As String, ByVal currency As String) As Integer
        ' Replaces the config row for this pay type by deleting first and inserting next, so the
        ' pay type ends with one row whether or not it had one before. Columns left out of the
        ' INSERT take their table defaults on every save. The Integer returned is the INSERT's.
        Dim sql As String = "Delete From Cancan_PaymentConfigSetting Where PayTypeID = " & payTypeID
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO Cancan_PaymentConfigSetting(PayTypeID, Description, PaymentGateway, Currency) VALUES(" & payTypeID & ", '" & ReplaceSuitableStringForSQL(description) & "', '" & ReplaceSuitableStringForSQL(paymentGateway) & "', '" & ReplaceSuitableStringForSQL(currency) & "') "

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function GetCancanConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Reads only the row with ID 1, which is the only row UpdateCancanConfigSetting writes. An
        ' empty table means the setting has never been saved.
        Dim sql As String = "Select * From Cancan_ConfigSetting Where ID = 1 "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateCancanConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal paymentURL As String, ByVal APIKey As String) As Integer
        ' Uses the same delete-then-insert replacement as the pay type setting, fixed to ID 1. Any
        ' column not named in the INSERT is reset to its default on each save instead of keeping
        ' an earlier value.
        Dim sql As String = "Delete From Cancan_ConfigSetting Where ID = 1 "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Insert INTO Cancan_ConfigSetting(ID, Cancan_PaymentURL, Cancan_API_Key) VALUES(1, '" & ReplaceSuitableStringForSQL(paymentURL) & "', '" & ReplaceSuitableStringForSQL(APIKey) & "') "

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function ListCancanPaymentSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Lists every non-deleted pay type with this one EDCType value, each paired with its
        ' config row if it has one. The cp columns are DBNull for pay types not configured yet.
        Dim sql As String = "Select pt.TypeID, pt.PayType, pt.DisplayName, cp.* From PayType pt LEFT OUTER JOIN Cancan_PaymentConfigSetting cp ON pt.TypeID = cp.PayTypeID Where pt.Deleted = 0 AND pt.EDCType = 110 Order By pt.TypeID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function GetQRSurveySetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal settingID As Integer) As DataTable
        Dim sql As String = "Select * From QRSurvey_ConfigSetting "

        ' A settingID of 0 or below drops the WHERE and returns every setting. The same method
        ' therefore serves both the full list and the single-record read.
        If settingID > 0 Then
            sql &= " Where SettingID = " & settingID & " "
        End If

        sql &= " Order By SettingID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function DeleteQRSurveyConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal qrSettingID As Integer) As Integer
        ' Link rows go first and the setting second, so no QRSurvey_ShopLink row is left with a
        ' SettingID that has been deleted. Only the second statement's result is returned.
        Dim sql As String = "Delete From QRSurvey_ShopLink Where SettingID = " & qrSettingID
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Delete From QRSurvey_ConfigSetting Where SettingID = " & qrSettingID
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function UpdateQRSurveyConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal qrSettingID As Integer, ByVal brandCode As String, ByVal domain As String, ByVal description As String) As Integer
        Dim sql As String
        ' Updates in place by SettingID. An unknown ID changes nothing and adds no row; only
        ' AddNewQRSurveyConfigSetting creates settings.
        sql = "Update QRSurvey_ConfigSetting Set BrandCode = '" & ReplaceSuitableStringForSQL(brandCode) & "', SurveyDomain = '" & ReplaceSuitableStringForSQL(domain) & "', Description = '" & ReplaceSuitableStringForSQL(description) & "' Where SettingID = " & qrSettingID

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function AddNewQRSurveyConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal brandCode As String, ByVal domain As String, ByVal description As String) As Integer
        ' The next ID is MAX(SettingID) + 1. On an empty table MAX gives one row holding DBNull,
        ' and the inner check turns that into 1; the Rows.Count test also yields 1. Example:
        ' existing IDs 1, 2 and 5 give 6, so gaps are not reused.
        Dim sql As String = "Select Max(SettingID) as MaxSettingID From QRSurvey_ConfigSetting "
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        Dim newSettingID As Integer

        If dt.Rows.Count = 0 Then
            newSettingID = 1
        Else
            If IsDBNull(dt.Rows(0)("MaxSettingID")) = True Then
                newSettingID = 1
            Else
                newSettingID = dt.Rows(0)("MaxSettingID") + 1
            End If

        End If

        sql = "Insert INTO QRSurvey_ConfigSetting(SettingID, BrandCode, SurveyDomain, Description) VALUES(" & newSettingID & ", '" & ReplaceSuitableStringForSQL(brandCode) & "', '" & ReplaceSuitableStringForSQL(domain) & "', '" & ReplaceSuitableStringForSQL(description) & "') "
        dbUtil.sqlExecute(sql, objCnn)

        ' Returns the new SettingID instead of the INSERT's result, so the caller can link shops
        ' to it through UpdateQRSurveyShopLink.
        Return newSettingID

    End Function

    Public Shared Function ListQRSurveyShopLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal qrSettingID As Integer) As DataTable
        ' Returns the raw link rows for one setting. They hold ProductLevelID only; no shop names
        ' are joined in.
        Dim sql As String = "Select * From QRSurvey_ShopLink Where SettingID = " & qrSettingID

        Return dbUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Replaces all shop links for the setting, and an empty groupOfSelectShop (or one of only
    ''' commas and spaces) just clears them. A list that is not all integers throws first.
    ''' The INSERT ... SELECT from ProductLevel adds only IDs that exist there, so unknown IDs are
    ''' dropped without an error. Always returns 0.
    ''' </summary>
    Public Shared Function UpdateQRSurveyShopLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal qrSettingID As Integer, ByVal groupOfSelectShop As String) As Integer
        Dim sql As String
        ' Parsing runs before the delete, so a list that throws leaves the existing links as they
        ' were.
        Dim shopIDs As String = ToIntegerIDList(groupOfSelectShop)

        sql = "Delete From QRSurvey_ShopLink Where SettingID = " & qrSettingID
        dbUtil.sqlExecute(sql, objCnn)

        ' shopIDs is empty when the input is Nothing, empty or only separators. This check skips
        ' the INSERT in that case, because an IN list with nothing inside is not valid SQL.
        If shopIDs <> "" Then
            sql = "Insert INTO QRSurvey_ShopLink(SettingID, ProductLevelID) Select " & qrSettingID & ", ProductLevelID From ProductLevel Where ProductLevelID IN (" & shopIDs & ") "
            dbUtil.sqlExecute(sql, objCnn)
        End If

        Return 0
    End Function

    Public Shared Function ListAllShopData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Leaves out deleted rows, master shops and every ProductLevelID of 1 or below, sorted by
        ' ID. There is no IsShop filter, unlike ListBuzzeBeeShopConfig.
        Dim sql As String = "Select ProductLevelID, ProductLevelCode, ProductLevelName From ProductLevel Where Deleted = 0 AND MasterShop = 0 AND ProductLevelID > 1 Order By ProductLevelID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function GetInventoryDepartment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal departmentID As Integer) As DataTable
        Dim sql As String = "Select * From Department Where Deleted = 0 "

        ' An ID of 0 or below returns all non-deleted departments. A positive ID narrows the
        ' result to that one, and a soft-deleted department is not returned even by its own ID.
        If departmentID > 0 Then
            sql &= " AND DepartmentID = " & departmentID & " "
        End If

        sql &= " Order By DepartmentID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function DeleteInventoryDepartment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal departmentID As Integer) As Integer
        ' Soft delete: the row stays with Deleted = 1. AddNewInventoryDepartment's MAX still
        ' counts it, so its DepartmentID is never handed out again.
        Dim sql As String = "Update Department Set Deleted = 1 Where DepartmentID = " & departmentID

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function AddNewInventoryDepartment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal departmentCode As String, ByVal departmentName As String) As Integer
        ' Uses the same MAX + 1 scheme as the QR survey setting. Deleted departments stay in the
        ' table, so the new ID is above every ID used before. Example: IDs 1 to 4, with 4 deleted,
        ' give 5.
        Dim sql As String = "Select Max(DepartmentID) as MaxDepartmentID From Department "
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        Dim newDepartmentID As Integer
        If dt.Rows.Count = 0 Then
            newDepartmentID = 1
        Else
            If IsDBNull(dt.Rows(0)("MaxDepartmentID")) = True Then
                newDepartmentID = 1
            Else
                newDepartmentID = dt.Rows(0)("MaxDepartmentID") + 1
            End If
        End If

        sql = "Insert INTO Department(DepartmentID, DepartmentCode, DepartmentName, Deleted) VALUES(" & newDepartmentID & ", '" & ReplaceSuitableStringForSQL(departmentCode) & "', '" & ReplaceSuitableStringForSQL(departmentName) & "', 0) "
        dbUtil.sqlExecute(sql, objCnn)

        ' Returns the new DepartmentID, not the INSERT's result.
        Return newDepartmentID

    End Function

    Public Shared Function UpdateInventoryDepartment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal departmentID As Integer, ByVal departmentCode As String, ByVal departmentName As String) As Integer
        ' Rewrites only the code and the name. The Deleted flag is left as it is, so this cannot
        ' bring back a deleted department.
        Dim sql As String = "Update Department Set DepartmentCode = '" & ReplaceSuitableStringForSQL(departmentCode) & "', DepartmentName = '" & ReplaceSuitableStringForSQL(departmentName) & "' Where DepartmentID = " & departmentID

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function ListAvailableSaleMode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sql As String = "Select * From SaleMode Where Deleted = 0 Order By SaleModeID"
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListAllPrinter(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Printers with PrinterID 0 or below are left out along with deleted ones.
        Dim sql As String = "Select * From Printers Where Deleted = 0 AND PrinterID > 0 Order By PrinterID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function GetDeliveryTransactionConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Reads the whole table with no WHERE. UpdateDeliveryTransactionConfigSetting writes only
        ' the row with ID 1.
        Dim sql As String = "Select * From DeliveryTransactionConfigSetting "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateDeliveryTransactionConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal printerID As String _
                                , ByVal newLineChar As String _
                                , ByVal isPrintIncludePrice As Integer _
                                , ByVal printSaleMode1 As Integer _
                                , ByVal printSaleMode2 As Integer _
                                , ByVal printSaleMode3 As Integer _
                                , ByVal printSaleMode4 As Integer _
                                , ByVal printSaleMode5 As Integer _
                                ) As Integer
        'Check record exist, if not, insert first
        Dim sql As String = "Select * From DeliveryTransactionConfigSetting Where ID = 1"
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        ' A row holding only ID 1 is inserted first, so the UPDATE below always has a row to
        ' change. On later calls the SELECT finds that row and the insert is skipped.
        If dt.Rows.Count = 0 Then
            sql = "Insert INTO DeliveryTransactionConfigSetting(ID) VALUES(1) "

            dbUtil.sqlExecute(sql, objCnn)
        End If

        ' printerID is stored as quoted text in PrinterIDForJobOrder. The price flag and the five
        ' sale-mode values are written as bare integers. The method returns the UPDATE's result.
        sql = "Update DeliveryTransactionConfigSetting Set PrinterIDForJobOrder = '" & ReplaceSuitableStringForSQL(printerID) & "', NewLineChar = '" & ReplaceSuitableStringForSQL(newLineChar) & "', PrintIncludePrice = " & isPrintIncludePrice & ", PrintSaleMode1 = " & printSaleMode1 & ", PrintSaleMode2 = " & printSaleMode2 & ", PrintSaleMode3 = " & printSaleMode3 & ", PrintSaleMode4 = " & printSaleMode4 & ", PrintSaleMode5 = " & printSaleMode5 & " Where ID = 1 "

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function GetBuzzeBeeConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Reads the whole table. The update method below writes only row ID 1.
        Dim sql As String = "Select * From BuzzeBee_ConfigSetting "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateBuzzeBeeConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal url As String, ByVal token As String, ByVal brandID As String, ByVal messageForVoidManualPayment As String, ByVal useSSLTLS As Integer) As Integer
        'Check record exist, if not, insert first
        Dim sql As String = "Select * From BuzzeBee_ConfigSetting Where ID = 1"
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        ' Uses the same ensure-then-update pattern on row ID 1 as the delivery setting.
        If dt.Rows.Count = 0 Then
            sql = "Insert INTO BuzzeBee_ConfigSetting(ID) VALUES(1) "

            dbUtil.sqlExecute(sql, objCnn)
        End If

        Dim additionalField As String = ""

        ' The check reads dt.Columns from the SELECT * above, so UseSSLTLS12 is written only when
        ' that result carries the column, and the same UPDATE runs on a table without it. Example:
        ' when the column exists and useSSLTLS = 1, additionalField becomes ", UseSSLTLS12 = 1".
        If dt.Columns.Contains("UseSSLTLS12") = True Then
            additionalField &= ", UseSSLTLS12 = " & useSSLTLS
        End If

        ' additionalField starts with its own comma, so it joins right after the closing quote of
        ' the last text value and before Where.
        sql = "Update BuzzeBee_ConfigSetting Set WebService_URL = '" & ReplaceSuitableStringForSQL(url) & "', WebService_Token = '" & ReplaceSuitableStringForSQL(token) & "', BrandID = '" & ReplaceSuitableStringForSQL(brandID) & "', MessageForVoidManualPayment = '" & ReplaceSuitableStringForSQL(messageForVoidManualPayment) & "'" & additionalField & " Where ID = 1 "

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function ListBuzzeBeeShopConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Unlike ListAllShopData, this also requires IsShop = 1. The branch ID column is DBNull
        ' for a shop that has no saved row yet.
        Dim sql As String = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, bz.BuzzeBee_BranchID From ProductLevel pl LEFT OUTER JOIN BuzzeBee_ShopSetting bz ON pl.ProductLevelID = bz.ProductLevelID Where pl.IsShop = 1 AND pl.MasterShop = 0 AND pl.Deleted = 0 AND pl.ProductLevelID > 1 Order By pl.ProductLevelID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateBuzzeBeeShopConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal buzzeBeeBranchID As String, ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        ' Deletes and then inserts inside the caller's transaction, so a rollback restores the old
        ' branch row too. updateDate goes into the SQL without quotes, so the caller must pass
        ' text that is already a valid SQL value, such as a quoted date literal.
        Dim sql As String = "Delete From BuzzeBee_ShopSetting Where ProductLevelID = " & shopID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Insert INTO BuzzeBee_ShopSetting(ProductLevelID, BuzzeBee_BranchID, UpdateStaffID, UpdateDate) VALUES(" & shopID & ", '" & ReplaceSuitableStringForSQL(buzzeBeeBranchID) & "'," & updateStaffID & ", " & updateDate & ") "

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function ListBuzzeBeePaymentCondition(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal payTypeID As Integer) As DataTable
        Dim addCriteria As String

        ' A value of 0 or below lists all pay types of this EDCType, and a positive value narrows
        ' to that one. Both branches end in a space, so the text joins cleanly with Order By.
        If payTypeID > 0 Then
            addCriteria = " AND pt.TypeID = " & payTypeID & " "
        Else
            addCriteria = " "
        End If

        Dim sql As String = "Select pt.TypeID, pt.PayType, pt.DisplayName, bz.* From PayType pt LEFT OUTER JOIN BuzzeBee_PayTypeCheckCodeCondition bz ON pt.TypeID = bz.PayTypeID Where pt.Deleted = 0 AND pt.EDCType = 15 " & addCriteria & "Order By pt.TypeID "

        Return dbUtil.List(sql, objCnn)

    End Function

    Public Shared Function UpdateBuzzeBeePaymentCondition(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal payTypeID As Integer, ByVal startCharacter As String, ByVal validLen_Start As Integer, ByVal validLen_End As Integer _
                                                          , ByVal numericOnly As Integer, ByVal isManualPayment As Integer) As Integer
        ' Replaces the condition row by delete and insert, one row per pay type. StartCharacter is
        ' stored as quoted text; both length bounds and both flags are stored as the integers
        ' passed in.
        Dim sql As String = "Delete From BuzzeBee_PayTypeCheckCodeCondition Where PayTypeID = " & payTypeID
        dbUtil.sqlExecute(sql, objCnn)

        sql = "INSERT INTO BuzzeBee_PayTypeCheckCodeCondition(PayTypeID, StartCharacter, ValidLength_Start, ValidLength_End, NumericOnly, IsManualPayment) VALUES(" & payTypeID & ", '" & ReplaceSuitableStringForSQL(startCharacter) & "', " & validLen_Start & ", " & validLen_End & ", " & numericOnly & ", " & isManualPayment & ") "

        Return dbUtil.sqlExecute(sql, objCnn)

    End Function

    Public Shared Function ListAllComputerInShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim addCriteria As String

        If shopID > 0 Then
            addCriteria = " AND ca.ProductLevelID = " & shopID & " "
        Else
            addCriteria = " "
        End If

        ' The comma join gives one row per ComputerAccess row. With shopID 0, a computer linked to
        ' several shops is listed once for each of them. Only the computer's Deleted flag is
        ' checked, and there is no ComputerType filter, unlike the config lists below.
        Dim sql As String = "Select c.ComputerID, c.ComputerName From ComputerAccess ca, ComputerName c  Where c.Deleted = 0 AND ca.ComputerID = c.ComputerID " & addCriteria & "Order By c.ComputerID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListBuzzeBeeComputerConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim addCriteria As String

        If shopID > 0 Then
            addCriteria = " AND ca.ProductLevelID = " & shopID & " "
        Else
            addCriteria = " "
        End If

        ' The INNER JOINs keep only computers of ComputerType 0 that are linked to a non-deleted
        ' shop. The LEFT JOIN returns the terminal ID as DBNull when none has been saved. With
        ' shopID 0, a computer appears once per shop it is linked to.
        Dim sql As String = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, c.ComputerID, c.ComputerName, bz.BuzzeBee_TerminalID From ComputerAccess ca INNER JOIN ProductLevel pl ON pl.ProductLevelID = ca.ProductLevelID  INNER JOIN ComputerName c ON ca.ComputerID = c.ComputerID  LEFT OUTER JOIN BuzzeBee_ComputerSetting bz ON c.ComputerID = bz.ComputerID Where c.Deleted = 0 AND pl.Deleted = 0 AND c.ComputerType = 0 " & addCriteria & "Order By pl.ProductLevelID, c.ComputerID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateBuzzeBeeComputerConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal computerID As Integer, ByVal buzzeBeeTerminalID As String, ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        ' Delete then insert keyed by ComputerID, inside the caller's transaction. The terminal ID
        ' is written together with UpdateStaffID and the unquoted updateDate.
        Dim sql As String = "Delete From BuzzeBee_ComputerSetting Where ComputerID = " & computerID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Insert INTO BuzzeBee_ComputerSetting(ComputerID, BuzzeBee_TerminalID, UpdateStaffID, UpdateDate) VALUES(" & computerID & ", '" & ReplaceSuitableStringForSQL(buzzeBeeTerminalID) & "'," & updateStaffID & ", " & updateDate & ") "

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function GetValueDesignConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sql As String = "Select * From ValueDesign_ConfigSetting "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateValueDesignConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal isUseServiceAPI As Integer, ByVal ipAddress As String, ByVal portNo As String _
                                                , ByVal apiServiceURL As String, ByVal apiAccessKey As String, ByVal apiPINCode As String, ByVal apiVersion As String, ByVal sendRewardPointToValueDesign As Integer) As Integer
        'Check record exist, if not, insert first
        Dim sql As String = "Select * From ValueDesign_ConfigSetting Where ID = 1"
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        ' Uses the same ensure-then-update pattern on row ID 1 as the other config tables.
        If dt.Rows.Count = 0 Then
            sql = "Insert INTO ValueDesign_ConfigSetting(ID) VALUES(1) "

            dbUtil.sqlExecute(sql, objCnn)
        End If

        Dim additionalField As String = ""

        ' Uses the same schema check as the SSL column above, here for the reward-point column.
        ' The added text ends in a space, so it sits cleanly before Where.
        If dt.Columns.Contains("IsSendRewardPointToValueDesign") = True Then
            additionalField &= ", IsSendRewardPointToValueDesign = " & sendRewardPointToValueDesign & " "
        End If

        ' portNo is stored as quoted text, not as a number, while isUseServiceAPI is written as a
        ' bare integer.
        sql = "Update ValueDesign_ConfigSetting Set IsUseServiceAPI = " & isUseServiceAPI & ", Host_IPAddress = '" & ReplaceSuitableStringForSQL(ipAddress) & "', Host_PortNo = '" & ReplaceSuitableStringForSQL(portNo) & "', API_ServiceURL = '" & ReplaceSuitableStringForSQL(apiServiceURL) & "', API_AccessKey = '" & ReplaceSuitableStringForSQL(apiAccessKey) & "', API_PINCode = '" & ReplaceSuitableStringForSQL(apiPINCode) & "', API_Version = '" & ReplaceSuitableStringForSQL(apiVersion) & "' " & additionalField & " Where ID = 1 "

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function ListValueDesignComputerConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim addCriteria As String

        If shopID > 0 Then
            addCriteria = " AND ca.ProductLevelID = " & shopID & " "
        Else
            addCriteria = " "
        End If

        ' Has the same shop and computer joins and the same shopID handling as the terminal list
        ' above, but LEFT JOINs a different setting table. Example: shopID 3 keeps only computers
        ' linked to ProductLevelID 3.
        Dim sql As String = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, c.ComputerID, c.ComputerName, bz.ValueDesign_TerminalID From ComputerAccess ca INNER JOIN ProductLevel pl ON pl.ProductLevelID = ca.ProductLevelID  INNER JOIN ComputerName c ON ca.ComputerID = c.ComputerID  LEFT OUTER JOIN ValueDesign_ComputerSetting bz ON c.ComputerID = bz.ComputerID Where c.Deleted = 0 AND pl.Deleted = 0 AND c.ComputerType = 0 " & addCriteria & "Order By pl.ProductLevelID, c.ComputerID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateValueDesignComputerConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal computerID As Integer, ByVal valueDesignTerminalID As String, ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        ' Deletes then inserts per ComputerID inside the caller's transaction, following the same
        ' pattern as the other terminal setting.
        Dim sql As String = "Delete From ValueDesign_ComputerSetting Where ComputerID = " & computerID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Insert INTO ValueDesign_ComputerSetting(ComputerID, ValueDesign_TerminalID, UpdateStaffID, UpdateDate) VALUES(" & computerID & ", '" & ReplaceSuitableStringForSQL(valueDesignTerminalID) & "'," & updateStaffID & ", " & updateDate & ") "

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function ListLinkToOtherSystemFeature(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sql As String = "Select * From LinkOtherSystemFeature "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function OtherSystem_SetAvailableFeature(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal systemTypeID As Integer, ByVal isOpenFeature As Integer) As Integer
        ' Sets IsAvailable for one SystemTypeID only. The permission items and EDC types tied to a
        ' system are switched separately by the OtherSystem_SetFeatureFor methods below.
        Dim sql As String = "Update LinkOtherSystemFeature Set IsAvailable = " & isOpenFeature & " Where SystemTypeID = " & systemTypeID

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function OtherSystem_SetFeatureForBuzzeBee(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal isOpenFeature As Integer) As Integer
        Dim deleteFlag As Integer
        ' An isOpenFeature of exactly 1 maps to Deleted = 0, which shows the items. Any other
        ' value, 0 or 2 alike, maps to Deleted = 1, which hides them.
        If isOpenFeature = 1 Then
            deleteFlag = 0
        Else
            deleteFlag = 1
        End If

        Dim sql As String

        ' The permission item is switched before the EDC type. The Integer returned comes from the
        ' EDC type update only.
        sql = "Update PermissionItem Set Deleted = " & deleteFlag & " Where PermissionItemID IN (22005) "
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Update EDC_TypeName Set Deleted = " & deleteFlag & " Where EDCTypeID IN (15) "
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function OtherSystem_SetFeatureForValueDesign(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal isOpenFeature As Integer) As Integer
        Dim deleteFlag As Integer
        If isOpenFeature = 1 Then
            deleteFlag = 0
        Else
            deleteFlag = 1
        End If

        Dim sql As String

        sql = "Update PermissionItem Set Deleted = " & deleteFlag & " Where PermissionItemID IN (22006) "
        dbUtil.sqlExecute(sql, objCnn)

        ' Two EDC type IDs are switched together with the one permission item, all using the same
        ' deleteFlag.
        sql = "Update EDC_TypeName Set Deleted = " & deleteFlag & " Where EDCTypeID IN (16,17) "
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function OtherSystem_SetFeatureForiNetLoga(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal isOpenFeature As Integer) As Integer
        Dim deleteFlag As Integer
        If isOpenFeature = 1 Then
            deleteFlag = 0
        Else
            deleteFlag = 1
        End If

        Dim sql As String

        ' Unlike the two methods above, this switches only a permission item and no EDC type, so
        ' it returns that update's result.
        sql = "Update PermissionItem Set Deleted = " & deleteFlag & " Where PermissionItemID IN (22009) "
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function GetiNetLogaConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sql As String = "Select * From iNetLoga_ConfigSetting "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateiNetLogaConfigSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal url As String, ByVal userName As String, ByVal password As String _
                                                       , ByVal logaCardID As String, ByVal defaultAddMemberGroupID As Integer, ByVal useSSLTLS As Integer) As Integer
        'Check record exist, if not, insert first
        Dim sql As String = "Select * From iNetLoga_ConfigSetting Where ID = 1"
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        ' Uses the same ensure-then-update pattern on row ID 1.
        If dt.Rows.Count = 0 Then
            sql = "Insert INTO iNetLoga_ConfigSetting(ID) VALUES(1) "

            dbUtil.sqlExecute(sql, objCnn)
        End If

        Dim additionalField As String = ""

        If dt.Columns.Contains("UseSSLTLS12") = True Then
            additionalField &= ", UseSSLTLS12 = " & useSSLTLS
        End If

        ' defaultAddMemberGroupID is written as a bare integer. additionalField brings its own
        ' leading comma, so it follows that value with no separator added here.
        sql = "Update iNetLoga_ConfigSetting Set WebService_URL = '" & ReplaceSuitableStringForSQL(url) & "', WebService_UserName = '" & ReplaceSuitableStringForSQL(userName) & "', WebService_Password = '" & ReplaceSuitableStringForSQL(password) & "', LogaCardID = '" & ReplaceSuitableStringForSQL(logaCardID) & "', DefaultAddMemberGroupID = " & defaultAddMemberGroupID & additionalField & " Where ID = 1 "

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function ListMemberGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Leaves out deleted groups and MemberGroupID 0 and 1, sorted by code and then by name.
        Dim sql As String = "Select MemberGroupID, MemberGroupCode, MemberGroupName From MemberGroup Where Deleted =0 AND MemberGroupID > 1 Order By MemberGroupCode, MemberGroupName "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function TELROMEX_DeleteSAPReconAccount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reconID As Integer) As Integer
        ' This is a hard delete. If the removed row held the highest ReconID, the next add reuses
        ' that ID. Example: IDs 1 to 3, delete 3, and the next add gets 3 again.
        Dim sql As String = "Delete From SAP_TextFileMappingReconAccount Where ReconID = " & reconID
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function TELROMEX_UpdateSAPReconAccount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reconID As Integer, ByVal reconAccount As String, ByVal glAccount As String, ByVal vendorCode As String, ByVal checkVendorType As Integer) As Integer
        Dim sql As String = "Update SAP_TextFileMappingReconAccount Set ReconAccount = '" & ReplaceSuitableStringForSQL(reconAccount) & "', GLAccount = '" & ReplaceSuitableStringForSQL(glAccount) & "', VendorCode = '" & ReplaceSuitableStringForSQL(vendorCode) & "', CheckForVendorType = " & checkVendorType & " Where ReconID = " & reconID

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function TELROMEX_AddNewSAPReconAccount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reconAccount As String, ByVal glAccount As String, ByVal vendorCode As String, ByVal checkVendorType As Integer) As Integer
        ' Uses MAX + 1 again. The alias ReconID names only this result column, and the Not
        ' IsDBNull test is the same empty-table check written the other way round.
        Dim sql As String = "Select Max(ReconID) as ReconID From SAP_TextFileMappingReconAccount "
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        Dim reconID As Integer

        If dt.Rows.Count = 0 Then
            reconID = 1
        Else
            If Not IsDBNull(dt.Rows(0)("ReconID")) Then
                reconID = dt.Rows(0)("ReconID") + 1
            Else
                reconID = 1
            End If
        End If

        sql = "Insert INTO SAP_TextFileMappingReconAccount(ReconID, ReconAccount, GLAccount, VendorCode, CheckForVendorType) VALUES(" & reconID & ", '" & ReplaceSuitableStringForSQL(reconAccount) & "', '" & ReplaceSuitableStringForSQL(glAccount) & "' , '" & ReplaceSuitableStringForSQL(vendorCode) & "', " & checkVendorType & ") "
        dbUtil.sqlExecute(sql, objCnn)

        ' Returns the new ReconID, not the INSERT's result.
        Return reconID
    End Function

    Public Shared Function TELROMEX_ListAllMappingSAPReconAccount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Sorted by the account text, not by ReconID.
        Dim sql As String = "Select * From SAP_TextFileMappingReconAccount Order By ReconAccount "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function TELROMEX_GetMappingSAPReconAccount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal reconID As Integer) As DataTable
        Dim sql As String = "Select * From SAP_TextFileMappingReconAccount Where ReconID = " & reconID

        Return dbUtil.List(sql, objCnn)
    End Function


    Public Shared Function GetMemberFrontFeature(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sql As String = "Select * From MemberFrontFeature "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateMemberFrontFeature(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal addNewOrActivate As Integer, ByVal cancelActivateMember As Integer, ByVal renewMember As Integer, ByVal noDayCanReNew As Integer, ByVal canEditMember As Integer, ByVal canEditExpireDate As Integer, ByVal retrieveUDD As Integer, ByVal retrieveHistoryChange As Integer) As Integer
        'Check record exist, if not, insert first
        Dim sql As String = "Select * From MemberFrontFeature Where SettingID = 1"
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        ' Uses the same ensure-then-update pattern, here keyed by SettingID 1.
        If dt.Rows.Count = 0 Then
            sql = "Insert INTO MemberFrontFeature(SettingID) VALUES(1) "

            dbUtil.sqlExecute(sql, objCnn)
        End If

        ' All eight values are written as bare integers into row SettingID 1, replacing every
        ' feature column at once.
        sql = "Update MemberFrontFeature Set AddNewOrActivatedMember = " & addNewOrActivate & ", CancelActivateMember = " & cancelActivateMember & ", ReNewMember = " & renewMember & ", NoDayCanReNewMember = " & noDayCanReNew & ", CanEditMember = " & canEditMember & ", AllowEditExpireDate = " & canEditExpireDate & ", RetrieveFromHQ_UDD = " & retrieveUDD & ", RetrieveFromHQ_HistoryChangeMember = " & retrieveHistoryChange & " Where SettingID = 1 "

        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function ListMemberActivateReNewSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal settingFor As Integer, ByVal settingID As Integer) As DataTable
        Dim addCri As String
        ' A settingID of 0 or below lists every non-deleted setting for this settingFor, and a
        ' positive one narrows further. addCri always ends in a space so it joins with Order By.
        If settingID <= 0 Then
            addCri = " "
        Else
            addCri = " AND SettingID = " & settingID & " "
        End If

        Dim sql As String = "Select * From MemberActivateRenewSetting Where Deleted = 0 AND SettingFor = " & settingFor & addCri & "Order By Description "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateMemberActivateReNewSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal settingID As Integer, ByVal description As String, ByVal expireDateType As Integer, ByVal numberExpireDate As Integer _
                                                       , ByVal isEndOfMonthYear As Integer, ByVal isDefaultSetting As Integer, ByVal staffID As Integer, ByVal updateDate As String) As Integer
        ' SettingFor and Deleted are not changed, so a setting stays with the group it was created
        ' for. IsDefaultSetting is written for this row only; other rows keep their own value.
        Dim sql As String = "Update MemberActivateRenewSetting Set Description = '" & ReplaceSuitableStringForSQL(description) & "', MemberExpireDateType = " & expireDateType & ", NumberOfExpireDate = " & numberExpireDate & ", IsAtEndOfMonthYear = " & isEndOfMonthYear & ", IsDefaultSetting = " & isDefaultSetting & ", UpdateStaffID = " & staffID & ", UpdateDate = " & updateDate & " Where SettingID = " & settingID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function AddNewMemberActivateReNewSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal settingFor As Integer, ByVal description As String, ByVal expireDateType As Integer, ByVal numberExpireDate As Integer _
                                                       , ByVal isEndOfMonthYear As Integer, ByVal isDefaultSetting As Integer, ByVal staffID As Integer, ByVal updateDate As String) As Integer
        Dim sql As String = "Select Max(SettingID) as MaxID From MemberActivateRenewSetting"
        ' MAX is read inside objTrans and covers every SettingFor and every deleted row, so IDs
        ' are unique across the whole table. newID is returned, and it is the first value of the
        ' member group tuples built below.
        Dim dt As DataTable = dbUtil.List(sql, objCnn, objTrans)
        Dim newID As Integer

        If dt.Rows.Count = 0 Then
            newID = 1
        Else
            If IsDBNull(dt.Rows(0)("MaxID")) Then
                newID = 1
            Else
                newID = dt.Rows(0)("MaxID") + 1
            End If


        End If

        sql = "INSERT INTO MemberActivateRenewSetting(SettingID, SettingFor, Description, MemberExpireDateType, NumberOfExpireDate, IsAtEndOfMonthYear, IsDefaultSetting, Deleted, UpdateStaffID, UpdateDate) VALUES(" & newID & ", " & settingFor & ", '" & ReplaceSuitableStringForSQL(description) & "', " & expireDateType & ", " & numberExpireDate & ", " & isEndOfMonthYear & ", " & isDefaultSetting & ", 0, " & staffID & ", " & updateDate & ") "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        Return newID

    End Function

    Public Shared Function DeleteMemberActivateReNewSettingAllMemberGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal settingID As Integer) As Integer
        ' Clears every member group link of one setting. Together with the add below, this
        ' replaces the links.
        Dim sql As String = "Delete From MemberActivateSetting_MemberGroup Where SettingID = " & settingID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function AddMemberActivateReNewSettingMemberGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfActivateMemberGroup As String) As Integer
        ' groupOfActivateMemberGroup must hold one or more tuples from
        ' StringForAddMemberActivateReNewSettingMemberGroup joined by commas, e.g. "(4, 2) , (4,
        ' 3) ". CheckNumericValuesList throws on any letter or quote before the statement runs.
        Dim sql As String = "INSERT INTO MemberActivateSetting_MemberGroup(SettingID, MemberGroupID) VALUES " & CheckNumericValuesList(groupOfActivateMemberGroup)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function StringForAddMemberActivateReNewSettingMemberGroup(ByVal settingID As Integer, ByVal memberGroupID As Integer) As String
        ' Example: settingID 4 and memberGroupID 2 give "(4, 2) " with a trailing space. No comma
        ' is added here, so the tuples are joined by the caller.
        Return "(" & settingID & ", " & memberGroupID & ") "
    End Function

    Public Shared Function ListMaterialOverHeadGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal overHeadGroupID As Integer) As DataTable
        Dim sql As String = "Select * From MaterialOverHeadCostGroup "
        ' An ID of 0 or below lists every overhead group, including all date ranges.
        If overHeadGroupID > 0 Then
            sql &= " Where MaterialOverHeadGroupID = " & overHeadGroupID
        End If
        sql &= " Order By MaterialOverHeadGroupID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function InsertMaterialOverHeadGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupName As String _
                                                       , ByVal startDate As String, ByVal endDate As String, ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        Dim sql As String = "Select MAX(MaterialOverHeadGroupID) as MaxGroupID From MaterialOverHeadCostGroup "
        ' MAX + 1 is read in the caller's transaction. Unlike the add methods that return their
        ' new ID, this returns the INSERT's result.
        Dim dt As DataTable = dbUtil.List(sql, objCnn, objTrans)
        Dim newID As Integer

        If dt.Rows.Count = 0 Then
            newID = 1
        Else
            If IsDBNull(dt.Rows(0)("MaxGroupID")) Then
                newID = 1
            Else
                newID = dt.Rows(0)("MaxGroupID") + 1
            End If
        End If

        ' startDate and endDate, like updateDate, are placed in the SQL unquoted, so each must
        ' already be a valid SQL value. The one staff ID and date fill both the Insert and the
        ' Update audit columns.
        sql = "INSERT INTO MaterialOverHeadCostGroup(MaterialOverHeadGroupID, OverHeadGroupName, StartDate, EndDate, InsertStaffID, InsertDate, UpdateStaffID, UpdateDate) VALUES(" & newID & ", '" & ReplaceSuitableStringForSQL(groupName) & "', " & startDate & "," & endDate & ", " & updateStaffID & ", " & updateDate & ", " & updateStaffID & ", " & updateDate & ") "

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function UpdateMaterialOverHeadGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupID As Integer, ByVal groupName As String _
                                                       , ByVal startDate As String, ByVal endDate As String, ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        ' InsertStaffID and InsertDate are not touched, so the creation stamp is kept.
        Dim sql As String = "Update MaterialOverHeadCostGroup Set OverHeadGroupName = '" & ReplaceSuitableStringForSQL(groupName) & "', StartDate = " & startDate & ", EndDate = " & endDate & ", UpdateStaffID = " & updateStaffID & ", UpdateDate = " & updateDate & " Where MaterialOverHeadGroupID = " & groupID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function ListMaterialGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sql As String = "Select * From MaterialGroup  Where Deleted = 0  Order By MaterialGroupCode, MaterialGroupName "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListMaterialDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupID As Integer) As DataTable
        ' A groupID of 0 or below lists departments of every non-deleted group. Departments of a
        ' deleted group are left out even when the department itself is not deleted.
        Dim sql As String = "Select mg.MaterialGroupCode, mg.MaterialGroupName, md.* From MaterialDept md, MaterialGroup mg  Where mg.Deleted = 0 AND md.Deleted = 0 AND mg.MaterialGroupID = md.MaterialGroupID "

        If groupID > 0 Then
            sql &= " AND mg.MaterialGroupID = " & groupID & " "
        End If

        sql &= " Order By MaterialGroupCode, MaterialGroupName, MaterialDeptCode, MaterialDeptName "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupID As Integer, ByVal deptID As Integer) As DataTable
        ' The two filters can be combined. With deptID set, groupID only adds a check that the
        ' department belongs to that group, and a mismatch returns nothing. Example: groupID 2
        ' with deptID 9, where department 9 is in group 3, gives an empty table.
        Dim sql As String = "Select mg.MaterialGroupCode, mg.MaterialGroupName, mg.MaterialGroupID, md.MaterialDeptCode,  md.MaterialDeptName, m.* From Materials m, MaterialDept md, MaterialGroup mg  Where mg.Deleted = 0 AND md.Deleted = 0 AND m.Deleted = 0 AND mg.MaterialGroupID = md.MaterialGroupID AND  md.MaterialDeptID = m.MaterialDeptID "

        If groupID > 0 Then
            sql &= " AND mg.MaterialGroupID = " & groupID & " "
        End If

        If deptID > 0 Then
            sql &= " AND md.MaterialDeptID = " & deptID & " "
        End If

        sql &= " Order By MaterialGroupCode, MaterialGroupName, MaterialDeptCode, MaterialDeptName, MaterialCode, MaterialName "

        Return dbUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' The LEFT JOIN matches on MaterialID and the overhead group given. Each material appears
    ''' once, with its row in that overhead group, or with NULL moh columns when it has none there.
    ''' </summary>
    Public Shared Function ListMaterialOverHeadCost(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal overHeadGroupID As Integer, ByVal groupID As Integer, ByVal deptID As Integer) As DataTable
        Dim sql As String = "Select mg.MaterialGroupCode, mg.MaterialGroupName, mg.MaterialGroupID, md.MaterialDeptCode,  md.MaterialDeptName, m.*, moh.* From Materials m INNER JOIN MaterialDept md ON md.MaterialDeptID = m.MaterialDeptID  INNER JOIN MaterialGroup mg ON mg.MaterialGroupID = md.MaterialGroupID  LEFT OUTER JOIN MaterialOverHeadCostTable moh ON moh.MaterialID = m.MaterialID AND moh.MaterialOverHeadGroupID = " & overHeadGroupID & "  Where mg.Deleted = 0 AND md.Deleted = 0 AND m.Deleted = 0 "

        ' The group and department filters work as in ListMaterial. They narrow the materials
        ' listed, not which overhead rows are matched.
        If groupID > 0 Then
            sql &= " AND mg.MaterialGroupID = " & groupID & " "
        End If

        If deptID > 0 Then
            sql &= " AND md.MaterialDeptID = " & deptID & " "
        End If

        sql &= " Order By MaterialGroupCode, MaterialGroupName, MaterialDeptCode, MaterialDeptName, MaterialCode, MaterialName "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function DeleteMaterialOverHeadCostByMaterialGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal overHeadGroupID As Integer, ByVal groupOfMaterialGroupID As String) As Integer
        ' Removes this overhead group's rows for every material whose department lies in the
        ' listed material groups. The subquery checks no Deleted flag, so rows of deleted
        ' materials and departments go too, and the group insert below does not add those back.
        ' The list must hold at least one ID, and ToIntegerIDList throws on any part that is not
        ' an integer.
        Dim sql As String = "Delete From MaterialOverHeadCostTable Where MaterialOverHeadGroupID = " & overHeadGroupID & " AND  MaterialID IN (Select m.MaterialID             From Materials m, MaterialDept md             Where md.MaterialDeptID = m.MaterialDeptID AND md.MaterialGroupID IN (" & ToIntegerIDList(groupOfMaterialGroupID) & ")) "
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function DeleteMaterialOverHeadCostByMaterialDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal overHeadGroupID As Integer, ByVal groupOfMaterialDeptID As Integer) As Integer
        ' groupOfMaterialDeptID is a single Integer here, so the IN list always has exactly one
        ' value. As in the group delete, deleted materials in that department lose their rows as
        ' well.
        Dim sql As String = "Delete From MaterialOverHeadCostTable Where MaterialOverHeadGroupID = " & overHeadGroupID & " AND  MaterialID IN (Select m.MaterialID             From Materials m             Where MaterialDeptID IN (" & groupOfMaterialDeptID & ")) "
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Adds one row per non-deleted material in the non-deleted departments of materialGroupID.
    ''' Existing rows are not removed, so clear them with DeleteMaterialOverHeadCostByMaterialGroup
    ''' first to keep one row per material and overhead group. The Decimal values are written with "."
    ''' as the decimal point, whatever the current culture.
    ''' </summary>
    Public Shared Function InsertMaterialOverHeadCostByMaterialGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal overHeadGroupID As Integer, ByVal materialGroupID As Integer, ByVal overHeadCost As Decimal, ByVal overHeadPercent As Decimal, ByVal amountOrPercent As Integer) As Integer
        ' The SELECT yields one row per active material in active departments of the group. A
        ' group with no such material inserts nothing.
        Dim sql As String = "INSERT INTO MaterialOverHeadCostTable(MaterialID, MaterialOverHeadGroupID, OverHeadCost, OverHeadPercent, AmountOrPercent) " & "Select m.MaterialID, " & overHeadGroupID & ", " & overHeadCost.ToString(CultureInfo.InvariantCulture) & ", " & overHeadPercent.ToString(CultureInfo.InvariantCulture) & ", " & amountOrPercent & " From Materials m, MaterialDept md " & "Where md.Deleted = 0 AND m.Deleted = 0 AND md.MaterialDeptID = m.MaterialDeptID AND md.MaterialGroupID = " & materialGroupID & " "
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function InsertMaterialOverHeadCostByMaterialDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal overHeadGroupID As Integer, ByVal materialDeptID As Integer, ByVal overHeadCost As Decimal, ByVal overHeadPercent As Decimal, ByVal amountOrPercent As Integer) As Integer
        ' Only m.Deleted is checked here, not the department's own Deleted flag. Run
        ' DeleteMaterialOverHeadCostByMaterialDept first so no material gets a second row in the
        ' same overhead group.
        Dim sql As String = "INSERT INTO MaterialOverHeadCostTable(MaterialID, MaterialOverHeadGroupID, OverHeadCost, OverHeadPercent, AmountOrPercent) " & "Select m.MaterialID, " & overHeadGroupID & ", " & overHeadCost.ToString(CultureInfo.InvariantCulture) & ", " & overHeadPercent.ToString(CultureInfo.InvariantCulture) & ", " & amountOrPercent & " From Materials m " & "Where m.Deleted = 0 AND m.MaterialDeptID = " & materialDeptID & " "
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function DeleteMaterialOverHeadCost(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal overHeadGroupID As Integer, ByVal groupOfMaterialID As String) As Integer
        ' Removes the chosen materials from one overhead group. The list goes through
        ' ToIntegerIDList, so " 5, 8 ," becomes "5, 8", and any part that is not an integer throws
        ' before the delete runs.
        Dim sql As String = "Delete From MaterialOverHeadCostTable Where MaterialOverHeadGroupID = " & overHeadGroupID & " AND  MaterialID IN (" & ToIntegerIDList(groupOfMaterialID) & ") "
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function InsertMaterialOverHeadCostByGroupOfMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfOverHeadCost As String) As Integer
        ' VALUE is MySQL's synonym for VALUES. groupOfOverHeadCost is a comma-joined list of
        ' tuples from StringForInsertMaterialOverHeadCost, e.g. "(12, 3, 5, 0, 1), (13, 3, 2.5, 0,
        ' 1)". CheckNumericValuesList checks only the characters, not how many values each tuple
        ' has or their order.
        Dim sql As String = "INSERT INTO MaterialOverHeadCostTable(MaterialID, MaterialOverHeadGroupID, OverHeadCost, OverHeadPercent, AmountOrPercent) VALUE " & CheckNumericValuesList(groupOfOverHeadCost)
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Turns a comma-separated ID string into text for an IN (...) clause. Each part is trimmed and
    ''' empty parts are skipped; the rest must parse as a 32-bit integer with an optional sign or
    ''' ArgumentException is thrown. Example: " 3, ,-4,+12" gives "3, -4, 12", while "1 2" or
    ''' "99999999999" throws. Nothing, or only commas, gives "".
    ''' </summary>
    Private Shared Function ToIntegerIDList(ByVal groupOfID As String) As String
        If groupOfID Is Nothing Then
            Return ""
        End If
        Dim ids As New List(Of String)
        For Each part As String In groupOfID.Split(","c)
            Dim trimmed As String = part.Trim()
            If trimmed = "" Then
                Continue For
            End If
            Dim id As Integer
            ' NumberStyles.AllowLeadingSign alone rejects inner spaces, group separators and
            ' decimal points. The invariant culture fixes which sign characters count.
            If Not Integer.TryParse(trimmed, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, id) Then
                Throw New ArgumentException("Invalid ID list.", "groupOfID")
            End If
            ' Each ID is written back in invariant form, so "+12" and "012" both come out as "12".
            ids.Add(id.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(", ", ids)
    End Function

    ''' <summary>
    ''' Returns the text unchanged after checking that every character is a digit, whitespace or one
    ''' of ( ) , . -. Anything else, such as a quote or a letter, throws ArgumentException. Nothing
    ''' passes through as Nothing.
    ''' </summary>
    Private Shared Function CheckNumericValuesList(ByVal valuesList As String) As String
        If valuesList IsNot Nothing Then
            For Each c As Char In valuesList
                If Not (Char.IsDigit(c) OrElse Char.IsWhiteSpace(c) OrElse "(),.-".IndexOf(c) >= 0) Then
                    Throw New ArgumentException("Invalid values list.", "valuesList")
                End If
            Next
        End If
        Return valuesList
    End Function

    ''' <summary>
    ''' Builds one VALUES tuple for InsertMaterialOverHeadCostByGroupOfMaterial. Its order must
    ''' match that INSERT's column list: MaterialID, MaterialOverHeadGroupID, OverHeadCost,
    ''' OverHeadPercent, AmountOrPercent. Example: (12, 3, 5, 0, 1). The Decimal values are
    ''' written with ".", the only decimal point MySQL reads, whatever the current culture.
    ''' </summary>
    Public Shared Function StringForInsertMaterialOverHeadCost(ByVal materialID As Integer, ByVal overHeadGroupID As Integer, ByVal overHeadCost As Decimal, ByVal overHeadPercent As Decimal, ByVal amountOrPercent As Integer) As String
        Return "(" & materialID & ", " & overHeadGroupID & ", " & overHeadCost.ToString(CultureInfo.InvariantCulture) & ", " & overHeadPercent.ToString(CultureInfo.InvariantCulture) & ", " & amountOrPercent & ")"
    End Function

    Public Shared Function ListOneEmPowerTerminalConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim addCriteria As String

        If shopID > 0 Then
            addCriteria = " AND ca.ProductLevelID = " & shopID & " "
        Else
            addCriteria = " "
        End If

        ' Uses the same shop and computer joins and shopID handling as the terminal lists above.
        ' UserName and Password come back as DBNull for a computer with no saved row.
        Dim sql As String = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, c.ComputerID, c.ComputerName, " & " et.UserName, et.Password " & "From ComputerAccess ca INNER JOIN ProductLevel pl ON pl.ProductLevelID = ca.ProductLevelID  INNER JOIN ComputerName c ON ca.ComputerID = c.ComputerID  LEFT OUTER JOIN OneEmPower_TerminalData et ON c.ComputerID = et.ComputerID " & "Where c.Deleted = 0 AND pl.Deleted = 0 AND c.ComputerType = 0 " & addCriteria & "Order By pl.ProductLevelID, c.ComputerID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function UpdateOneEmPowerTerminalConfig(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal computerID As Integer, ByVal userName As String, ByVal password As String, ByVal updateDate As String) As Integer
        ' Looks up the ComputerID inside objTrans to choose between insert and update. A new row
        ' gets an empty POSID. An update leaves POSID as it is and changes only the credentials
        ' and the date.
        Dim sql As String = "Select * From OneEmPower_TerminalData Where ComputerID = " & computerID
        Dim dt As DataTable = dbUtil.List(sql, objCnn, objTrans)

        If dt.Rows.Count = 0 Then

            sql = "INSERT INTO OneEmPower_TerminalData(ComputerID, UserName, Password, POSID, UpdateDate) VALUES(" & computerID & ", '" & ReplaceSuitableStringForSQL(userName) & "', '" & ReplaceSuitableStringForSQL(password) & "', '', " & updateDate & ") "
        Else
            sql = "Update OneEmPower_TerminalData Set UserName = '" & ReplaceSuitableStringForSQL(userName) & "', Password = '" & ReplaceSuitableStringForSQL(password) & "', UpdateDate = " & updateDate & " Where ComputerID = " & computerID

        End If

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function ListShopAreaGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sql As String = "Select * From ShopAreaGroup Where Deleted = 0 Order By AreaGroupName "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function DeleteShopAreaGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupID As Integer, ByVal delStaffID As Integer, ByVal updateDate As String) As Integer
        ' Soft-deletes the group and then every area in it, stamping both with the same staff ID
        ' and date. ShopAreaDetail rows are left in place.
        Dim sql As String = "Update ShopAreaGroup Set Deleted = 1, UpdateStaffID = " & delStaffID & ", UpdateDate = " & updateDate & " Where AreaGroupID = " & groupID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Update ShopArea Set Deleted = 1, UpdateStaffID = " & delStaffID & ", UpdateDate = " & updateDate & " Where AreaGroupID = " & groupID

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function GetNewIDFromTableName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal tableName As String, ByVal keyIDName As String) As Integer
        ' tableName and keyIDName are placed in the SQL as bare identifiers, and the callers shown
        ' pass fixed names such as "ShopArea" and "AreaID". Example: with highest AreaID 7 this
        ' returns 8; an empty table returns 1 through the DBNull branch.
        Dim sql As String = "Select Max(" & keyIDName & ") as MaxID From " & tableName
        Dim dt As DataTable = dbUtil.List(sql, objCnn, objTrans)

        If dt.Rows.Count = 0 Then
            Return 1
        Else
            If IsDBNull(dt.Rows(0)("MaxID")) = True Then
                Return 1
            Else
                Return dt.Rows(0)("MaxID") + 1
            End If
        End If
    End Function

    Public Shared Function AddNewShopAreaGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupName As String, ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        ' The new ID is read inside the same transaction as the INSERT. The method returns the
        ' INSERT's result, not newID.
        Dim newID As Integer = GetNewIDFromTableName(dbUtil, objCnn, objTrans, "ShopAreaGroup", "AreaGroupID")

        Dim sql As String = "INSERT INTO ShopAreaGroup(AreaGroupID, AreaGroupName, Deleted, UpdateStaffID, UpdateDate) VALUES(" & newID & ", '" & ReplaceSuitableStringForSQL(groupName) & "', 0, " & updateStaffID & ", " & updateDate & ") "

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function UpdateShopAreaGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupID As Integer, ByVal groupName As String, ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        Dim sql As String = "Update ShopAreaGroup Set AreaGroupName = '" & ReplaceSuitableStringForSQL(groupName) & "', UpdateStaffID = " & updateStaffID & ", UpdateDate = " & updateDate & " Where AreaGroupID = " & groupID

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function GetShopAreaGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal areaGroupID As Integer) As DataTable
        ' There is no Deleted filter, so a soft-deleted group can still be read by its ID.
        Dim sql As String = "Select * From ShopAreaGroup Where AreaGroupID = " & areaGroupID

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function GetShopArea(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal areaID As Integer) As DataTable
        ' The join needs the area's group row to exist. There is no Deleted check, so a
        ' soft-deleted area is still returned by its ID.
        Dim sql As String = "Select sg.AreaGroupName, s.* From ShopAreaGroup sg, ShopArea s Where AreaID = " & areaID & " AND sg.AreaGroupID = s.AreaGroupID "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListShopArea(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal areaGroupID As Integer) As DataTable
        ' Lists only live areas of one group, ordered by AreaCode.
        Dim sql As String = "Select * From ShopArea Where Deleted = 0 AND AreaGroupID = " & areaGroupID & " Order By AreaCode "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function DeleteShopArea(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal areaID As Integer, ByVal delStaffID As Integer, ByVal updateDate As String) As Integer
        ' The area is soft-deleted, but its shop links are removed outright, so those shops are
        ' free to be placed in another area of the group.
        Dim sql As String = "Update ShopArea Set Deleted = 1, UpdateStaffID = " & delStaffID & ", UpdateDate = " & updateDate & " Where AreaID = " & areaID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Delete From ShopAreaDetail Where AreaID = " & areaID

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function AddNewShopArea(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupID As Integer, ByVal areaCode As String, ByVal areaName As String _
                                          , ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        ' MAX runs over the whole ShopArea table, so AreaIDs are unique across all groups, not per
        ' group.
        Dim newID As Integer = GetNewIDFromTableName(dbUtil, objCnn, objTrans, "ShopArea", "AreaID")

        Dim sql As String = "INSERT INTO ShopArea(AreaID, AreaGroupID, AreaCode, AreaName, Deleted, UpdateStaffID, UpdateDate) VALUES(" & newID & ", " & groupID & ", '" & ReplaceSuitableStringForSQL(areaCode) & "', '" & ReplaceSuitableStringForSQL(areaName) & "', 0, " & updateStaffID & ", " & updateDate & ") "

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function UpdateShopArea(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal areaID As Integer, ByVal groupID As Integer, ByVal areaCode As String, ByVal areaName As String _
                                          , ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer
        ' Changing AreaGroupID moves the area to another group. Its ShopAreaDetail rows go with
        ' it, because they are keyed by AreaID alone.
        Dim sql As String = "Update ShopArea Set AreaGroupID = " & groupID & ", AreaCode = '" & ReplaceSuitableStringForSQL(areaCode) & "', AreaName = '" & ReplaceSuitableStringForSQL(areaName) & "', UpdateStaffID = " & updateStaffID & ", UpdateDate = " & updateDate & " Where AreaID = " & areaID

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    Public Shared Function AddUpdateShopAreaDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal areaGroupID As Integer, ByVal areaID As Integer, ByVal shopID() As Integer _
                                                   , ByVal updateStaffID As Integer, ByVal updateDate As String) As Integer

        ' Builds text such as "7, 9, " from the array. The trailing comma and space are cut
        ' further down.
        Dim groupOfShopID As String = ""
        For i As Integer = 0 To shopID.Length - 1
            groupOfShopID &= shopID(i) & ", "
        Next

        'Get all areaID in the same area group
        Dim sql As String = "Select AreaID From ShopArea Where AreaGroupID = " & areaGroupID
        ' Every AreaID of the group, deleted ones included, goes into the delete list. A shop
        ' assigned here is therefore first taken out of any other area of the same group.
        Dim dt As DataTable = dbUtil.List(sql, objCnn, objTrans)
        Dim groupOfAreaID As String = ""

        For i As Integer = 0 To dt.Rows.Count - 1
            groupOfAreaID &= dt.Rows(i)("AreaID") & ", "
        Next

        ' An empty array becomes -1 so the IN list below is never empty. Otherwise Mid drops the
        ' last two characters, the final ", ".
        If groupOfShopID = "" Then
            groupOfShopID = "-1"
        Else
            groupOfShopID = Mid(groupOfShopID, 1, Len(groupOfShopID) - 2)
        End If

        ' Appending areaID also closes the list without a trailing comma. The ID may then appear
        ' twice, which IN ignores, and if areaID is not in this group its own rows for these shops
        ' are cleared too.
        groupOfAreaID &= areaID

        'Clear all
        sql = "Delete From ShopAreaDetail Where AreaID In (" & groupOfAreaID & ") AND ProductLevelID IN (" & groupOfShopID & ") "
        ' Only the pairs for the given shops are deleted, so shops already in this area but
        ' missing from the array stay linked; the call adds or moves shops and never removes
        ' others. Example: group areas 4 and 5, areaID 5, shops {7, 9}: rows for shops 7 and 9 in
        ' areas 4 and 5 are deleted, then (5, 7) and (5, 9) are added.
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        'Add
        Dim strSql As New Text.StringBuilder

        ' Appends one "(areaID, shopID), " per shop. For an empty array the builder stays empty
        ' and the INSERT is skipped.
        For i As Integer = 0 To shopID.Length - 1
            strSql.Append(StringForAddShopAreaDetail(areaID, shopID(i)) & ", ")
        Next

        sql = strSql.ToString

        If sql <> "" Then
            ' Mid trims the final ", " so the VALUES list ends on a closing parenthesis.
            sql = "INSERT INTO ShopAreaDetail(AreaID, ProductLevelID) VALUES " & Mid(sql, 1, Len(sql) - 2)
            dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If

        'Update area
        sql = "Update ShopArea Set UpdateStaffID = " & updateStaffID & ", UpdateDate = " & updateDate & " Where AreaID = " & areaID

        ' The area's staff ID and date are stamped last, even for an empty array, and this
        ' UPDATE's result is what the method returns.
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    Private Shared Function StringForAddShopAreaDetail(ByVal areaID As Integer, ByVal shopID As Integer) As String
        ' Gives the tuple in the column order of the INSERT above: AreaID first, then
        ' ProductLevelID.
        Return "(" & areaID & ", " & shopID & ")"
    End Function

    Public Shared Function ListAllShopForShopAreaSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal areaID As Integer) As DataTable
        ' Lists every non-deleted product level. sd.AreaID equals areaID for levels already linked
        ' to this area and is DBNull otherwise. The area condition sits in the ON clause, so
        ' unlinked levels are kept instead of filtered out.
        Dim sql As String = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, sd.AreaID " & "From ProductLevel pl LEFT OUTER JOIN ShopAreaDetail sd ON pl.ProductLevelID = sd.ProductLevelID AND sd.AreaID = " & areaID & " " & "Where pl.Deleted = 0 " & "Order By pl.ProductLevelCode "

        Return dbUtil.List(sql, objCnn)
    End Function

End Class
