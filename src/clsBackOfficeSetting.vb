' Gives shared entry points for importing material and product costs. Each method forwards its
' arguments unchanged to BackOfficeImportDataModule and returns that call's Boolean result. Every
' import has two steps: a load call reads a CSV file into a list of row objects through the given
' database utility and connection. An add call then takes such a list, together with a cost group
' ID and the updating staff ID. Messages come back through the ByRef resultText argument.
Imports System.Resources

Public Class clsBackOfficeSetting



    '***************************** Begin Of Import Material Cost ***********************************************

    Public Shared Function Import_MateiralCost_FromCSVToList(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal conn As MySql.Data.MySqlClient.MySqlConnection, ByVal csvFileName As String, ByRef materialCostList As List(Of ImportMaterialCostTable_Data), ByRef resultText As String) As Boolean

        ' The list is passed ByRef, so the called module may replace the caller's list rather than
        ' only fill it.
        Return BackOfficeImportDataModule.LoadMaterialCostTableFromCSVFileToList(dbUtil, conn, csvFileName, materialCostList, resultText)

    End Function

    ''' <summary>
    ''' Takes the list by value, and passes the cost group ID and staff ID straight through to the
    ''' module.
    ''' </summary>
    Public Shared Function Import_MateiralCost_AddMaterialCostList(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal conn As MySql.Data.MySqlClient.MySqlConnection, ByVal materialCostGroupID As Integer, ByVal materialCostList As List(Of ImportMaterialCostTable_Data), ByVal updateStaffID As Integer, ByRef resultText As String) As Boolean

        Return BackOfficeImportDataModule.AddMaterialCostTableFromMaterialCostListFromFile(dbUtil, conn, materialCostGroupID, materialCostList, updateStaffID, resultText)

    End Function

    '***************************** End Of Import Material Cost ***********************************************

    '***************************** Begin Of Import Product Cost ***********************************************

    Public Shared Function Import_ProductCost_FromCSVToList(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal conn As MySql.Data.MySqlClient.MySqlConnection, ByVal csvFileName As String, ByRef productCostList As List(Of ImportProductCostTable_Data), ByRef resultText As String) As Boolean

        ' Same flow as the material load, but with product rows.
        Return BackOfficeImportDataModule.LoadProductCostTableFromCSVFileToList(dbUtil, conn, csvFileName, productCostList, resultText)

    End Function

    Public Shared Function Import_ProductCost_AddProductCostList(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal conn As MySql.Data.MySqlClient.MySqlConnection, ByVal productCostGroupID As Integer, ByVal productCostList As List(Of ImportProductCostTable_Data), ByVal updateStaffID As Integer, ByRef resultText As String) As Boolean

        Return BackOfficeImportDataModule.AddProductCostTableFromProductCostListFromFile(dbUtil, conn, productCostGroupID, productCostList, updateStaffID, resultText)

    End Function

    '***************************** End Of Import Product Cost ***********************************************


End Class
