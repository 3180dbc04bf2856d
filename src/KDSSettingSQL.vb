' Builds and runs the MySQL statements for KDS settings: which KDS IDs serve each table zone,
' per-shop sale-mode options, and per-product KDS steps. Reads go through dbUtil.List and return
' DataTables, and writes go through dbUtil.sqlExecute on the caller's connection. Saving follows a
' delete-then-insert pattern. A Delete method clears the rows for a set of shops or products, each
' StringForAdd method formats one VALUES tuple, and the matching Insert method appends the
' comma-joined tuples to one multi-row INSERT. Comma-separated ID lists spliced into SQL pass
' through CheckedIDList first.
Imports POSMySQL.POSControl

Public Class KDSSettingSQL

    ''' <summary>
    ''' Lists each non-deleted table zone with its shop's code and name and any KDS range mapped to
    ''' it. An empty shopID means all shops and a zoneID of 0 or less means all zones, so the
    ''' filters only ever narrow the result.
    ''' </summary>
    Public Shared Function ListKDSIDByTableZone(ByVal dbUtil As CDBUtil _
                                                     , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                     , ByVal shopID As String _
                                                     , ByVal zoneID As Integer _
                                                     ) As System.Data.DataTable
        Dim CommandSQL As String
        Dim strCondition As String = ""

        If shopID <> "" Then
            ' shopID may be a comma-separated list such as "2,5", which gives tz.ShopID IN (2,5).
            ' CheckedIDList throws before any SQL runs if a part is not a whole number.
            strCondition = strCondition & " AND tz.ShopID IN (" & CheckedIDList(shopID) & ") "
        End If
        If zoneID > 0 Then
            strCondition = strCondition & " AND tz.ZoneID = " & zoneID & " "
        End If

        ' The shop is the ProductLevel row whose ID equals the zone's ShopID. The LEFT OUTER JOIN
        ' keeps zones that have no KDS_KDSIDByTableZone row, and their FromKDSID and ToKDSID come
        ' back as DBNull.
        CommandSQL = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, " & _
                     "tz.*, kz.FromKDSID, kz.ToKDSID " & _
                     "From ProductLevel pl INNER JOIN TableZone tz ON pl.ProductLevelID = tz.ShopID  " & _
                     "LEFT OUTER JOIN KDS_KDSIDByTableZone kz ON tz.ZoneID = kz.ZoneID " & _
                     "Where tz.Deleted = 0 " & strCondition & "Order By pl.ProductLevelCode, pl.ProductLevelName, tz.ZoneName "
        ListKDSIDByTableZone = dbUtil.List(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Removes the zone-to-KDS mappings for every zone of the listed shops inside the caller's
    ''' transaction, so InsertKDSIDByTableZone can write a fresh set. Mappings for zones of other
    ''' shops are kept.
    ''' </summary>
    Public Shared Function DeleteKDSIDByTableZoneFromGroupOfShop(ByVal dbUtil As CDBUtil _
                                                                 , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                                 , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                                 , ByVal groupfOfShopID As String _
                                                                 ) As Integer
        Dim CommandSQL As String

        CommandSQL = "Delete From KDS_KDSIDByTableZone Where ZoneID IN " & _
                  "(Select ZoneID From TableZone Where ShopID IN (" & CheckedIDList(groupfOfShopID) & ")) "

        DeleteKDSIDByTableZoneFromGroupOfShop = dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Formats one VALUES tuple in the column order ZoneID, FromKDSID, ToKDSID; for example, (4, 1,
    ''' 3) gives "(4, 1, 3)". The values are integers, so none are quoted.
    ''' </summary>
    Public Shared Function StringForAddKDSIDByTableZone(ByVal zoneID As Integer _
                                                        , ByVal fromKDSID As Integer _
                                                        , ByVal toKDSID As Integer _
                                                        ) As String
        StringForAddKDSIDByTableZone = "(" & zoneID & ", " & fromKDSID & ", " & toKDSID & ")"
    End Function

    ''' <summary>
    ''' groupOfKDSIDByTableZone is one or more tuples from StringForAddKDSIDByTableZone joined by
    ''' commas, such as "(4, 1, 3), (5, 2, 2)", so a whole set is written in a single INSERT
    ''' statement.
    ''' </summary>
    Public Shared Function InsertKDSIDByTableZone(ByVal dbUtil As CDBUtil _
                                                  , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                  , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                  , ByVal groupOfKDSIDByTableZone As String _
                                                  ) As Integer
        Dim CommandSQL As String

        CommandSQL = "INSERT INTO KDS_KDSIDByTableZone(ZoneID, FromKDSID, " & _
                  "ToKDSID) VALUES " & groupOfKDSIDByTableZone
        InsertKDSIDByTableZone = dbUtil.sqlExecute(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns one row per KDSID among non-deleted computers of ComputerType 3. When several
    ''' computers share a KDSID, MAX picks the name that sorts last, so the list holds no duplicate
    ''' KDSIDs.
    ''' </summary>
    Public Shared Function ListAllComputerKDSID(ByVal dbUtil As CDBUtil _
                                                , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                ) As System.Data.DataTable
        Dim CommandSQL As String

        CommandSQL = "Select KDSID, MAX(ComputerName) as ComputerName From ComputerName Where Deleted = 0 AND ComputerType = 3" & _
                     " Group By KDSID Order By KDSID "
        ListAllComputerKDSID = dbUtil.List(CommandSQL, objCnn)
    End Function

    Public Shared Function ListAllPrinter(ByVal dbUtil As CDBUtil _
                                           , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                           ) As System.Data.DataTable
        Dim CommandSQL As String

        CommandSQL = "Select * From Printers Where Deleted = 0 " & _
                     " Order By PrinterID "
        ListAllPrinter = dbUtil.List(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists one row for every pairing of a non-deleted shop with a non-deleted sale mode, plus
    ''' that pair's stored settings. The INNER JOIN to SaleMode has no ON clause, which MySQL treats
    ''' as a cross join, and the LEFT OUTER JOIN leaves ks.* as DBNull for pairs never saved.
    ''' </summary>
    Public Shared Function ListKDSSaleModeSetting(ByVal dbUtil As CDBUtil _
                                                  , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                  , ByVal shopID As String _
                                                  ) As System.Data.DataTable
        Dim strCondition As String
        Dim CommandSQL As String

        ' An empty shopID keeps every shop. Otherwise the list is checked by CheckedIDList and
        ' limits ProductLevelID.
        If shopID <> "" Then
            strCondition = " AND pl.ProductLevelID IN (" & CheckedIDList(shopID) & ") "
        Else
            strCondition = " "
        End If

        CommandSQL = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, " & _
                     "s.SaleModeID, s.SaleModeName, ks.* " & _
                     "From ProductLevel pl INNER JOIN SaleMode s  " & _
                     "LEFT OUTER JOIN KDS_SaleModePropertySetting ks ON ks.ProductLevelID = pl.ProductLevelID AND " & _
                     "ks.SaleMode = s.SaleModeID " & _
                     "Where pl.Deleted = 0 AND s.Deleted = 0 " & strCondition & "Order By pl.ProductLevelCode, pl.ProductLevelName, " & _
                     "s.SaleModeID "
        ListKDSSaleModeSetting = dbUtil.List(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Clears the sale-mode settings of the listed shops within the caller's transaction, ahead of
    ''' InsertKDSSaleModePropertySetting.
    ''' </summary>
    Public Shared Function DeleteKDSSaleModeSettingFromGroupOfShop(ByVal dbUtil As CDBUtil _
                                                                 , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                                 , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                                 , ByVal groupfOfShopID As String _
                                                                 ) As Integer
        Dim CommandSQL As String

        CommandSQL = "Delete From KDS_SaleModePropertySetting Where ProductLevelID IN (" & CheckedIDList(groupfOfShopID) & ") "
        DeleteKDSSaleModeSettingFromGroupOfShop = dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Builds one tuple whose order must match the column list in InsertKDSSaleModePropertySetting:
    ''' sale mode first, then shop, then the timing and printing values. summaryPrinterID is the
    ''' only text value, so it alone is quoted and passed through ReplaceSuitableStringForSQL.
    ''' </summary>
    Public Shared Function StringForAddKDSSaleModePropertySetting(ByVal saleModeID As Integer _
                                                       , ByVal shopID As Integer _
                                                       , ByVal headerWarningTime As Integer _
                                                       , ByVal headerCriticalTime As Integer _
                                                       , ByVal isPrintToPrinter As Integer _
                                                       , ByVal isPrintSummaryToPrinter As Integer _
                                                       , ByVal summaryPrinterID As String _
                                                       , ByVal insertToKDSTransAfterPaid As Integer _
                                                       , ByVal displayTimeAfterFinish As Integer _
                                                       , ByVal kdsSummaryType As Integer _
                                                       , ByVal kdsPrintForm As Integer _
                                                       , ByVal isPrintKDSOrderNo As Integer _
                                                       , ByVal insertKDSWhenAddOrder As Integer _
                                                       ) As String
        StringForAddKDSSaleModePropertySetting = "(" & saleModeID & ", " & shopID & ", " & _
                                                 headerWarningTime & ", " & headerCriticalTime & ", " & _
                                                 isPrintToPrinter & ", " & isPrintSummaryToPrinter & ", " & _
                                                 "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(summaryPrinterID) & "', " & _
                                                 insertToKDSTransAfterPaid & ", " & displayTimeAfterFinish & ", " & _
                                                 "" & kdsSummaryType & ", " & kdsPrintForm & ", " & _
                                                 "" & isPrintKDSOrderNo & ", " & insertKDSWhenAddOrder & ")"
    End Function

    ''' <summary>
    ''' Takes the comma-joined tuples from StringForAddKDSSaleModePropertySetting and writes them in
    ''' one multi-row INSERT.
    ''' </summary>
    Public Shared Function InsertKDSSaleModePropertySetting(ByVal dbUtil As CDBUtil _
                                                  , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                  , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                  , ByVal groupOfKDSSaleModeProperty As String _
                                                  ) As Integer
        Dim CommandSQL As String

        CommandSQL = "INSERT INTO KDS_SaleModePropertySetting(SaleMode, " & _
                  "ProductLevelID, KDSHeaderWarningTime, KDSHeaderCriticalTime, IsPrintToPrinter, IsPrintSummaryToPrinter, " & _
                  "SummaryPrinterID, InsertDataToKDSTransactionAfterPaid, DisplayTimeInScreenAfterFinish, KDSSummaryType, " & _
                  "KDSPrintForm, IsPrintKDSOrderNo, InsertKDSWhenAddOrder) VALUES " & groupOfKDSSaleModeProperty

        InsertKDSSaleModePropertySetting = dbUtil.sqlExecute(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Deletes one shop's KDS_ProductSetting rows for a set of products chosen by delForType. A
    ''' value of 1 treats groupOfID as ProductGroup IDs and 2 treats it as ProductDept IDs, each
    ''' expanded to non-deleted products by a subquery. Any other value treats groupOfID as
    ''' ProductIDs directly.
    ''' </summary>
    Public Shared Function DeleteKDSProductSetting(ByVal dbUtil As CDBUtil _
                                                    , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                    , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                    , ByVal shopID As Integer _
                                                    , ByVal delForType As Integer _
                                                    , ByVal groupOfID As String _
                                                    ) As Integer
        Dim strWhere As String
        Dim CommandSQL As String

        ' The list is checked once up front because the same string is spliced into whichever
        ' subquery or literal list is chosen below.
        groupOfID = CheckedIDList(groupOfID)
        Select Case delForType
            Case 1
                strWhere = "Select p.ProductID From ProductDept pd, Products p " & _
                            "Where p.ProductDeptID = pd.ProductDeptID AND " & _
                            "pd.ProductGroupID IN (" & groupOfID & ") AND " & _
                            "pd.Deleted = 0 AND p.Deleted = 0 "
            Case 2
                strWhere = "Select p.ProductID From Products p " & _
                            "Where p.ProductDeptID IN (" & groupOfID & ") AND " & _
                            "p.Deleted = 0 "
            ' Here the IN clause gets the ID list itself; for example, "7,9" becomes ProductID IN
            ' (7,9).
            Case Else
                strWhere = groupOfID
        End Select

        ' Example: shopID 3, delForType 2 and groupOfID "12" delete shop 3's settings for every
        ' non-deleted product in dept 12, and leave other shops' rows alone.
        CommandSQL = "Delete From KDS_ProductSetting Where ProductLevelID = " & shopID & " AND ProductID IN (" & strWhere & ") "

        DeleteKDSProductSetting = dbUtil.sqlExecute(CommandSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Formats one KDS_ProductSetting tuple in the column order of InsertKDSProductSetting.
    ''' printerID and kdsStepComment are quoted and escaped. updateDate and insertDate go in
    ''' unquoted, so the caller must pass them as ready SQL expressions, such as a quoted date
    ''' literal.
    ''' </summary>
    Public Shared Function StringForAddKDSProductSetting(ByVal productID As Integer _
                                                        , ByVal shopID As Integer _
                                                        , ByVal kdsStep As Integer _
                                                        , ByVal kdsID As Integer _
                                                        , ByVal printerID As String _
                                                        , ByVal delayMinute As Integer _
                                                        , ByVal warningTime As Integer _
                                                        , ByVal criticalTime As Integer _
                                                        , ByVal kdsStepComment As String _
                                                        , ByVal updateDate As String _
                                                        , ByVal insertDate As String _
                                                        ) As String
        StringForAddKDSProductSetting = "(" & productID & ", " & shopID & ", " & kdsStep & ", " & _
                                        kdsID & ", " & _
                                        "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(printerID) & "', " & _
                                        delayMinute & ", " & warningTime & ", " & criticalTime & ", " & _
                                        "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(kdsStepComment) & "', " & _
                                        updateDate & ", " & insertDate & ")"
    End Function

    ''' <summary>
    ''' Writes the comma-joined tuples from StringForAddKDSProductSetting in one INSERT.
    ''' </summary>
    Public Shared Function InsertKDSProductSetting(ByVal dbUtil As CDBUtil _
                                                  , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                  , ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction _
                                                  , ByVal groupOfKDSProductSetting As String _
                                                  ) As Integer
        Dim CommandSQL As String

        CommandSQL = "INSERT INTO KDS_ProductSetting(ProductID, " & _
                  "ProductLevelID, KDSStep, KDSID, PrinterID, DelayMinute, " & _
                  " WarningTime, CriticalTime, KDSStepComment, UpdateDate, InsertDate) VALUES " & groupOfKDSProductSetting

        InsertKDSProductSetting = dbUtil.sqlExecute(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns each non-deleted product a setting targets, paired in ForGroupID with the chosen ID:
    ''' its ProductGroupID for setForType 1, its ProductDeptID for 2, and the product itself
    ''' otherwise. These are the same type codes DeleteKDSProductSetting uses.
    ''' </summary>
    Public Shared Function ListProductIDForKDSSetting(ByVal dbUtil As CDBUtil _
                                                  , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                  , ByVal setForType As Integer _
                                                  , ByVal groupOfID As String _
                                                  ) As System.Data.DataTable
        Dim CommandSQL As String

        groupOfID = CheckedIDList(groupOfID)
        Select Case setForType
            Case 1
                CommandSQL = "Select pd.ProductGroupID as ForGroupID, p.ProductID From ProductDept pd, Products p " & _
                                "Where p.ProductDeptID = pd.ProductDeptID AND " & _
                                "pd.ProductGroupID IN (" & groupOfID & ") AND " & _
                                "pd.Deleted = 0 AND p.Deleted = 0 "
            Case 2
                CommandSQL = "Select p.ProductDeptID as ForGroupID, p.ProductID From Products p " & _
                                "Where p.ProductDeptID IN (" & groupOfID & ") AND " & _
                                "p.Deleted = 0 "
            Case Else
                ' ForGroupID repeats ProductID so that all three branches return the same two
                ' columns.
                CommandSQL = "Select ProductID as ForGroupID, ProductID From Products " & _
                                "Where Deleted = 0 AND ProductID IN (" & groupOfID & ") "
        End Select

        ListProductIDForKDSSetting = dbUtil.List(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns the highest KDSStep in use across all products and shops, ignoring steps 99 and 100,
    ''' or 0 when no other step exists.
    ''' </summary>
    Public Shared Function GetMaxKDSStepData(ByVal dbUtil As CDBUtil _
                                                  , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                  ) As Integer
        Dim dt As System.Data.DataTable
        Dim CommandSQL As String

        CommandSQL = "Select Max(KDSStep) as MaxKDSStep From KDS_ProductSetting Where KDSStep NOT IN (99,100) "
        dt = dbUtil.List(CommandSQL, objCnn)
        ' MAX over no rows still yields one row holding NULL, so the DBNull check covers an empty
        ' table and the row-count check is a further guard.
        If dt.Rows.Count = 0 Then
            GetMaxKDSStepData = 0
        Else
            If IsDBNull(dt.Rows.Item(0).Item("MaxKDSStep")) Then
                GetMaxKDSStepData = 0
            Else
                GetMaxKDSStepData = dt.Rows.Item(0).Item("MaxKDSStep")
            End If
        End If
    End Function

    ''' <summary>
    ''' Reports two limits. currentMaxKDSPerStep receives the most KDS rows any single product has
    ''' in one step, with steps 99 and 100 left out. The return value is the configured
    ''' KDS_MaxKDSIDPerStep from Property.
    ''' </summary>
    Public Shared Function GetMaxNumberKDSIn1Step(ByVal dbUtil As CDBUtil _
                                                  , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                  , ByRef currentMaxKDSPerStep As Integer _
                                                  ) As Integer
        Dim dt As System.Data.DataTable
        Dim CommandSQL As String

        ' Example: if product 10 has three rows in step 1 and product 11 has two rows in step 2,
        ' across all shops, the inner query counts 3 and 2 and the outer MAX gives 3.
        CommandSQL = "Select Max(NumKDSID) as MaxNumberKDS From " & _
                     "(Select ProductID, KDSStep, Count(*) as NumKDSID " & _
                     "      From KDS_ProductSetting " & _
                     "      Where KDSStep NOT IN (99,100) Group By ProductID, " & _
                     "KDSStep) a "
        dt = dbUtil.List(CommandSQL, objCnn)
        If dt.Rows.Count = 0 Then
            currentMaxKDSPerStep = 0
        Else
            If IsDBNull(dt.Rows.Item(0).Item("MaxNumberKDS")) Then
                currentMaxKDSPerStep = 0
            Else
                currentMaxKDSPerStep = dt.Rows.Item(0).Item("MaxNumberKDS")
            End If
        End If

        ' Only the first Property row is read. With no rows, or no KDS_MaxKDSIDPerStep column, the
        ' limit falls back to 1.
        CommandSQL = "Select * From Property "
        dt = dbUtil.List(CommandSQL, objCnn)
        If dt.Rows.Count = 0 Then
            GetMaxNumberKDSIn1Step = 1
        Else
            If dt.Columns.Contains("KDS_MaxKDSIDPerStep") Then
                GetMaxNumberKDSIn1Step = dt.Rows.Item(0).Item("KDS_MaxKDSIDPerStep")
            Else
                GetMaxNumberKDSIn1Step = 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Lists the requested products with their KDS settings for one shop, one row per setting,
    ''' ordered by step and KDSID. The shop filter sits in the ON clause rather than WHERE, so a
    ''' product with no setting for that shop still appears once with DBNull ks columns.
    ''' AlreadyProcess is a constant 0 added to every row.
    ''' </summary>
    Public Shared Function GetKDSProductSettingByProduct(ByVal dbUtil As CDBUtil _
                                                         , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                         , ByVal shopID As Integer _
                                                         , ByVal groupOfProductID As String _
                                                         ) As System.Data.DataTable
        Dim CommandSQL As String

        CommandSQL = "Select p.ProductID, p.ProductCode, p.ProductName, " & _
                     "ks.*, 0 as AlreadyProcess " & _
                     "From Products p LEFT OUTER JOIN KDS_ProductSetting ks ON p.ProductID = ks.ProductID AND " & _
                     "ks.ProductLevelID = " & shopID & " " & _
                     "Where p.ProductID IN (" & CheckedIDList(groupOfProductID) & ") " & _
                     "Order By p.ProductCode, p.ProductName, ks.KDSStep, ks.KDSID "
        GetKDSProductSettingByProduct = dbUtil.List(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Same shape as GetKDSProductSettingByProduct but keyed by department: the dept ID, code and
    ''' name are aliased as ProductID, ProductCode and ProductName. Grouping by dept, KDSStep and
    ''' KDSID collapses the dept's products to one row per distinct step and KDS pair. The other ks
    ''' columns come from one of the grouped rows.
    ''' </summary>
    Public Shared Function GetKDSProductSettingByProductDept(ByVal dbUtil As CDBUtil _
                                                         , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                         , ByVal shopID As Integer _
                                                         , ByVal groupOfProductDeptID As String _
                                                         ) As System.Data.DataTable
        Dim CommandSQL As String

        CommandSQL = "Select pd.ProductDeptID as ProductID, pd.ProductDeptCode as ProductCode, pd.ProductDeptName as ProductName, " & _
                     " ks.*, 0 as AlreadyProcess " & _
                     "From ProductDept pd INNER JOIN Products p ON p.ProductDeptID = pd.ProductDeptID " & _
                     " LEFT OUTER JOIN KDS_ProductSetting ks ON p.ProductID = ks.ProductID AND " & _
                     "ks.ProductLevelID = " & shopID & " " & _
                     "Where pd.ProductDeptID IN (" & CheckedIDList(groupOfProductDeptID) & ") " & _
                     "Group By pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, ks.KDSStep, ks.KDSID " & _
                     "Order By ProductCode, ProductName, KDSStep, KDSID "
        GetKDSProductSettingByProductDept = dbUtil.List(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Group-level version of the same query, walking from group to dept to product. For example,
    ''' if two products of group 4 both use step 1 on KDS 2, and one of them also uses step 2 on KDS
    ''' 5, the result has two rows for group 4.
    ''' </summary>
    Public Shared Function GetKDSProductSettingByProductGroup(ByVal dbUtil As CDBUtil _
                                                         , ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection _
                                                         , ByVal shopID As Integer _
                                                         , ByVal groupOfProductGroupID As String _
                                                         ) As System.Data.DataTable
        Dim CommandSQL As String

        CommandSQL = "Select pg.ProductGroupID as ProductID, pg.ProductGroupCode as ProductCode, pg.ProductGroupName as ProductName, " & _
                     " ks.*, 0 as AlreadyProcess " & _
                     "From ProductGroup pg INNER JOIN ProductDept pd ON pg.ProductGroupID = pd.ProductGroupID " & _
                     " INNER JOIN Products p ON p.ProductDeptID = pd.ProductDeptID " & _
                     " LEFT OUTER JOIN KDS_ProductSetting ks ON p.ProductID = ks.ProductID AND " & _
                     "ks.ProductLevelID = " & shopID & " " & _
                     "Where pd.ProductGroupID IN (" & CheckedIDList(groupOfProductGroupID) & ") " & _
                     "Group By pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, ks.KDSStep, ks.KDSID " & _
                     "Order By ProductCode, ProductName, KDSStep, KDSID "
        GetKDSProductSettingByProductGroup = dbUtil.List(CommandSQL, objCnn)
    End Function

    ''' <summary>
    ''' Checks a comma-separated list of whole numbers before it is spliced into an IN clause, and
    ''' returns the list unchanged. Null or blank input is returned as is. Any part that is empty or
    ''' not an optionally signed integer, as in "3,,5" or "3;5", raises ArgumentException.
    ''' </summary>
    Private Shared Function CheckedIDList(ByVal groupOfID As String) As String
        If groupOfID Is Nothing OrElse groupOfID.Trim() = "" Then Return groupOfID
        Dim idValue As Long
        For Each idPart As String In groupOfID.Split(","c)
            ' Each part is trimmed first because AllowLeadingSign alone rejects surrounding
            ' spaces, so "3, 5" passes. InvariantCulture fixes which sign characters are accepted.
            If Not Long.TryParse(idPart.Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, idValue) Then
                Throw New ArgumentException("Invalid ID list", "groupOfID")
            End If
        Next
        Return groupOfID
    End Function
End Class
