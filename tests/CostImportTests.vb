Imports System.IO

Public Class CostImportTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly db As DatabaseFixture

    ''' <summary>
    ''' xUnit builds a new instance for each test while the class fixture keeps one database, so the
    ''' constructor empties every table and reseeds it before each test runs.
    ''' </summary>
    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
        db.Clear()
        ' The materials share small units in a way the unit checks rely on: 100 and 102 use small
        ' unit 5 and 101 uses 6. The ProductLevel rows vary the shop and deleted flags so the
        ' product save test can see which shops a new cost group is linked to.
        db.Execute("INSERT INTO MaterialGroup VALUES (1, 'MG1', 'Meat', 0); INSERT INTO MaterialDept VALUES (10, 1, 'MD1', 'Beef', 0);" &
                   "INSERT INTO Materials(MaterialID, MaterialDeptID, MaterialCode, MaterialName, UnitSmallID) VALUES (100, 10, 'M100', 'Beef slice', 5), (101, 10, 'M101', 'Pork', 6), (102, 10, 'M102', 'Chicken', 5);" &
                   "INSERT INTO UnitLarge VALUES (1, 'Box'), (2, 'Pack');" &
                   "INSERT INTO UnitRatio VALUES (1, 5, 2, 12, 0), (2, 6, 0, 3, 0);" &
                   "INSERT INTO MaterialCostGroup(MaterialCostGroupID) VALUES (1), (2);" &
                   "INSERT INTO ProductLevel(ProductLevelID, IsShop, Deleted) VALUES (1, 1, 0), (2, 1, 0), (3, 1, 1), (4, 0, 0), (5, 1, 0);" &
                   "INSERT INTO ProductGroup VALUES (1, 1, 'PG1', 'Food', 0); INSERT INTO ProductDept VALUES (10, 1, 'PD1', 'Burgers', 0);" &
                   "INSERT INTO Products(ProductID, ProductDeptID, ProductCode, ProductName) VALUES (200, 10, 'P200', 'Burger'), (201, 10, 'P201', 'Fries');")
    End Sub

    ''' <summary>
    ''' A new GUID names each file, so tests never read one another's CSV.
    ''' </summary>
    Private Shared Function CsvFile(ByVal ParamArray lines() As String) As String
        Dim fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        File.WriteAllLines(fileName, lines)
        Return fileName
    End Function

    ''' <summary>
    ''' The read is asserted to succeed, so any test using this helper fails at once on an
    ''' unreadable file; the result text is thrown away.
    ''' </summary>
    Private Function LoadMaterials(ByVal ParamArray lines() As String) As List(Of ImportMaterialCostTable_Data)
        Dim list As List(Of ImportMaterialCostTable_Data) = Nothing
        Dim resultText As String = Nothing
        Assert.True(clsBackOfficeSetting.Import_MateiralCost_FromCSVToList(db.DbUtil, db.Conn, CsvFile(lines), list, resultText))
        Return list
    End Function

    Private Function LoadProducts(ByVal ParamArray lines() As String) As List(Of ImportProductCostTable_Data)
        Dim list As List(Of ImportProductCostTable_Data) = Nothing
        Dim resultText As String = Nothing
        Assert.True(clsBackOfficeSetting.Import_ProductCost_FromCSVToList(db.DbUtil, db.Conn, CsvFile(lines), list, resultText))
        Return list
    End Function

    ''' <summary>How many statements of one kind (INSERT, DELETE) the connection has run.</summary>
    Private Function Statements(ByVal kind As String) As Long
        ' COM_INSERT and COM_DELETE count statements for the whole session, not per call, so
        ' callers take a reading before a save and subtract it afterwards.
        Return CLng(db.Scalar("Select VARIABLE_VALUE From information_schema.SESSION_STATUS Where VARIABLE_NAME = 'COM_" & kind & "'"))
    End Function

    <Fact>
    Public Sub MaterialCsvIsCheckedRowByRow()
        ' Seven data lines give six results: the header yields none and neither does the two-field
        ' line, the quoted "Beef, sliced" stays one field, the second M101 passes because the
        ' first one failed its cost check, and the last M100 is flagged as a repeat of the first
        ' valid M100.
        Dim list = LoadMaterials("Code,Name,Cost,Unit", "M100,""Beef, sliced"",12.5,Box", "M101,Pork,abc,Pack", "M101,Pork,7,Pack",
                                 "M102,Chicken,5,Pack", "X999,Ghost,1,Box", "M100,Again,3,Box", "short,row")

        Assert.Equal({"", "Invalid material cost", "", "Unit Name For This Material Not Found In Database.", "Material Not Found In Database", "This Material Code exist more than 1 in array."},
                     list.Select(Function(m) m.ErrorText).ToArray())
        Assert.Equal({True, False, True, False, False, False}, list.Select(Function(m) m.CanInsertData).ToArray())
        Dim beef = list(0)
        ' IDs and the name come from the database rather than the CSV: the CSV name is replaced by
        ' the stored "Beef slice", and the group, department and unit IDs are looked up from the
        ' material and the unit name.
        Assert.Equal({100, 1, 10, 1, 5}, {beef.MaterialID, beef.MaterialGroupID, beef.MaterialDeptID, beef.UnitLargeID, beef.UnitSmallID})
        Assert.Equal("Beef slice", beef.MaterialName)
        Assert.Equal(12.5D, beef.Cost)
        ' The ratio depends on both the material's small unit and the chosen large unit, giving 6
        ' for beef by Box and 3 for pork by Pack.
        Assert.Equal(6D, beef.UnitRatio)
        Assert.Equal(3D, list(2).UnitRatio)
    End Sub

    <Fact>
    Public Sub UnreadableFileGivesFalseAndTheReason()
        Dim materials As List(Of ImportMaterialCostTable_Data) = Nothing
        Dim products As List(Of ImportProductCostTable_Data) = Nothing
        Dim resultText As String = Nothing

        ' A missing file does not throw; both readers return False and put the reason into
        ' resultText.
        Assert.False(Sql.Import_MateiralCost_FromCSVToList(db.DbUtil, db.Conn, Path.Combine(Path.GetTempPath(), "missing.csv"), materials, resultText))
        Assert.Contains("FileNotFound", resultText)
        Assert.False(clsBackOfficeSetting.Import_ProductCost_FromCSVToList(db.DbUtil, db.Conn, Path.Combine(Path.GetTempPath(), "missing.csv"), products, resultText))
        Assert.Contains("FileNotFound", resultText)
    End Sub

    <Fact>
    Public Sub MaterialSaveReplacesTheListedMaterialsInTheGroupAndStampsIt()
        ' Group 1 holds materials 100 and 101 and group 2 holds 100, so the save must touch only
        ' the listed material within the target group.
        db.Execute("INSERT INTO MaterialCostTable VALUES (100, 1, 1, 0, 0, 1), (101, 1, 2, 0, 0, 1), (100, 2, 3, 0, 0, 1)")
        Dim list = LoadMaterials("Code,Name,Cost,Unit", "M100,Beef,12.5,Box")
        Dim resultText As String = Nothing

        Assert.True(clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(db.DbUtil, db.Conn, 1, list, 7, resultText))

        Dim rows = db.Query("Select MaterialID, MaterialCostGroupID, MaterialPrice, SelectUnitLargeID, UnitSmallID, UnitSmallRatio From MaterialCostTable Order By MaterialCostGroupID, MaterialID").Rows
        ' Only material 100 in group 1 changes, taking the price, units and ratio from the CSV
        ' row; 101 in group 1 and 100 in group 2 keep their old values.
        Assert.Equal("100,1,12.5000,1,5,6.0000|101,1,2.0000,0,0,1.0000|100,2,3.0000,0,0,1.0000",
                     String.Join("|", rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray))))
        ' The staff ID and the update time are stamped on the target group alone; group 2 stays
        ' unstamped.
        Assert.Equal(7, db.Scalar("Select UpdateStaffID From MaterialCostGroup Where MaterialCostGroupID = 1"))
        Assert.Equal(1L, db.Scalar("Select ABS(TIMESTAMPDIFF(SECOND, UpdateDate, NOW())) < 60 From MaterialCostGroup Where MaterialCostGroupID = 1"))
        Assert.True(IsDBNull(db.Scalar("Select UpdateStaffID From MaterialCostGroup Where MaterialCostGroupID = 2")))

        ' With a culture that writes a comma as the decimal point the stored price is still 12.5,
        ' so the saved SQL does not depend on the thread culture.
        DatabaseFixture.InCommaCulture(Sub() Assert.True(clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(db.DbUtil, db.Conn, 2, list, 7, resultText)))
        Assert.Equal(12.5D, CDec(db.Scalar("Select MaterialPrice From MaterialCostTable Where MaterialID = 100 AND MaterialCostGroupID = 2")))

        ' A long list goes in batches: deletes of 2501 IDs, inserts of 1001 rows.
        Dim many = Enumerable.Range(1000, 2502).Select(Function(i) New ImportMaterialCostTable_Data With {.MaterialID = i, .Cost = 1}).ToList()
        ' Both counters are read before the batch save so only its statements are counted.
        Dim deletes As Long = Statements("DELETE"), inserts As Long = Statements("INSERT")
        Assert.True(clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(db.DbUtil, db.Conn, 2, many, 7, resultText))
        ' The 2502 IDs need 2 DELETE statements (2501 plus 1) and 3 INSERT statements (1001, 1001
        ' and 500), and the group ends with 2503 rows because material 100, saved earlier, is
        ' outside the deleted range.
        Assert.Equal({2L, 3L, 2503L}, {Statements("DELETE") - deletes, Statements("INSERT") - inserts, CLng(db.Scalar("Select Count(*) From MaterialCostTable Where MaterialCostGroupID = 2"))})
    End Sub

    <Fact>
    Public Sub FailedMaterialSaveRollsBackAndLeavesARecord()
        db.Execute("INSERT INTO MaterialCostTable VALUES (100, 1, 1, 0, 0, 1)")
        Dim list = LoadMaterials("Code,Name,Cost,Unit", "M100,Beef,12.5,Box")
        ' The same row listed twice makes the save fail partway through its statements.
        list.Add(list(0))
        Dim resultText As String = Nothing

        ' After the failure the old price of 1 is back, no extra row remains, the group is not
        ' stamped, and the error record is still there after the rollback.
        Assert.False(clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(db.DbUtil, db.Conn, 1, list, 7, resultText))

        Assert.Equal(1D, CDec(db.Scalar("Select MaterialPrice From MaterialCostTable Where MaterialID = 100 AND MaterialCostGroupID = 1")))
        Assert.Equal(1L, db.Scalar("Select Count(*) From MaterialCostTable"))
        Assert.True(IsDBNull(db.Scalar("Select UpdateStaffID From MaterialCostGroup Where MaterialCostGroupID = 1")))
        Assert.StartsWith("AddMaterialCostTable Failed : Add New Material CostTable", CStr(db.Scalar("Select ErrorText From StubErrorDetail")))
    End Sub

    <Fact>
    Public Sub ProductCsvGivesMarkersAndChecksMonthYear()
        ' Month and year are optional: a line without them is accepted, and repeats are judged by
        ' code together with month and year, so only the second P200 for month 3 is flagged.
        Dim list = LoadProducts("Code,Name,Cost,Month,Year", "P200,Burger,45.5,3,2026", "P200,Burger,40", "P200,Burger,41,4,2026",
                                "P200,Burger,42,3,2026", "P201,Fries,10,13,2026", "P999,Ghost,1")

        ' The reader marks rows that carry a month and year with -1 and rows without them with
        ' -99; the save test shows the -99 rows going into the group passed in and the -1 rows
        ' into a group chosen by month.
        Assert.Equal({-1, -99, -1}, list.Take(3).Select(Function(p) p.ImportProductCostGroupID).ToArray())
        Assert.Equal({True, True, True, False, False, False}, list.Select(Function(p) p.CanInsertData).ToArray())
        ' Month 13 fails the month/year check, and P999 has no product row.
        Assert.Equal({"This Product Code exist more than 1 in array.", "Invalid Cost Year/ Month", "Product Not Found In Database"},
                     list.Skip(3).Select(Function(p) p.ErrorText).ToArray())
        Assert.Equal({200, 10, 1}, {list(0).ProductID, list(0).ProductDeptID, list(0).ProductGroupID})
        Assert.Equal(45.5D, list(0).Cost)
        Assert.Equal({4, 2026}, {list(2).CostMonth, list(2).CostYear})
    End Sub

    <Fact>
    Public Sub ProductSavePutsRowsInGroupsByMonthYear()
        ' Group 1 begins on the first day of month 4, and group 9 is the group passed to the save,
        ' already holding products 200 and 201.
        db.Execute("INSERT INTO ProductCostGroup(ProductCostGroupID, StartDate) VALUES (1, '2026-04-01'), (9, '2025-01-01');" &
                   "INSERT INTO ProductCostTable VALUES (200, 9, 1), (201, 9, 2)")
        Dim list = LoadProducts("Code,Name,Cost,Month,Year", "P200,Burger,45.5,3,2026", "P201,Fries,11,3,2026", "P200,Burger,40", "P200,Burger,41,4,2026")
        Dim resultText As String = Nothing

        ' Every row in the list is saved here; no CanInsertData filter is applied.
        Assert.True(clsBackOfficeSetting.Import_ProductCost_AddProductCostList(db.DbUtil, db.Conn, 9, list, 7, resultText))

        Dim costs = db.Query("Select ProductID, ProductCostGroupID, ProductCost From ProductCostTable Order By ProductCostGroupID, ProductID").Rows
        ' The month-4 row goes to the existing group 1, the row without a month replaces 200 in
        ' group 9 while 201 keeps 2, and both month-3 rows go to a newly created group 10.
        Assert.Equal("200,1,41.0000|200,9,40.0000|201,9,2.0000|200,10,45.5000|201,10,11.0000",
                     String.Join("|", costs.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray))))
        Dim newGroup = db.Query("Select CostGroupName, DATE_FORMAT(StartDate, '%Y-%m-%d'), DATE_FORMAT(EndDate, '%Y-%m-%d'), InsertStaffID From ProductCostGroup Where ProductCostGroupID = 10").Rows(0)
        ' The new group is named after its month and year, runs from the first day of that month
        ' to the first day of the next, and records staff 7 as its creator.
        Assert.Equal({"Cost For 3/2026", "2026-03-01", "2026-04-01", "7"}, newGroup.ItemArray.Select(Function(v) v.ToString()).ToArray())
        ' Only shops 2 and 5 are linked to the new group; levels 3 (deleted) and 4 (not a shop)
        ' are left out.
        Assert.Equal("2,5", db.Values("Select ProductLevelID From ProductCostGroupLinkShop Where ProductCostGroupID = 10 Order By ProductLevelID"))
        ' Groups 1, 9 and 10 all carry staff 7 as their updater after the save.
        Assert.Equal(3L, db.Scalar("Select Count(*) From ProductCostGroup Where UpdateStaffID = 7"))

        list(0).Cost = 0.5D
        ' Saving the month-3 row again reuses group 10 instead of creating another group, and the
        ' 0.5 survives the comma culture.
        DatabaseFixture.InCommaCulture(Sub() Assert.True(clsBackOfficeSetting.Import_ProductCost_AddProductCostList(db.DbUtil, db.Conn, 9, list.GetRange(0, 1), 7, resultText)))
        Assert.Equal(0.5D, CDec(db.Scalar("Select ProductCost From ProductCostTable Where ProductID = 200 AND ProductCostGroupID = 10")))

        ' Marking every row with -99 sends all of them into group 9.
        Dim many = Enumerable.Range(1000, 2502).Select(Function(i) New ImportProductCostTable_Data With {.ProductID = i, .Cost = 1, .ImportProductCostGroupID = -99}).ToList()
        Dim deletes As Long = Statements("DELETE"), inserts As Long = Statements("INSERT")
        Assert.True(clsBackOfficeSetting.Import_ProductCost_AddProductCostList(db.DbUtil, db.Conn, 9, many, 7, resultText))
        ' Again 2 deletes and 3 inserts; the count is 2504 because products 200 and 201 lie
        ' outside the new ID range and stay in group 9.
        Assert.Equal({2L, 3L, 2504L}, {Statements("DELETE") - deletes, Statements("INSERT") - inserts, CLng(db.Scalar("Select Count(*) From ProductCostTable Where ProductCostGroupID = 9"))})
    End Sub
End Class
