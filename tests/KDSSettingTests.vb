''' <summary>
''' Exercises the kitchen display setting queries against the shared fixture database, reseeding it
''' before each test with shops 2 and 5 live and shop 6 flagged deleted, and with products spread
''' over two groups and three departments, where product 102 is flagged deleted. Reads go straight
''' through the fixture's CDBUtil and connection, held in u and c, while the delete-then-insert
''' writes run together in one committed transaction through InTransaction. Insert calls take the
''' VALUES text built by the matching StringFor helpers. Two tests check that an ID list holding
''' anything other than integers raises ArgumentException before any SQL runs.
''' </summary>
Public Class KDSSettingTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly db As DatabaseFixture
    Private ReadOnly u As CDBUtil
    Private ReadOnly c As MySqlConnection

    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
        db.Clear()
        u = db.DbUtil
        c = db.Conn
        db.Execute("INSERT INTO ProductLevel VALUES (2, 'S2', 'Shop 2', 1, 0, 0), (5, 'S5', 'Shop 5', 1, 0, 0), (6, 'S6', 'Closed', 1, 0, 1);" &
                   "INSERT INTO ProductGroup VALUES (1, 1, 'G1', 'Food', 0), (2, 1, 'G2', 'Drink', 0);" &
                   "INSERT INTO ProductDept VALUES (10, 1, 'D1', 'Burgers', 0), (11, 1, 'D2', 'Sides', 0), (20, 2, 'D3', 'Cold', 0);" &
                   "INSERT INTO Products(ProductID, ProductDeptID, ProductCode, ProductName, Deleted) VALUES (100, 10, 'P100', 'Beef', 0), (101, 10, 'P101', 'Fish', 0), (102, 10, 'P102', 'Old', 1), (110, 11, 'P110', 'Fries', 0), (200, 20, 'P200', 'Cola', 0)")
    End Sub

    Private Shared Function Col(ByVal table As DataTable, ByVal name As String) As String
        Return DatabaseFixture.Column(table, name)
    End Function

    <Fact>
    Public Sub KDSIDRangesByTableZone()
        ' Zones 1, 2 and the deleted zone 4 belong to shop 2, and zone 3 belongs to shop 5; ranges
        ' are stored for zones 1, 3 and 4.
        db.Execute("INSERT INTO TableZone VALUES (1, 2, 'Zone A', 0), (2, 2, 'Zone B', 0), (3, 5, 'Zone C', 0), (4, 2, 'Old', 1);" &
                   "INSERT INTO KDS_KDSIDByTableZone VALUES (1, 9, 9), (3, 7, 7), (4, 8, 8)")
        db.InTransaction(Sub(t)
                             ' Deleting for shop "2" removes the ranges of all of that shop's
                             ' zones, the deleted zone 4 included, and leaves zone 3's range in
                             ' place.
                             KDSSettingSQL.DeleteKDSIDByTableZoneFromGroupOfShop(u, c, t, "2")
                             KDSSettingSQL.InsertKDSIDByTableZone(u, c, t, KDSSettingSQL.StringForAddKDSIDByTableZone(1, 1, 3))
                         End Sub)

        ' An empty shop filter lists the live zones of every shop; zone 2 has no range, so its
        ' From and To come back empty, and zone 4 does not appear.
        Dim zones = KDSSettingSQL.ListKDSIDByTableZone(u, c, "", 0)
        Assert.Equal("1,2,3", Col(zones, "ZoneID"))
        Assert.Equal("1,,7", Col(zones, "FromKDSID"))
        Assert.Equal("3,,7", Col(zones, "ToKDSID"))
        ' The shop filter is a comma-separated ID text.
        Assert.Equal("3", Col(KDSSettingSQL.ListKDSIDByTableZone(u, c, "5", 0), "ZoneID"))
        ' With the last argument 2, only zone 2 comes back from shops 2 and 5.
        Assert.Equal("2", Col(KDSSettingSQL.ListKDSIDByTableZone(u, c, "2, 5", 2), "ZoneID"))
        Assert.Equal("1:1,3:7", db.Values("Select Concat(ZoneID, ':', FromKDSID) From KDS_KDSIDByTableZone Order By ZoneID"))
    End Sub

    <Fact>
    Public Sub KDSComputersAndPrinters()
        ' Only type 3 computers that are not deleted take part, so POS and KDS-Z drop out.
        db.Execute("INSERT INTO ComputerName(ComputerID, ComputerName, ComputerType, KDSID, Deleted) VALUES (1, 'KDS-A', 3, 2, 0), (2, 'KDS-B', 3, 2, 0), (3, 'KDS-C', 3, 1, 0), (4, 'POS', 0, 5, 0), (5, 'KDS-Z', 3, 9, 1);" &
                   "INSERT INTO Printers VALUES (0, 0), (2, 0), (1, 1)")

        Dim computers = KDSSettingSQL.ListAllComputerKDSID(u, c)
        ' One row comes back for each KDSID, ordered by KDSID; KDSID 2 is held by both KDS-A and
        ' KDS-B, and the name listed for it is KDS-B.
        Assert.Equal("1,2", Col(computers, "KDSID"))
        Assert.Equal("KDS-C,KDS-B", Col(computers, "ComputerName"))
        ' Printer 1, the only one with 1 in its second column, is left out.
        Assert.Equal("0,2", Col(KDSSettingSQL.ListAllPrinter(u, c), "PrinterID"))
    End Sub

    <Fact>
    Public Sub KDSSaleModeSettingsListEveryShopWithEverySaleMode()
        ' Two live sale modes and one deleted mode, with stored settings for shop 2 in mode 1 and
        ' shop 5 in mode 2.
        db.Execute("INSERT INTO SaleMode(SaleModeID, SaleModeName, Deleted) VALUES (1, 'Dine In', 0), (2, 'Take Away', 0), (3, 'Old', 1);" &
                   "INSERT INTO KDS_SaleModePropertySetting(SaleMode, ProductLevelID, KDSHeaderWarningTime) VALUES (1, 2, 1), (2, 5, 2)")
        db.InTransaction(Sub(t)
                             KDSSettingSQL.DeleteKDSSaleModeSettingFromGroupOfShop(u, c, t, "2")
                             KDSSettingSQL.InsertKDSSaleModePropertySetting(u, c, t, KDSSettingSQL.StringForAddKDSSaleModePropertySetting(2, 2, 5, 10, 1, 0, "P'1", 1, 30, 2, 1, 1, 0))
                         End Sub)

        Dim settings = KDSSettingSQL.ListKDSSaleModeSetting(u, c, "")
        ' The list crosses each live shop with each live sale mode, giving 2 × 2 rows; shop 6 and
        ' mode 3 are excluded.
        Assert.Equal("2,2,5,5", Col(settings, "ProductLevelID"))
        Assert.Equal("1,2,1,2", Col(settings, "SaleModeID"))
        ' Pairs with no stored setting show an empty warning time; the old shop 2 / mode 1 row is
        ' gone, and shop 2 / mode 2 now holds 5.
        Assert.Equal(",5,,2", Col(settings, "KDSHeaderWarningTime"))
        ' The quote in "P'1" is stored intact, and the columns appear in the same order as the
        ' builder's arguments.
        Assert.Equal("2|2|5|10|1|0|P'1|1|30|2|1|1|0", String.Join("|", db.Query("Select * From KDS_SaleModePropertySetting Where ProductLevelID = 2").Rows.Cast(Of DataRow).Single().ItemArray))
        Assert.Equal("5,5", Col(KDSSettingSQL.ListKDSSaleModeSetting(u, c, "5"), "ProductLevelID"))
    End Sub

    Private Sub AddProductSettings()
        ' Shop 2 gets settings for products 100, 101, the deleted 102, 110 and 200, while shop 5
        ' gets settings for 100 and 101.
        db.Execute("INSERT INTO KDS_ProductSetting(ProductID, ProductLevelID, KDSStep, KDSID) VALUES (100, 2, 1, 1), (101, 2, 1, 1), (102, 2, 1, 1), (110, 2, 2, 3), (200, 2, 1, 1), (100, 5, 1, 1), (101, 5, 99, 4)")
    End Sub

    <Fact>
    Public Sub KDSProductSettingsByGroupDeptOrProduct()
        AddProductSettings()
        ' The second argument chooses what the ID list names: 1 for groups, 2 for departments and
        ' 3 for products; group 1 yields its live products only, so 102 is missing.
        Assert.Equal("1:100,1:101,1:110", String.Join(",", KDSSettingSQL.ListProductIDForKDSSetting(u, c, 1, "1").Rows.Cast(Of DataRow).Select(Function(r) r("ForGroupID") & ":" & r("ProductID")).OrderBy(Function(s) s)))
        Assert.Equal("100,101", String.Join(",", Col(KDSSettingSQL.ListProductIDForKDSSetting(u, c, 2, "10"), "ProductID").Split(","c).OrderBy(Function(s) s)))
        ' The deleted product 102 is dropped even when it is named directly.
        Assert.Equal("200", Col(KDSSettingSQL.ListProductIDForKDSSetting(u, c, 3, "200, 102"), "ForGroupID"))

        db.InTransaction(Sub(t)
                             ' Deleting by department 11 for shop 2 removes only product 110's
                             ' row, and the insert then writes its new step, KDS, printer and
                             ' comment.
                             KDSSettingSQL.DeleteKDSProductSetting(u, c, t, 2, 2, "11")
                             KDSSettingSQL.InsertKDSProductSetting(u, c, t, KDSSettingSQL.StringForAddKDSProductSetting(110, 2, 3, 2, "P'2", 1, 5, 10, "Fry", "NOW()", "'2026-03-01 10:00:00'"))
                         End Sub)
        Assert.Equal("110:3:2:P'2:Fry", db.Values("Select Concat(ProductID, ':', KDSStep, ':', KDSID, ':', PrinterID, ':', KDSStepComment) From KDS_ProductSetting Where ProductID = 110"))
        ' Deleting by group 1 for shop 2 removes 100, 101 and 110 but keeps the deleted product
        ' 102, product 200 from group 2, and every shop 5 row.
        db.InTransaction(Sub(t) KDSSettingSQL.DeleteKDSProductSetting(u, c, t, 2, 1, "1"))
        Assert.Equal("102:2,200:2,100:5,101:5", db.Values("Select Concat(ProductID, ':', ProductLevelID) From KDS_ProductSetting Order By ProductLevelID, ProductID"))
        ' Deleting by product is limited to the given shop.
        db.InTransaction(Sub(t) KDSSettingSQL.DeleteKDSProductSetting(u, c, t, 5, 3, "101"))
        Assert.Equal("102:2,200:2,100:5", db.Values("Select Concat(ProductID, ':', ProductLevelID) From KDS_ProductSetting Order By ProductLevelID, ProductID"))
        ' The ID list is checked before anything runs, so no transaction is needed for the call to
        ' throw.
        Assert.Throws(Of ArgumentException)(Sub() KDSSettingSQL.DeleteKDSProductSetting(u, c, Nothing, 2, 3, "100) OR (1=1"))
    End Sub

    <Fact>
    Public Sub KDSStepFigures()
        Dim stored As Integer = -1
        ' On empty tables the maximum step is 0, the count returned is 1 and the value passed back
        ' through the ByRef argument is 0.
        Assert.Equal(0, KDSSettingSQL.GetMaxKDSStepData(u, c))
        Assert.Equal(1, KDSSettingSQL.GetMaxNumberKDSIn1Step(u, c, stored))
        Assert.Equal(0, stored)

        AddProductSettings()
        db.Execute("INSERT INTO KDS_ProductSetting(ProductID, ProductLevelID, KDSStep, KDSID) VALUES (100, 2, 1, 2), (100, 2, 100, 1), (100, 2, 100, 2), (100, 2, 100, 3), (100, 2, 100, 4);" &
                   "INSERT INTO Property VALUES (4)")
        ' Although rows exist with steps 99 and 100, the maximum step read back is 2; the count
        ' returned becomes 4 and the value passed back through the ByRef argument becomes 3.
        Assert.Equal(2, KDSSettingSQL.GetMaxKDSStepData(u, c))
        Assert.Equal(4, KDSSettingSQL.GetMaxNumberKDSIn1Step(u, c, stored))
        Assert.Equal(3, stored)
    End Sub

    <Fact>
    Public Sub KDSSettingViewsByProductDeptAndGroup()
        AddProductSettings()
        db.Execute("INSERT INTO KDS_ProductSetting(ProductID, ProductLevelID, KDSStep, KDSID) VALUES (100, 2, 2, 3)")

        ' Every product in the list gets a row, and 110, which has no shop 5 setting, shows an
        ' empty step.
        Dim byProduct = KDSSettingSQL.GetKDSProductSettingByProduct(u, c, 5, "100, 110")
        Assert.Equal("100,110", Col(byProduct, "ProductID"))
        Assert.Equal("1,", Col(byProduct, "KDSStep"))
        Dim byDept = KDSSettingSQL.GetKDSProductSettingByProductDept(u, c, 2, "10, 11")
        ' The department view reports the department ID in the ProductID column, one row per
        ' distinct step and KDS pair: department 10 gives 1:1 and 2:3, and department 11 gives
        ' 2:3.
        Assert.Equal("10:1:1,10:2:3,11:2:3", String.Join(",", byDept.Rows.Cast(Of DataRow).Select(Function(r) r("ProductID") & ":" & r("KDSStep") & ":" & r("KDSID"))))
        Dim byGroup = KDSSettingSQL.GetKDSProductSettingByProductGroup(u, c, 2, "1, 2")
        ' The group view uses the same layout, putting the group ID in ProductID and the group
        ' code in ProductCode.
        Assert.Equal("1:1:1,1:2:3,2:1:1", String.Join(",", byGroup.Rows.Cast(Of DataRow).Select(Function(r) r("ProductID") & ":" & r("KDSStep") & ":" & r("KDSID"))))
        Assert.Equal("G1,G1,G2", Col(byGroup, "ProductCode"))
        ' An ID text carrying a second statement is refused.
        Assert.Throws(Of ArgumentException)(Sub() KDSSettingSQL.GetKDSProductSettingByProductGroup(u, c, 2, "1; DROP TABLE Products"))
    End Sub
End Class
