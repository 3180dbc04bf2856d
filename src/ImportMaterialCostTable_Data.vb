''' <summary>
''' Holds one row of an imported material cost: the material, its group, department, unit and cost,
''' plus the source file name, whether the row may be inserted, and its error text. The constructor
''' gives every field an empty or zero default, except UnitRatio, which starts at 1, and
''' CanInsertData, which starts True. The shared factory builds an instance from a full set of
''' values. Lists of this type pass between the material cost load and add methods of
''' clsBackOfficeSetting, and the Serializable attribute lets instances be serialized.
''' </summary>
<Serializable()> Public Class ImportMaterialCostTable_Data
    ''' <summary>
    ''' Column positions in the mapping text array; NUMBER_IN_MAPPINGMATERIALCOSTTEXTARRAY is their
    ''' count, four.
    ''' </summary>
    Public Const POS_MATERIALCODE = 0
    Public Const POS_MATERIALNAME = 1
    Public Const POS_COSTPRICE = 2
    Public Const POS_UNITNAME = 3
    Public Const NUMBER_IN_MAPPINGMATERIALCOSTTEXTARRAY = 4

    ''' <summary>
    ''' Per-row state: a new row starts insertable and with no error text.
    ''' </summary>
    Public FromFileName As String
    Public ErrorText As String
    Public CanInsertData As Boolean

    Public MaterialGroupID As Integer
    Public MaterialGroupCode As String
    Public MaterialGroupName As String
    Public MaterialDeptID As Integer
    Public MaterialDeptCode As String
    Public MaterialDeptName As String
    Public MaterialID As Integer
    Public MaterialCode As String
    Public MaterialName As String
    Public Cost As Decimal
    Public UnitName As String
    Public UnitLargeID As Integer
    Public UnitSmallID As Integer
    Public UnitRatio As Decimal

    Public Sub New()
        MaterialGroupID = 0
        MaterialGroupCode = ""
        MaterialGroupName = ""
        MaterialDeptID = 0
        MaterialDeptCode = ""
        MaterialDeptName = ""
        MaterialID = 0
        MaterialCode = ""
        MaterialName = ""
        Cost = 0
        UnitName = ""
        UnitLargeID = 0
        UnitSmallID = 0
        ' UnitRatio is the only numeric field with a nonzero default.
        UnitRatio = 1
        FromFileName = ""
        ErrorText = ""
        CanInsertData = True
    End Sub
    ''' <summary>
    ''' The parameters take unitSmallID before unitLargeID, the reverse of the field order, so
    ''' arguments must follow this order or the two unit IDs end up swapped.
    ''' </summary>
    Public Shared Function NewMaterialCostTable(ByVal materialGroupID As Integer, ByVal materialGroupCode As String, ByVal materialGroupName As String, ByVal materialDeptID As Integer, ByVal materialDeptCode As String, ByVal materialDeptName As String, ByVal materialID As Integer, ByVal materialCode As String, ByVal materialName As String, ByVal materialCost As Decimal, ByVal unitName As String, ByVal unitSmallID As Integer, ByVal unitLargeID As Integer, ByVal unitRatio As Decimal, ByVal fromFileName As String, ByVal canInsertData As Boolean, ByVal errorText As String) As ImportMaterialCostTable_Data
        Dim materialCostObj As New ImportMaterialCostTable_Data
        materialCostObj.MaterialGroupID = materialGroupID
        materialCostObj.MaterialGroupCode = materialGroupCode
        materialCostObj.MaterialGroupName = materialGroupName
        materialCostObj.MaterialDeptID = materialDeptID
        materialCostObj.MaterialDeptCode = materialDeptCode
        materialCostObj.MaterialDeptName = materialDeptName
        materialCostObj.MaterialID = materialID
        materialCostObj.MaterialCode = materialCode
        materialCostObj.MaterialName = materialName
        materialCostObj.Cost = materialCost
        materialCostObj.UnitName = unitName
        materialCostObj.UnitSmallID = unitSmallID
        materialCostObj.UnitLargeID = unitLargeID
        materialCostObj.UnitRatio = unitRatio
        materialCostObj.FromFileName = fromFileName
        materialCostObj.CanInsertData = canInsertData
        materialCostObj.ErrorText = errorText
        Return materialCostObj
    End Function

End Class
