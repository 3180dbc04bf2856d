''' <summary>
''' Tests the back office settings calls reached through Sql, each against the fixture database
''' emptied before every test, seeding only the tables a test reads. Single-row configurations are
''' written twice to show that the second call changes the one stored row rather than adding
''' another. Calls that take a transaction run inside the fixture's InTransaction, while the others
''' run on the bare connection. ID lists given as text must hold only integers, or the call throws
''' ArgumentException before any statement runs. Values containing quotes are round-tripped to show
''' they are stored exactly as written.
''' </summary>
Public Class SettingsTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly db As DatabaseFixture
    Private ReadOnly u As CDBUtil
    Private ReadOnly c As MySqlConnection
    ''' <summary>
    ''' The stamp is SQL text with its quotes included, so tests can pass either it or "NOW()" where
    ''' a time is expected.
    ''' </summary>
    Private Const Stamp As String = "'2026-03-01 10:00:00'"

    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
        db.Clear()
        u = db.DbUtil
        c = db.Conn
    End Sub

    Private Shared Function Col(ByVal table As DataTable, ByVal name As String) As String
        Return DatabaseFixture.Column(table, name)
    End Function

    Private Sub AddShops()
        ' Of these levels, only 2 and 5 are returned by the all-shops list; head office, the
        ' deleted shop 3 and shop 4 are left out.
        db.Execute("INSERT INTO ProductLevel VALUES (1, 'HQ', 'Head office', 1, 0, 0), (2, 'S2', 'Shop 2', 1, 0, 0), (3, 'S3', 'Shop 3', 1, 0, 1), (4, 'S4', 'Master', 1, 1, 0), (5, 'S5', 'Store', 0, 0, 0)")
    End Sub

    Private Sub AddComputers()
        AddShops()
        ' Computer access rows tie computer 2 to both shops 2 and 5, and tie the deleted computer
        ' 4 to shop 2.
        db.Execute("INSERT INTO ComputerName(ComputerID, ComputerName, ComputerType, Deleted) VALUES (1, 'POS1', 0, 0), (2, 'POS2', 0, 0), (3, 'KDS', 3, 0), (4, 'Old', 0, 1);" &
                   "INSERT INTO ComputerAccess VALUES (1, 2), (2, 2), (2, 5), (3, 2), (4, 2)")
    End Sub

    <Fact>
    Public Sub CancanPaymentAndConfigSettingsAreReplaced()
        db.Execute("INSERT INTO PayType VALUES (1, 'CC', 'Card', 110, 0), (2, 'QR', 'QR pay', 110, 0), (3, 'Old', 'Old', 110, 1), (4, 'BZ', 'Buzz', 15, 0)")
        ' Each setting is written twice, and the later values replace the earlier ones.
        Sql.UpdateCancanPaymentSetting(u, c, 1, "first", "gw", "THB")
        Sql.UpdateCancanPaymentSetting(u, c, 1, "Card's pay", "gw2", "JPY")
        Sql.UpdateCancanConfigSetting(u, c, "http://pay", "key1")
        Sql.UpdateCancanConfigSetting(u, c, "http://pay2", "key2")

        Assert.Equal("Card's pay", Sql.GetCancanPaymentSetting(u, c, 1).Rows(0)("Description"))
        ' Pay type 2 has no stored setting, yet it still returns a row, with a null currency.
        Assert.True(IsDBNull(Sql.GetCancanPaymentSetting(u, c, 2).Rows(0)("Currency")))
        ' Pay type 3 is deleted and type 4 has a different type code, so only 1 and 2 are listed.
        Assert.Equal("1,2", Col(Sql.ListCancanPaymentSetting(u, c), "TypeID"))
        Assert.Equal("JPY,", Col(Sql.ListCancanPaymentSetting(u, c), "Currency"))
        ' Skip(1) leaves out the key column so that only the two stored values are compared.
        Assert.Equal("http://pay2|key2", String.Join("|", Sql.GetCancanConfigSetting(u, c).Rows(0).ItemArray.Skip(1)))
    End Sub

    <Fact>
    Public Sub QRSurveySettingsAndShopLinks()
        AddShops()
        ' Adding returns the new ID, counting up from 1.
        Assert.Equal(1, Sql.AddNewQRSurveyConfigSetting(u, c, "B1", "d1", "one"))
        Assert.Equal(2, Sql.AddNewQRSurveyConfigSetting(u, c, "B2", "d2", "two"))
        Sql.UpdateQRSurveyConfigSetting(u, c, 2, "B2x", "d2x", "it's two")
        Sql.UpdateQRSurveyShopLink(u, c, 2, "1, 3")
        ' Each link call replaces the setting's earlier shop list, and an ID with no matching
        ' shop, such as 99, does not appear in the listing.
        Sql.UpdateQRSurveyShopLink(u, c, 2, "2, 4, 99")
        Sql.UpdateQRSurveyShopLink(u, c, 1, "2")
        ' The text "abc" makes the call throw, so the links saved just before remain.
        Assert.Throws(Of ArgumentException)(Sub() Sql.UpdateQRSurveyShopLink(u, c, 2, "2,abc"))

        Assert.Equal("1,2", Col(Sql.GetQRSurveySetting(u, c, 0), "SettingID"))
        Assert.Equal("it's two", Sql.GetQRSurveySetting(u, c, 2).Rows(0)("Description"))
        Assert.Equal("2,4", Col(Sql.ListQRSurveyShopLink(u, c, 2), "ProductLevelID"))
        ' Setting 0 lists all settings, while the shop list returns only the levels 2 and 5.
        Assert.Equal("2,5", Col(Sql.ListAllShopData(u, c), "ProductLevelID"))

        ' Deleting setting 2 also removes its shop links, leaving only setting 1's link to shop 2.
        Sql.DeleteQRSurveyConfigSetting(u, c, 2)
        Assert.Equal("1", Col(Sql.GetQRSurveySetting(u, c, 0), "SettingID"))
        Assert.Equal(1L, db.Scalar("Select Count(*) From QRSurvey_ShopLink"))
    End Sub

    <Fact>
    Public Sub InventoryDepartmentsAreSoftDeletedAndTheirIDsKept()
        ' Each add returns the next department ID.
        Assert.Equal(1, Sql.AddNewInventoryDepartment(u, c, "D1", "Kitchen"))
        Assert.Equal(2, Sql.AddNewInventoryDepartment(u, c, "D2", "Bar"))
        Sql.UpdateInventoryDepartment(u, c, 1, "D1", "Chef's kitchen")
        Sql.DeleteInventoryDepartment(u, c, 2)

        Assert.Equal("Chef's kitchen", Col(Sql.GetInventoryDepartment(u, c, 0), "DepartmentName"))
        Assert.Equal(0, Sql.GetInventoryDepartment(u, c, 2).Rows.Count)
        ' The deleted department keeps its ID, so the next one is 3 rather than 2.
        Assert.Equal(3, Sql.AddNewInventoryDepartment(u, c, "D3", "Store"))
    End Sub

    <Fact>
    Public Sub SaleModesAndPrintersListOnlyLiveRows()
        ' Rows are inserted out of ID order, and deleted rows are mixed in.
        db.Execute("INSERT INTO SaleMode(SaleModeID, SaleModeName, Deleted) VALUES (3, 'Delivery', 0), (1, 'Dine In', 0), (2, 'Take Away', 1);" &
                   "INSERT INTO Printers VALUES (0, 0), (2, 0), (1, 0), (3, 1)")

        Assert.Equal("1,3", Col(Sql.ListAvailableSaleMode(u, c), "SaleModeID"))
        ' This printer list leaves out printer 0 as well as the deleted printer 3, unlike the KDS
        ' printer list.
        Assert.Equal("1,2", Col(Sql.ListAllPrinter(u, c), "PrinterID"))
    End Sub

    <Fact>
    Public Sub SingleRowSettingsAreCreatedThenChanged()
        ' VB strings have no escapes, so "\n" and "\r\n" are backslash text, and the read-back
        ' shows the backslashes kept intact.
        Sql.UpdateDeliveryTransactionConfigSetting(u, c, "P1", "\n", 1, 1, 0, 1, 0, 1)
        Sql.UpdateDeliveryTransactionConfigSetting(u, c, "P2", "\r\n", 0, 0, 1, 0, 1, 0)
        Sql.UpdateBuzzeBeeConfigSetting(u, c, "u1", "t1", "b1", "m1", 0)
        Sql.UpdateBuzzeBeeConfigSetting(u, c, "u2", "t2", "b2", "void 'manual'", 1)
        Sql.UpdateValueDesignConfigSetting(u, c, 1, "pos-host", "80", "s1", "k1", "p1", "v1", 0)
        Sql.UpdateValueDesignConfigSetting(u, c, 0, "localhost", "81", "s2", "k2", "p2", "v2", 1)
        Sql.UpdateiNetLogaConfigSetting(u, c, "u1", "n1", "w1", "c1", 2, 0)
        Sql.UpdateiNetLogaConfigSetting(u, c, "u2", "n2", "w2", "c2", 3, 1)
        Sql.UpdateMemberFrontFeature(u, c, 1, 1, 1, 10, 1, 1, 1, 1)
        Sql.UpdateMemberFrontFeature(u, c, 0, 1, 0, 30, 1, 0, 1, 0)

        ' Each getter returns exactly one row keyed 1, holding the second call's values, so the
        ' first call created the row and the second changed it.
        Assert.Equal("1|P2|\r\n|0|0|1|0|1|0", String.Join("|", Sql.GetDeliveryTransactionConfigSetting(u, c).Rows.Cast(Of DataRow).Single().ItemArray))
        Assert.Equal("1|u2|t2|b2|void 'manual'|1", String.Join("|", Sql.GetBuzzeBeeConfig(u, c).Rows.Cast(Of DataRow).Single().ItemArray))
        ' The first argument is stored as a column of its own, right after the key.
        Assert.Equal("1|0|localhost|81|s2|k2|p2|v2|1", String.Join("|", Sql.GetValueDesignConfig(u, c).Rows.Cast(Of DataRow).Single().ItemArray))
        Assert.Equal("1|u2|n2|w2|c2|3|1", String.Join("|", Sql.GetiNetLogaConfig(u, c).Rows.Cast(Of DataRow).Single().ItemArray))
        Assert.Equal("1|0|1|0|30|1|0|1|0", String.Join("|", Sql.GetMemberFrontFeature(u, c).Rows.Cast(Of DataRow).Single().ItemArray))
    End Sub

    <Fact>
    Public Sub BuzzeBeeShopPaymentAndComputerSettings()
        AddComputers()
        db.Execute("INSERT INTO PayType VALUES (1, 'BZ', 'Buzz', 15, 0), (2, 'BZ2', 'Buzz 2', 15, 0), (3, 'CC', 'Card', 110, 0)")
        ' Calling twice inside one transaction still leaves a single row for the shop and for the
        ' computer.
        db.InTransaction(Sub(t)
                             Sql.UpdateBuzzeBeeShopConfig(u, c, t, 2, "old", 7, Stamp)
                             Sql.UpdateBuzzeBeeShopConfig(u, c, t, 2, "BR-2", 7, Stamp)
                             Sql.UpdateBuzzeBeeComputerConfig(u, c, t, 1, "old", 7, Stamp)
                             Sql.UpdateBuzzeBeeComputerConfig(u, c, t, 1, "T-1", 7, "NOW()")
                         End Sub)
        ' The payment condition for pay type 2 is replaced by the second call.
        Sql.UpdateBuzzeBeePaymentCondition(u, c, 2, "9", 1, 5, 0, 0)
        Sql.UpdateBuzzeBeePaymentCondition(u, c, 2, "8", 10, 12, 1, 1)

        ' Only shop 2 has a branch row.
        Assert.Equal("2", Col(Sql.ListBuzzeBeeShopConfig(u, c), "ProductLevelID"))
        Assert.Equal("BR-2", Sql.ListBuzzeBeeShopConfig(u, c).Rows(0)("BuzzeBee_BranchID"))
        Assert.Equal("1,2", Col(Sql.ListBuzzeBeePaymentCondition(u, c, 0), "TypeID"))
        Assert.Equal("8|10|12|1|1", String.Join("|", Sql.ListBuzzeBeePaymentCondition(u, c, 2).Rows(0).ItemArray.Skip(4)))
        ' Computer 2 shows up under both of its shops, the KDS computer 3 is listed for shop 2,
        ' and the deleted computer 4 never appears.
        Assert.Equal("2", Col(Sql.ListAllComputerInShop(u, c, 5), "ComputerID"))
        Assert.Equal("1,2,3", Col(Sql.ListAllComputerInShop(u, c, 2), "ComputerID"))
        ' For shop 2 the computer settings list leaves out the KDS computer 3, and computer 2,
        ' which has no stored terminal, shows an empty terminal ID.
        Dim computers = Sql.ListBuzzeBeeComputerConfig(u, c, 2)
        Assert.Equal("1,2", Col(computers, "ComputerID"))
        Assert.Equal("T-1,", Col(computers, "BuzzeBee_TerminalID"))
        ' Shop 0 lists every computer and shop pair, so computer 2 appears twice.
        Assert.Equal("2,2,5", Col(Sql.ListBuzzeBeeComputerConfig(u, c, 0), "ProductLevelID"))
    End Sub

    <Fact>
    Public Sub ValueDesignComputerSettings()
        AddComputers()
        ' Writing twice in one transaction leaves one terminal ID for computer 2.
        db.InTransaction(Sub(t)
                             Sql.UpdateValueDesignComputerConfig(u, c, t, 2, "old", 7, Stamp)
                             Sql.UpdateValueDesignComputerConfig(u, c, t, 2, "VD-2", 7, Stamp)
                         End Sub)

        Dim computers = Sql.ListValueDesignComputerConfig(u, c, 5)
        Assert.Equal("2", Col(computers, "ComputerID"))
        Assert.Equal("VD-2", computers.Rows(0)("ValueDesign_TerminalID"))
        ' Computer 2's terminal ID appears for both of its shops, which shows it is held per
        ' computer rather than per computer and shop pair.
        Assert.Equal(",VD-2,VD-2", Col(Sql.ListValueDesignComputerConfig(u, c, 0), "ValueDesign_TerminalID"))
    End Sub

    <Fact>
    Public Sub OtherSystemFeaturesTurnOnWithOneAndOffWithAnyOtherValue()
        ' Every permission item and EDC type starts out deleted, so a value of 1 can be seen to
        ' restore them.
        db.Execute("INSERT INTO LinkOtherSystemFeature VALUES (1, 0), (2, 0);" &
                   "INSERT INTO PermissionItem VALUES (22005, 1), (22006, 1), (22009, 1), (1, 1);" &
                   "INSERT INTO EDC_TypeName VALUES (15, 1), (16, 1), (17, 1), (110, 1)")
        ' Only feature 2 is switched on; feature 1 stays off.
        Sql.OtherSystem_SetAvailableFeature(u, c, 2, 1)
        Sql.OtherSystem_SetFeatureForBuzzeBee(u, c, 1)
        Sql.OtherSystem_SetFeatureForValueDesign(u, c, 1)
        Sql.OtherSystem_SetFeatureForiNetLoga(u, c, 1)

        Assert.Equal("0,1", Col(Sql.ListLinkToOtherSystemFeature(u, c), "IsAvailable"))
        ' Switching the features on restores items 22005, 22006 and 22009 and EDC types 15, 16 and
        ' 17; item 1 and type 110 are not touched.
        Assert.Equal("1,0,0,0", Col(db.Query("Select Deleted From PermissionItem Order By PermissionItemID"), "Deleted"))
        Assert.Equal("0,0,0,1", Col(db.Query("Select Deleted From EDC_TypeName Order By EDCTypeID"), "Deleted"))

        ' The values 2 and 0 both switch the features off again, deleting every item and type they
        ' restored.
        Sql.OtherSystem_SetFeatureForBuzzeBee(u, c, 2)
        Sql.OtherSystem_SetFeatureForValueDesign(u, c, 0)
        Sql.OtherSystem_SetFeatureForiNetLoga(u, c, 2)
        Assert.Equal("1,1,1,1", Col(db.Query("Select Deleted From PermissionItem Order By PermissionItemID"), "Deleted"))
        Assert.Equal("1,1,1,1", Col(db.Query("Select Deleted From EDC_TypeName Order By EDCTypeID"), "Deleted"))
    End Sub

    <Fact>
    Public Sub MemberGroupsListOnlyLiveGroupsAboveOne()
        db.Execute("INSERT INTO MemberGroup VALUES (1, 'A0', 'Default', 0), (2, 'B', 'Gold', 0), (3, 'A', 'Silver', 0), (4, 'C', 'Old', 1)")

        ' Group 1 and the deleted group 4 are left out, and 3 comes before 2, matching their codes
        ' A and B.
        Assert.Equal("3,2", Col(Sql.ListMemberGroup(u, c), "MemberGroupID"))
    End Sub

    <Fact>
    Public Sub SAPReconAccounts()
        Assert.Equal(1, Sql.TELROMEX_AddNewSAPReconAccount(u, c, "R2", "G1", "V1", 0))
        Assert.Equal(2, Sql.TELROMEX_AddNewSAPReconAccount(u, c, "R1", "G2", "V2", 1))
        Assert.Equal(3, Sql.TELROMEX_AddNewSAPReconAccount(u, c, "R3", "G3", "V3", 1))
        ' The quote in "G'9" is stored intact.
        Sql.TELROMEX_UpdateSAPReconAccount(u, c, 1, "R9", "G'9", "V9", 1)
        Sql.TELROMEX_DeleteSAPReconAccount(u, c, 3)

        ' The deleted 3 is not listed.
        Assert.Equal("2,1", Col(Sql.TELROMEX_ListAllMappingSAPReconAccount(u, c), "ReconID"))
        Assert.Equal("1|R9|G'9|V9|1", String.Join("|", Sql.TELROMEX_GetMappingSAPReconAccount(u, c, 1).Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub MemberActivateRenewSettingsAndTheirGroups()
        Dim ids As New List(Of Integer)
        db.InTransaction(Sub(t)
                             ' Each add inside the transaction returns the next setting ID.
                             ids.Add(Sql.AddNewMemberActivateReNewSetting(u, c, t, 1, "Year", 1, 1, 0, 1, 7, Stamp))
                             ids.Add(Sql.AddNewMemberActivateReNewSetting(u, c, t, 1, "Month", 2, 6, 1, 0, 7, Stamp))
                             ids.Add(Sql.AddNewMemberActivateReNewSetting(u, c, t, 2, "Renew", 2, 3, 0, 0, 7, Stamp))
                             Sql.UpdateMemberActivateReNewSetting(u, c, t, 1, "Annual", 1, 2, 1, 0, 8, Stamp)
                             ' The member group text is a run of VALUES tuples joined with ", ",
                             ' so several groups can be added in one call.
                             Sql.AddMemberActivateReNewSettingMemberGroup(u, c, t, Sql.StringForAddMemberActivateReNewSettingMemberGroup(1, 2) & ", " & Sql.StringForAddMemberActivateReNewSettingMemberGroup(1, 3))
                             Sql.DeleteMemberActivateReNewSettingAllMemberGroup(u, c, t, 1)
                             Sql.AddMemberActivateReNewSettingMemberGroup(u, c, t, Sql.StringForAddMemberActivateReNewSettingMemberGroup(1, 4))
                         End Sub)

        Assert.Equal({1, 2, 3}, ids.ToArray())
        Assert.Equal("1,2", Col(Sql.ListMemberActivateReNewSetting(u, c, 1, 0), "SettingID"))
        ' The filter 1, 1 selects setting 1 alone, and the picked columns show the update's name,
        ' figures and staff 8.
        Assert.Equal("Annual|2|1|8", String.Join("|", Sql.ListMemberActivateReNewSetting(u, c, 1, 1).Rows(0).ItemArray.Where(Function(v, i) {2, 4, 5, 8}.Contains(i))))
        Assert.Equal("1:4", db.Values("Select Concat(SettingID, ':', MemberGroupID) From MemberActivateSetting_MemberGroup"))
        ' Text that carries a second statement after the tuple is refused before anything runs.
        Assert.Throws(Of ArgumentException)(Sub() Sql.AddMemberActivateReNewSettingMemberGroup(u, c, Nothing, "(1, 5); DELETE FROM MemberGroup"))
    End Sub

    <Fact>
    Public Sub MaterialOverHeadGroups()
        db.InTransaction(Sub(t)
                             ' The insert returns the new group ID, and the dates are passed as
                             ' quoted SQL literals.
                             Assert.Equal(1, Sql.InsertMaterialOverHeadGroup(u, c, t, "Q1", "'2026-01-01'", "'2026-03-31'", 7, Stamp))
                             Sql.InsertMaterialOverHeadGroup(u, c, t, "Q2", "'2026-04-01'", "'2026-06-30'", 7, Stamp)
                             Sql.UpdateMaterialOverHeadGroup(u, c, t, 1, "Q1 '26", "'2026-01-02'", "'2026-03-30'", 8, "NOW()")
                         End Sub)

        Assert.Equal("1,2", Col(Sql.ListMaterialOverHeadGroup(u, c, 0), "MaterialOverHeadGroupID"))
        Dim first = Sql.ListMaterialOverHeadGroup(u, c, 1).Rows(0)
        Assert.Equal({"Q1 '26", "2026-01-02", "8"}, {first("OverHeadGroupName"), CDate(first("StartDate")).ToString("yyyy-MM-dd"), first("UpdateStaffID").ToString()})
    End Sub

    Private Sub AddMaterials()
        ' Deletion is set at each level: group 3, department 12 and material 101 are deleted,
        ' while department 30 and material 300 are live but sit beneath the deleted group 3.
        db.Execute("INSERT INTO MaterialGroup VALUES (1, 'G1', 'Meat', 0), (2, 'G2', 'Veg', 0), (3, 'G0', 'Old', 1);" &
                   "INSERT INTO MaterialDept VALUES (10, 1, 'D1', 'Beef', 0), (11, 1, 'D2', 'Pork', 0), (12, 1, 'D0', 'Old', 1), (20, 2, 'D3', 'Leaf', 0), (30, 3, 'D4', 'Gone', 0);" &
                   "INSERT INTO Materials(MaterialID, MaterialDeptID, MaterialCode, Deleted) VALUES (100, 10, 'M1', 0), (101, 10, 'M2', 1), (110, 11, 'M3', 0), (120, 12, 'M4', 0), (200, 20, 'M5', 0), (300, 30, 'M6', 0)")
    End Sub

    <Fact>
    Public Sub MaterialListsHideDeletedGroupsDeptsAndMaterials()
        AddMaterials()

        ' A department under a deleted group, such as 30, is left out as well.
        Assert.Equal("1,2", Col(Sql.ListMaterialGroup(u, c), "MaterialGroupID"))
        Assert.Equal("10,11,20", Col(Sql.ListMaterialDept(u, c, 0), "MaterialDeptID"))
        Assert.Equal("10,11", Col(Sql.ListMaterialDept(u, c, 1), "MaterialDeptID"))
        ' A material is listed only when it and its department and group are all live, so 101, 120
        ' and 300 are hidden.
        Assert.Equal("100,110,200", Col(Sql.ListMaterial(u, c, 0, 0), "MaterialID"))
        Assert.Equal("100,110", Col(Sql.ListMaterial(u, c, 1, 0), "MaterialID"))
        Assert.Equal("110", Col(Sql.ListMaterial(u, c, 1, 11), "MaterialID"))
    End Sub

    <Fact>
    Public Sub MaterialOverHeadCostsByGroupDeptAndMaterial()
        AddMaterials()
        ' Group 5 starts with the deleted material 101 and material 120 from the deleted
        ' department, and group 6 holds 200.
        db.Execute("INSERT INTO MaterialOverHeadCostTable VALUES (101, 5, 9, 0, 0), (120, 5, 9, 0, 0), (200, 6, 9, 0, 0)")
        db.InTransaction(Sub(t)
                             ' Deleting by material group 1 also clears 101 and 120, while
                             ' inserting by group 1 adds only the live 100 and 110 at an amount of
                             ' 2.5.
                             Sql.DeleteMaterialOverHeadCostByMaterialGroup(u, c, t, 5, "1")
                             Sql.InsertMaterialOverHeadCostByMaterialGroup(u, c, t, 5, 1, 2.5D, 0, 1)
                             Sql.DeleteMaterialOverHeadCostByMaterialDept(u, c, t, 5, 20)
                             Sql.InsertMaterialOverHeadCostByMaterialDept(u, c, t, 5, 20, 0, 10D, 2)
                             ' The per-material rows for 110 and 200 replace the ones just written
                             ' for them by group and by department.
                             Sql.DeleteMaterialOverHeadCost(u, c, t, 5, "110, 200")
                             Sql.InsertMaterialOverHeadCostByGroupOfMaterial(u, c, t, Sql.StringForInsertMaterialOverHeadCost(110, 5, 1.5D, 0, 1) & ", " & Sql.StringForInsertMaterialOverHeadCost(200, 5, 0, 20, 2))
                         End Sub)

        Dim rows = db.Values("Select Concat(MaterialID, ':', MaterialOverHeadGroupID, ':', OverHeadCost, ':', OverHeadPercent, ':', AmountOrPercent) From MaterialOverHeadCostTable Order By MaterialOverHeadGroupID, MaterialID")
        ' Group 6 is never touched, and 101 and 120 are gone from group 5.
        Assert.Equal("100:5:2.5000:0.0000:1,110:5:1.5000:0.0000:1,200:5:0.0000:20.0000:2,200:6:9.0000:0.0000:0", rows)
        Dim costs = Sql.ListMaterialOverHeadCost(u, c, 5, 0, 0)
        Assert.Equal("100,110,200", Col(costs, "MaterialID"))
        ' The list picks live materials only, showing each one's group-5 percentage.
        Assert.Equal("5:0.0000,5:0.0000,5:20.0000", String.Join(",", costs.Rows.Cast(Of DataRow).Select(Function(r) r("MaterialOverHeadGroupID") & ":" & r("OverHeadPercent"))))
        Assert.Equal("100,110", Col(Sql.ListMaterialOverHeadCost(u, c, 5, 1, 0), "MaterialID"))

        ' The group, department and explicit inserts all keep a dot as the decimal point under the
        ' comma culture.
        DatabaseFixture.InCommaCulture(Sub() db.InTransaction(Sub(t)
                                                                  Sql.InsertMaterialOverHeadCostByMaterialGroup(u, c, t, 7, 1, 0.25D, 0, 1)
                                                                  Sql.InsertMaterialOverHeadCostByMaterialDept(u, c, t, 7, 20, 0, 0.5D, 2)
                                                                  Sql.InsertMaterialOverHeadCostByGroupOfMaterial(u, c, t, Sql.StringForInsertMaterialOverHeadCost(300, 7, 1.5D, 2.5D, 1))
                                                              End Sub))
        ' The explicit insert accepts material 300 even though its group is deleted.
        Assert.Equal("100:0.2500:0.0000,110:0.2500:0.0000,200:0.0000:0.5000,300:1.5000:2.5000", db.Values("Select Concat(MaterialID, ':', OverHeadCost, ':', OverHeadPercent) From MaterialOverHeadCostTable Where MaterialOverHeadGroupID = 7 Order By MaterialID"))
    End Sub

    <Fact>
    Public Sub IDListsThatAreNotAllIntegersAreRefusedBeforeAnyStatement()
        AddMaterials()
        db.Execute("INSERT INTO MaterialOverHeadCostTable VALUES (100, 5, 9, 0, 0)")

        ' Both calls throw before running any statement, even with no transaction, so the one row
        ' remains.
        Assert.Throws(Of ArgumentException)(Sub() Sql.DeleteMaterialOverHeadCost(u, c, Nothing, 5, "100, 1) OR (1=1"))
        Assert.Throws(Of ArgumentException)(Sub() Sql.DeleteMaterialOverHeadCostByMaterialGroup(u, c, Nothing, 5, "1, x"))
        Assert.Equal(1L, db.Scalar("Select Count(*) From MaterialOverHeadCostTable"))
    End Sub

    <Fact>
    Public Sub OneEmPowerTerminalIsInsertedOnceThenUpdatedKeepingPOSID()
        AddComputers()
        ' The first call inserts the terminal row.
        db.InTransaction(Sub(t) Sql.UpdateOneEmPowerTerminalConfig(u, c, t, 1, "user1", "pw1", Stamp))
        ' The POSID is set outside the calls to show that the next update keeps it.
        db.Execute("Update OneEmPower_TerminalData Set POSID = 'POS-9'")
        db.InTransaction(Sub(t) Sql.UpdateOneEmPowerTerminalConfig(u, c, t, 1, "user2", "p'w2", "NOW()"))

        Dim terminals = Sql.ListOneEmPowerTerminalConfig(u, c, 2)
        Assert.Equal("1,2", Col(terminals, "ComputerID"))
        ' Computer 2 has no terminal row, so its user name is empty, and the KDS computer 3 is not
        ' listed.
        Assert.Equal("user2,", Col(terminals, "UserName"))
        ' The update changed the password, quote and all, and left the POSID as it was.
        Assert.Equal("p'w2|POS-9", String.Join("|", db.Query("Select Password, POSID From OneEmPower_TerminalData").Rows(0).ItemArray))
        Assert.Equal("2,2,5", Col(Sql.ListOneEmPowerTerminalConfig(u, c, 0), "ProductLevelID"))
    End Sub

    <Fact>
    Public Sub ShopAreaGroupsAreAddedChangedAndSoftDeletedWithTheirAreas()
        db.InTransaction(Sub(t)
                             ' On an empty table the next ID is 1, and it is read within the same
                             ' transaction.
                             Assert.Equal(1, Sql.GetNewIDFromTableName(u, c, t, "ShopAreaGroup", "AreaGroupID"))
                             Sql.AddNewShopAreaGroup(u, c, t, "North", 7, Stamp)
                             Sql.AddNewShopAreaGroup(u, c, t, "East", 7, Stamp)
                             Sql.UpdateShopAreaGroup(u, c, t, 1, "West's", 8, Stamp)
                             Sql.AddNewShopArea(u, c, t, 1, "A1", "Area 1", 7, Stamp)
                             Sql.AddNewShopArea(u, c, t, 2, "A2", "Area 2", 7, Stamp)
                             ' Deleting group 1 flags it deleted, records staff 9 as updater and
                             ' also flags its area 1 deleted.
                             Sql.DeleteShopAreaGroup(u, c, t, 1, 9, "NOW()")
                         End Sub)

        Assert.Equal("2", Col(Sql.ListShopAreaGroup(u, c), "AreaGroupID"))
        Assert.Equal("West's|1|9", String.Join("|", Sql.GetShopAreaGroup(u, c, 1).Rows(0).ItemArray.Skip(1).Take(3)))
        ' The list for group 1 is empty because its only area is deleted, while the area itself
        ' can still be fetched.
        Assert.Equal("", Col(Sql.ListShopArea(u, c, 1), "AreaID"))
        Assert.Equal("1", Sql.GetShopArea(u, c, 1).Rows(0)("Deleted").ToString())
        Assert.Equal("2", Col(Sql.ListShopArea(u, c, 2), "AreaID"))
    End Sub

    <Fact>
    Public Sub ShopAreasHoldEachShopOnceWithinTheirGroup()
        AddShops()
        db.Execute("INSERT INTO ShopAreaGroup(AreaGroupID, AreaGroupName) VALUES (1, 'G');" &
                   "INSERT INTO ShopArea(AreaID, AreaGroupID, AreaCode, AreaName) VALUES (1, 1, 'B', 'Area B'), (2, 1, 'A', 'Area A'), (3, 2, 'C', 'Other group');" &
                   "INSERT INTO ShopAreaDetail VALUES (1, 2), (1, 5), (3, 2)")
        db.InTransaction(Sub(t)
                             ' Placing shops 2 and 4 in area 2 takes shop 2 out of area 1 in the
                             ' same group, but shop 2's row under area 3, which sits in another
                             ' group, stays.
                             Sql.AddUpdateShopAreaDetail(u, c, t, 1, 2, {2, 4}, 7, Stamp)
                             ' An empty shop array for area 1 neither adds nor removes shops, but
                             ' it still records staff 8 as updater.
                             Sql.AddUpdateShopAreaDetail(u, c, t, 1, 1, New Integer() {}, 8, "NOW()")
                             Sql.UpdateShopArea(u, c, t, 2, 1, "A", "Area A'", 7, Stamp)
                         End Sub)

        ' Each shop sits in at most one area within group 1, and shop 5 keeps its place in area 1.
        Assert.Equal("1:5,2:2,2:4,3:2", db.Values("Select Concat(AreaID, ':', ProductLevelID) From ShopAreaDetail Order By AreaID, ProductLevelID"))
        Assert.Equal("8", Sql.GetShopArea(u, c, 1).Rows(0)("UpdateStaffID").ToString())
        ' Areas are listed by code, so area 2, coded A, comes before area 1, coded B.
        Assert.Equal("2,1", Col(Sql.ListShopArea(u, c, 1), "AreaID"))
        Assert.Equal("Area A'", Sql.GetShopArea(u, c, 2).Rows(0)("AreaName"))
        ' Only shops 2 and 4, which sit in area 2, show its ID; the other shops come back with an
        ' empty area.
        Assert.Equal(",2,2,", Col(Sql.ListAllShopForShopAreaSetting(u, c, 2), "AreaID"))

        ' Deleting area 2 flags it deleted and also removes its shop rows.
        db.InTransaction(Sub(t) Sql.DeleteShopArea(u, c, t, 2, 9, Stamp))
        Assert.Equal("1", Col(Sql.ListShopArea(u, c, 1), "AreaID"))
        Assert.Equal(0L, db.Scalar("Select Count(*) From ShopAreaDetail Where AreaID = 2"))
    End Sub
End Class
