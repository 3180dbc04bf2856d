Public Class SettingsTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly db As DatabaseFixture

    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
        db.Clear()
    End Sub

    <Fact>
    Public Sub ListAvailableSaleModeListsOnlyModesNotDeletedInOrder()
        db.Execute("INSERT INTO SaleMode(SaleModeID, SaleModeName, Deleted) VALUES (3, 'Delivery', 0), (1, 'Dine In', 0), (2, 'Take Away', 1)")

        Dim table As DataTable = Sql.ListAvailableSaleMode(db.DbUtil, db.Conn)

        Assert.Equal({1, 3}, table.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("SaleModeID"))).ToArray())
    End Sub
End Class
