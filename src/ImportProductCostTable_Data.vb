''' <summary>
''' Holds one row of an imported product cost: the product with its group and department, the cost
''' with its month and year, the import group ID, and the source file, insert flag and error text.
''' The constructor sets numbers to 0, strings to empty and CanInsertData to True. The shared
''' factory copies a set of values onto a new instance. Lists of this type travel between the
''' product cost load and add methods of clsBackOfficeSetting, and the Serializable attribute allows
''' serialization.
''' </summary>
<Serializable()> Public Class ImportProductCostTable_Data
    ''' <summary>
    ''' Positions 0 to 4 in the mapping text array, with month and year following the cost.
    ''' NUMBER_IN_MAPPINGPRODUCTCOSTTEXTARRAY equals their count, five.
    ''' </summary>
    Public Const POS_PRODUCTCODE = 0
    Public Const POS_PRODUCTNAME = 1
    Public Const POS_COSTPRICE = 2
    Public Const POS_COSTMONTH = 3
    Public Const POS_COSTYEAR = 4
    Public Const NUMBER_IN_MAPPINGPRODUCTCOSTTEXTARRAY = 5

    ''' <summary>
    ''' A row stays insertable, with no error text, until these fields are changed.
    ''' </summary>
    Public FromFileName As String
    Public ErrorText As String
    Public CanInsertData As Boolean

    Public ProductGroupID As Integer
    Public ProductGroupCode As String
    Public ProductGroupName As String
    Public ProductDeptID As Integer
    Public ProductDeptCode As String
    Public ProductDeptName As String
    Public ProductID As Integer
    Public ProductCode As String
    Public ProductName As String
    Public Cost As Decimal
    ''' <summary>
    ''' CostMonth, CostYear and ImportProductCostGroupID all start at 0 in the constructor.
    ''' </summary>
    Public CostMonth As Integer
    Public CostYear As Integer
    Public ImportProductCostGroupID As Integer

    Public Sub New()
        ProductGroupID = 0
        ProductGroupCode = ""
        ProductGroupName = ""
        ProductDeptID = 0
        ProductDeptCode = ""
        ProductDeptName = ""
        ProductID = 0
        ProductCode = ""
        ProductName = ""
        Cost = 0
        CostMonth = 0
        CostYear = 0
        ImportProductCostGroupID = 0

        FromFileName = ""
        ErrorText = ""
        CanInsertData = True
    End Sub
    ''' <summary>
    ''' The factory takes no month, year or import group ID, so those three fields keep the
    ''' constructor's 0 unless they are assigned afterward.
    ''' </summary>
    Public Shared Function NewProductCostTable(ByVal ProductGroupID As Integer, ByVal ProductGroupCode As String, ByVal ProductGroupName As String, ByVal ProductDeptID As Integer, ByVal ProductDeptCode As String, ByVal ProductDeptName As String, ByVal ProductID As Integer, ByVal ProductCode As String, ByVal ProductName As String, ByVal ProductCost As Decimal, ByVal fromFileName As String, ByVal canInsertData As Boolean, ByVal errorText As String) As ImportProductCostTable_Data
        Dim ProductCostObj As New ImportProductCostTable_Data
        ProductCostObj.ProductGroupID = ProductGroupID
        ProductCostObj.ProductGroupCode = ProductGroupCode
        ProductCostObj.ProductGroupName = ProductGroupName
        ProductCostObj.ProductDeptID = ProductDeptID
        ProductCostObj.ProductDeptCode = ProductDeptCode
        ProductCostObj.ProductDeptName = ProductDeptName
        ProductCostObj.ProductID = ProductID
        ProductCostObj.ProductCode = ProductCode
        ProductCostObj.ProductName = ProductName
        ProductCostObj.Cost = ProductCost
        ProductCostObj.FromFileName = fromFileName
        ProductCostObj.CanInsertData = canInsertData
        ProductCostObj.ErrorText = errorText
        Return ProductCostObj
    End Function

End Class
