' Imports material and product cost prices from CSV files into the cost tables in two stages. The
' Load functions read a file through ReadDataFromCSVFileToArrayList, which drops the header line
' and splits each row with ConvertCommaToPipeString. They then match each row against a material
' or product lookup table and return one item per usable row, with CanInsertData and ErrorText
' marking rows that failed validation. The Add functions take such a list and, inside one
' serializable transaction, delete the existing cost rows for the listed IDs, insert the new costs
' in batches and stamp the cost group with server time and staff ID. Product rows may carry a
' month and year, in which case they are routed to a per-month cost group that is found or created
' during the import.
Imports System.IO
Imports System.Text

Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient

''' <summary>
''' The module keeps no fields; everything passes through parameters and ByRef results, and its
''' Friend members are visible only within this assembly.
''' </summary>
Module BackOfficeImportDataModule

#Region "Import Cost"

    ''' <summary>
    ''' Builds one ImportMaterialCostTable_Data per CSV row that has at least
    ''' NUMBER_IN_MAPPINGMATERIALCOSTTEXTARRAY columns; shorter rows are dropped silently. Returns
    ''' False only when the file cannot be read. Problems with a single row are left in that item's
    ''' ErrorText with CanInsertData False, and the function still returns True, so callers must
    ''' check each item.
    ''' </summary>
    Friend Function LoadMaterialCostTableFromCSVFileToList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                              ByVal materialCostFileName As String, ByRef materialCostList As List(Of ImportMaterialCostTable_Data), _
                                                              ByRef resultText As String) As Boolean
        Dim onlyFileName As String = Path.GetFileName(materialCostFileName)

        ' The list is replaced before the file is read, so on a read failure the caller gets an
        ' empty list rather than items left over from an earlier call.
        materialCostList = New List(Of ImportMaterialCostTable_Data)
        ' Keys are the material codes of rows already accepted; later rows with the same code are
        ' flagged as duplicates.
        Dim checkDuplicateCodeInArrayList As New Hashtable
        resultText = ""

        Dim arrayData As New ArrayList

        If ReadDataFromCSVFileToArrayList(materialCostFileName, arrayData, ImportMaterialCostTable_Data.NUMBER_IN_MAPPINGMATERIALCOSTTEXTARRAY, resultText) = False Then
            Return False
        End If

        ' One query fetches every material with its group, department and unit data; each CSV row
        ' is then matched in memory with DataTable.Select instead of a query per line.
        Dim allMaterialAndUnitListTable As DataTable = ListAllMaterialAndUnitNameForImportData(dbUtil, conn)

        Dim dataRow() As DataRow
        Dim materialCostItem As ImportMaterialCostTable_Data

        For Each oneLine() As String In arrayData

            If oneLine.Length >= ImportMaterialCostTable_Data.NUMBER_IN_MAPPINGMATERIALCOSTTEXTARRAY Then
                materialCostItem = New ImportMaterialCostTable_Data

                materialCostItem.MaterialCode = Trim(oneLine(ImportMaterialCostTable_Data.POS_MATERIALCODE))
                materialCostItem.MaterialName = Trim(oneLine(ImportMaterialCostTable_Data.POS_MATERIALNAME))
                materialCostItem.UnitName = Trim(oneLine(ImportMaterialCostTable_Data.POS_UNITNAME))

                ' A row with an empty code skips all lookups and checks but is still added to the
                ' list below, keeping whatever CanInsertData and ErrorText a new item starts with.
                If materialCostItem.MaterialCode <> "" Then
                    ' The code is passed through ReplaceSuitableStringForSQL before it is placed
                    ' between the quotes of the Select filter expression.
                    dataRow = allMaterialAndUnitListTable.Select("MaterialCode = '" & ReplaceSuitableStringForSQL(materialCostItem.MaterialCode) & "'")
                    If dataRow.Length > 0 Then
                        materialCostItem.MaterialID = dataRow(0)("MaterialID")
                        ' The name from the file is replaced by the database name, so only the
                        ' code decides which material is used.
                        materialCostItem.MaterialName = dataRow(0)("MaterialName")

                        materialCostItem.MaterialGroupID = dataRow(0)("MaterialGroupID")
                        materialCostItem.MaterialGroupCode = dataRow(0)("MaterialGroupCode")
                        materialCostItem.MaterialGroupName = dataRow(0)("MaterialGroupName")
                        materialCostItem.MaterialDeptID = dataRow(0)("MaterialDeptID")
                        materialCostItem.MaterialDeptCode = dataRow(0)("MaterialDeptCode")
                        materialCostItem.MaterialDeptName = dataRow(0)("MaterialDeptName")

                        ' The second match also requires the file's unit name to equal the
                        ' material's UnitLargeName; when several unit rows match, the first one is
                        ' used.
                        dataRow = allMaterialAndUnitListTable.Select("MaterialCode = '" & ReplaceSuitableStringForSQL(materialCostItem.MaterialCode) & "' AND UnitLargeName = '" & ReplaceSuitableStringForSQL(materialCostItem.UnitName) & "'")
                        If dataRow.Length > 0 Then
                            materialCostItem.CanInsertData = True
                            materialCostItem.ErrorText = ""
                            materialCostItem.UnitLargeID = dataRow(0)("UnitLargeID")
                            materialCostItem.UnitSmallID = dataRow(0)("UnitSmallID")
                            ' UnitRatio is small units per large unit: with UnitSmallRatio 12 and
                            ' UnitLargeRatio 2 it is 6. A UnitLargeRatio of zero falls back to
                            ' UnitSmallRatio alone, which avoids dividing by zero.
                            If dataRow(0)("UnitLargeRatio") = 0 Then
                                materialCostItem.UnitRatio = dataRow(0)("UnitSmallRatio")
                            Else
                                materialCostItem.UnitRatio = dataRow(0)("UnitSmallRatio") / dataRow(0)("UnitLargeRatio")
                            End If
                        Else
                            materialCostItem.ErrorText = "Unit Name For This Material Not Found In Database."
                            materialCostItem.CanInsertData = False
                        End If
                    Else
                        materialCostItem.ErrorText = "Material Not Found In Database"
                        materialCostItem.CanInsertData = False
                    End If

                    ' Cost is checked only for rows whose material and unit both matched; the text
                    ' passes IsNumeric and is then converted implicitly when it is assigned.
                    If materialCostItem.CanInsertData = True Then
                        If IsNumeric(oneLine(ImportMaterialCostTable_Data.POS_COSTPRICE)) = False Then
                            materialCostItem.ErrorText = "Invalid material cost"
                            materialCostItem.CanInsertData = False
                        Else
                            materialCostItem.Cost = oneLine(ImportMaterialCostTable_Data.POS_COSTPRICE)
                        End If
                    End If

                    ' Only rows that passed every check are registered. The first valid row for a
                    ' code wins, and later rows with that code are rejected, while an earlier
                    ' invalid row does not block a later valid one.
                    If checkDuplicateCodeInArrayList.Contains(materialCostItem.MaterialCode) Then
                        materialCostItem.ErrorText = "This Material Code exist more than 1 in array."
                        materialCostItem.CanInsertData = False
                    Else
                        If materialCostItem.CanInsertData = True Then
                            checkDuplicateCodeInArrayList.Add(materialCostItem.MaterialCode, materialCostItem)
                        End If
                    End If

                End If

                ' Every row with enough columns lands in the list, valid or not, so the caller can
                ' show rejected lines together with their ErrorText.
                materialCostItem.FromFileName = onlyFileName
                materialCostList.Add(materialCostItem)
            End If
        Next

        resultText = ""
        Return True
    End Function

    'from list, make startDate and endDate by month and Year before import
    Friend Function LoadProductCostTableFromCSVFileToList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                             ByVal productCostFileName As String, ByRef productCostList As List(Of ImportProductCostTable_Data), _
                                                             ByRef resultText As String) As Boolean
        Dim onlyFileName As String = Path.GetFileName(productCostFileName)

        productCostList = New List(Of ImportProductCostTable_Data)
        Dim checkDuplicateCodeInArrayList As New Hashtable
        resultText = ""

        Dim arrayData As New ArrayList

        ' Three is the minimum column count for a product row. The month and year columns are
        ' optional and are read only when a line is long enough to hold them.
        If ReadDataFromCSVFileToArrayList(productCostFileName, arrayData, 3, resultText) = False Then
            Return False
        End If


        ' All products are loaded once and matched in memory by ProductCode.
        Dim allProductListTable As DataTable = ListAllProductNameForImportData(dbUtil, conn)

        Dim dataRow() As DataRow
        Dim productCostItem As ImportProductCostTable_Data

        For Each oneLine() As String In arrayData

            If oneLine.Length >= 3 Then
                productCostItem = New ImportProductCostTable_Data

                productCostItem.ProductCode = Trim(oneLine(ImportProductCostTable_Data.POS_PRODUCTCODE))
                productCostItem.ProductName = Trim(oneLine(ImportProductCostTable_Data.POS_PRODUCTNAME))


                If productCostItem.ProductCode <> "" Then
                    dataRow = allProductListTable.Select("ProductCode = '" & ReplaceSuitableStringForSQL(productCostItem.ProductCode) & "'")
                    If dataRow.Length > 0 Then
                        productCostItem.ProductID = dataRow(0)("ProductID")
                        ' As with materials, the database name replaces the name given in the
                        ' file.
                        productCostItem.ProductName = dataRow(0)("ProductName")

                        productCostItem.ProductGroupID = dataRow(0)("ProductGroupID")
                        productCostItem.ProductGroupCode = dataRow(0)("ProductGroupCode")
                        productCostItem.ProductGroupName = dataRow(0)("ProductGroupName")
                        productCostItem.ProductDeptID = dataRow(0)("ProductDeptID")
                        productCostItem.ProductDeptCode = dataRow(0)("ProductDeptCode")
                        productCostItem.ProductDeptName = dataRow(0)("ProductDeptName")
                    Else
                        productCostItem.ErrorText = "Product Not Found In Database"
                        productCostItem.CanInsertData = False
                    End If

                    ' Cost, month and year are read only while CanInsertData is still True; a
                    ' lookup miss above has already cleared it.
                    If productCostItem.CanInsertData = True Then
                        If IsNumeric(oneLine(ImportProductCostTable_Data.POS_COSTPRICE)) = False Then
                            productCostItem.ErrorText = "Invalid product cost"
                            productCostItem.CanInsertData = False
                        Else
                            productCostItem.Cost = oneLine(ImportProductCostTable_Data.POS_COSTPRICE)
                        End If

                        ' Each optional column is checked against the line length before it is
                        ' indexed, so a three-column line cannot read past its end. Non-numeric
                        ' values are ignored rather than rejected.
                        If oneLine.Length > ImportProductCostTable_Data.POS_COSTMONTH Then
                            If IsNumeric(oneLine(ImportProductCostTable_Data.POS_COSTMONTH)) = True Then
                                productCostItem.CostMonth = oneLine(ImportProductCostTable_Data.POS_COSTMONTH)
                            End If
                        End If

                        If oneLine.Length > ImportProductCostTable_Data.POS_COSTYEAR Then
                            If IsNumeric(oneLine(ImportProductCostTable_Data.POS_COSTYEAR)) = True Then
                                productCostItem.CostYear = oneLine(ImportProductCostTable_Data.POS_COSTYEAR)
                            End If
                        End If

                        ' Building the first day of the period makes the Date constructor throw
                        ' for values out of range, such as month 13, and that exception turns into
                        ' a row error.
                        If productCostItem.CostMonth <> 0 And productCostItem.CostYear <> 0 Then
                            Try
                                Dim checkDate As Date = New Date(productCostItem.CostYear, productCostItem.CostMonth, 1)
                            Catch ex As Exception
                                productCostItem.ErrorText = "Invalid Cost Year/ Month"
                                productCostItem.CanInsertData = False
                            End Try
                        End If


                        ' The group ID is only a marker until the Add step: -1 means group
                        ' automatically by CostMonth and CostYear, and -99 means use the group ID
                        ' the caller passes in. A row whose date check failed still gets -1, but
                        ' it has CanInsertData False.
                        If productCostItem.CostMonth <> 0 And productCostItem.CostYear <> 0 Then
                            productCostItem.ImportProductCostGroupID = -1
                        Else
                            productCostItem.ImportProductCostGroupID = -99
                        End If

                    End If

                    ' The duplicate key includes the period, so the same product may appear once
                    ' per month: "P01|3|2024" and "P01|4|2024" are both accepted, while a second
                    ' "P01|3|2024" is rejected.
                    Dim buildCodeString As String = productCostItem.ProductCode & "|" & productCostItem.CostMonth & "|" & productCostItem.CostYear
                    If checkDuplicateCodeInArrayList.Contains(buildCodeString) Then
                        productCostItem.ErrorText = "This Product Code exist more than 1 in array."
                        productCostItem.CanInsertData = False
                    Else
                        If productCostItem.CanInsertData = True Then
                            checkDuplicateCodeInArrayList.Add(buildCodeString, productCostItem)
                        End If
                    End If

                End If

                ' Rows with an empty code or a failed check are still returned, so the caller can
                ' report them.
                productCostItem.FromFileName = onlyFileName
                productCostList.Add(productCostItem)
            End If
        Next

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Returns False with the exception text in resultText when the file cannot be opened or read;
    ''' otherwise arrayData holds one String array per data line.
    ''' </summary>
    Friend Function ReadDataFromCSVFileToArrayList(ByVal filePath As String, ByRef arrayData As ArrayList, ByVal minimumLenColumnInArray As Integer, ByRef resultText As String) As Boolean

        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing

        resultText = ""

        Try
            ' FileShare.Read lets other readers open the file during the import, but the open
            ' fails if another process already holds the file for writing.
            fs = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Encoding.Default is the platform's default encoding, so the file must be saved in
            ' that encoding for non-ASCII names to read correctly.
            sr = New StreamReader(fs, Encoding.Default)
            arrayData = New ArrayList

            ' The first line is treated as a header and discarded. Every later line becomes one
            ' entry; a blank line yields a one-element array, which the loaders drop with their
            ' column-count check.
            Dim firstLoop As Boolean = True
            Dim buildOneLine As String = ""
            Dim dataArray As String()

            ' buildOneLine is reset on each pass, so each entry is exactly one physical line of
            ' the file.
            Do While sr.Peek() <> -1
                buildOneLine = buildOneLine & sr.ReadLine
                If firstLoop = True Then
                    firstLoop = False
                    buildOneLine = ""
                Else
                    ' Commas outside quotes become pipes before the split, so a quoted comma stays
                    ' inside its field.
                    dataArray = Split(ConvertCommaToPipeString(buildOneLine), "|")
                    arrayData.Add(dataArray)
                    buildOneLine = ""
                End If
            Loop

            Return True
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        Finally
            ' Closing the reader and the stream in Finally releases the file on both the success
            ' return and the failure return.
            If sr IsNot Nothing Then sr.Close()
            If fs IsNot Nothing Then fs.Close()
        End Try

    End Function

    ''' <summary>
    ''' Walks the text one character at a time and toggles an in-quotes flag at each double quote,
    ''' dropping the quote itself. Commas outside quotes become "|" and everything else is copied.
    ''' For example, A01,"Rice, 5kg",12.50 becomes A01|Rice, 5kg|12.50. A doubled quote, as in
    ''' "a""b", toggles twice and disappears, giving ab.
    ''' </summary>
    Friend Function ConvertCommaToPipeString(strData As String) As String
        Dim result As String = ""
        Dim isInString As Boolean = False
        Dim i As Integer

        ' Len of an empty string is 0, so the loop does not run and an empty string is returned.
        For i = 0 To Len(strData) - 1
            Select Case strData.Chars(i)
                Case ","
                    If isInString = False Then
                        result = result & "|"
                    Else
                        result = result & strData(i)
                    End If
                Case Chr(34)
                    If isInString = True Then
                        isInString = False
                    Else
                        isInString = True
                    End If
                Case Else
                    result = result & strData(i)
            End Select

        Next


        Return result
    End Function

    ''' <summary>
    ''' Writes a material list into cost group materialCostGroupID inside one serializable
    ''' transaction. It first deletes the group's existing rows for the listed materials, then
    ''' inserts the new rows, then stamps the group. Entries are written without looking at
    ''' CanInsertData, so the list must hold only the rows to import. Any exception rolls everything
    ''' back, logs the step name and returns False.
    ''' </summary>
    Friend Function AddMaterialCostTableFromMaterialCostListFromFile(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal materialCostGroupID As Integer, _
                                                                        ByVal materialCostList As List(Of ImportMaterialCostTable_Data), _
                                                                        ByVal updateStaffID As Integer, _
                                                                        ByRef resultText As String) As Boolean

        ' The timestamp comes from the database server rather than the client clock, and one value
        ' is used for the group stamp.
        Dim updateDateTime As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(dbUtil, conn))

        Dim currentStep As String = ""
        ' Every delete, insert and update below receives myTrans, so a failure at any step undoes
        ' all of them together.
        Dim myTrans As MySqlTransaction = conn.BeginTransaction(IsolationLevel.Serializable)

        Try
            If materialCostList.Count > 0 Then
                currentStep = "Delete Current Material CostTable"

                Dim oneSQLcmd As New StringBuilder
                Dim numCommand As Integer = 0
                Dim readyForInsert As Boolean
                Dim i As Integer
                ' The loop runs one step past the last item: at i = Count it only flushes the
                ' pending batch and then exits. At i = 0 nothing is flushed. After that, a batch
                ' is sent before the current item is appended once more than 2500 IDs are pending,
                ' so a full batch holds 2501 IDs. With 6000 items, the deletes go out as 2501,
                ' 2501 and 998 IDs.
                For i = 0 To materialCostList.Count
                    If i = 0 Then
                        readyForInsert = False
                    ElseIf i = materialCostList.Count Then
                        readyForInsert = True
                    Else
                        If numCommand > 2500 Then
                            readyForInsert = True
                        Else
                            readyForInsert = False
                        End If
                    End If

                    If readyForInsert = True Then
                        Dim sqlCmdString As String = oneSQLcmd.ToString
                        If sqlCmdString <> "" Then
                            ' Mid drops the trailing ", " from the accumulated list, so "5, 9, "
                            ' becomes "5, 9".
                            Call DeleteGroupOfMaterialOrProductCostTable(dbUtil, conn, myTrans, True, materialCostGroupID, Mid(sqlCmdString, 1, Len(sqlCmdString) - 2))
                        End If
                        oneSQLcmd = New StringBuilder
                        numCommand = 0
                    End If

                    If i = materialCostList.Count Then Exit For

                    Dim oneMaterial As ImportMaterialCostTable_Data
                    oneMaterial = materialCostList(i)

                    oneSQLcmd.Append(oneMaterial.MaterialID & ", ")
                    numCommand += 1
                Next

                currentStep = "Add New Material CostTable"
                oneSQLcmd = New StringBuilder
                numCommand = 0
                For i = 0 To materialCostList.Count
                    If i = 0 Then
                        readyForInsert = False
                    ElseIf i = materialCostList.Count Then
                        readyForInsert = True
                    Else
                        ' Inserts use smaller batches, flushed once more than 1000 rows are
                        ' pending, so a full batch holds 1001 rows. Each row's text comes from
                        ' StringForAddMaterialCostTable, and the rows are joined with ", ".
                        If numCommand > 1000 Then
                            readyForInsert = True
                        Else
                            readyForInsert = False
                        End If
                    End If

                    If readyForInsert = True Then
                        Dim sqlCmdString As String = oneSQLcmd.ToString
                        If sqlCmdString <> "" Then
                            Call AddGroupOfMaterialCostTable(dbUtil, conn, myTrans, Mid(sqlCmdString, 1, Len(sqlCmdString) - 2))
                        End If
                        oneSQLcmd = New StringBuilder
                        numCommand = 0
                    End If

                    If i = materialCostList.Count Then Exit For

                    Dim oneMaterial As ImportMaterialCostTable_Data
                    oneMaterial = materialCostList(i)

                    oneSQLcmd.Append(StringForAddMaterialCostTable(oneMaterial.MaterialID, materialCostGroupID, oneMaterial.Cost, oneMaterial.UnitLargeID, oneMaterial.UnitSmallID, oneMaterial.UnitRatio) & ", ")
                    numCommand += 1
                Next

                currentStep = "Update MaterialCostGroup "
                ' Runs once, after all inserts, so the group's update date and staff ID record
                ' this import.
                Call UpdateMaterialOrProductCostGroupUpdateDate(dbUtil, conn, myTrans, True, materialCostGroupID, updateStaffID, updateDateTime)
            End If

            ' An empty list still commits an empty transaction and returns True.
            myTrans.Commit()
        Catch ex As Exception
            myTrans.Rollback()
            resultText = ex.ToString
            currentStep = "AddMaterialCostTable Failed : " & currentStep & " : " & resultText
            ' The error is logged after the rollback, so the log entry is not part of the work
            ' that was undone.
            InsertErrorDetail(dbUtil, conn, currentStep)
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Product counterpart of the material import, with an extra first pass. That pass replaces
    ''' each row's marker group ID (-1 or -99 from the loader) with a real ProductCostGroupID. Rows
    ''' may therefore belong to different groups, and the delete batches are split wherever the
    ''' group changes.
    ''' </summary>
    Friend Function AddProductCostTableFromProductCostListFromFile(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                   ByVal productCostGroupID As Integer, _
                                                                   ByVal productCostList As List(Of ImportProductCostTable_Data), _
                                                                   ByVal updateStaffID As Integer, _
                                                                   ByRef resultText As String) As Boolean

        Dim updateDateTime As String = FormatDateTimeForMySQL(GetServerCurrentDateTime(dbUtil, conn))
        ' The group table is read once, before the transaction, so groups created during this call
        ' are not in it. That is why a new group's ID is copied forward below to later rows of the
        ' same period.
        Dim allCostGroupIDTable As DataTable = GetAllProductCostGroup(dbUtil, conn)

        Dim currentStep As String = ""
        Dim myTrans As MySqlTransaction = conn.BeginTransaction(IsolationLevel.Serializable)

        Try
            If productCostList.Count > 0 Then
                'get and set right importProductCost by month and year
                For i = 0 To productCostList.Count - 1
                    Dim oneProduct As ImportProductCostTable_Data = productCostList(i)

                    ' A -99 row had no usable period and goes into the caller's group.
                    If oneProduct.ImportProductCostGroupID = -99 Then
                        oneProduct.ImportProductCostGroupID = productCostGroupID
                        Continue For
                    End If

                    If oneProduct.ImportProductCostGroupID = -1 Then 'auto group by , month and year
                        ' An existing group is matched by its StartMonth and StartYear.
                        Dim dataRow() As DataRow = allCostGroupIDTable.Select("StartMonth = " & oneProduct.CostMonth & " AND StartYear = " & oneProduct.CostYear)
                        Dim newImportCostGroupID As Integer
                        If dataRow.Length = 0 Then
                            ' A new group runs from the first day of the month to the first day of
                            ' the next month: month 12 of 2024 gives a group from 1 December 2024
                            ' to 1 January 2025, named "Cost For 12/2024".
                            ' AddAllShopInProductCostShopLink then links every shop to it.
                            Dim tempDate As Date = New Date(oneProduct.CostYear, oneProduct.CostMonth, 1)
                            Dim newStartDate As String = FormatDateForMySql(tempDate)
                            tempDate = tempDate.AddMonths(1)
                            Dim newEndDate As String = FormatDateForMySql(tempDate)
                            Dim newCostGroupName As String = "Cost For " & oneProduct.CostMonth & "/" & oneProduct.CostYear

                            newImportCostGroupID = AddNewProductCostGroup(dbUtil, conn, myTrans, newCostGroupName, newStartDate, newEndDate, updateStaffID, updateDateTime)
                            AddAllShopInProductCostShopLink(dbUtil, conn, myTrans, newImportCostGroupID)

                        Else
                            newImportCostGroupID = dataRow(0)("ProductCostGroupID")
                        End If

                        oneProduct.ImportProductCostGroupID = newImportCostGroupID

                        ' Later rows with the same month and year take the same ID, so they no
                        ' longer carry -1 and the group is created only once per period.
                        For j = i + 1 To productCostList.Count - 1
                            Dim secondProduct As ImportProductCostTable_Data = productCostList(j)
                            If secondProduct.CostMonth = oneProduct.CostMonth And secondProduct.CostYear = oneProduct.CostYear Then
                                secondProduct.ImportProductCostGroupID = newImportCostGroupID
                            End If
                        Next

                    End If
                Next

                currentStep = "Delete Current Product CostTable"
                Dim oneSQLcmd As New StringBuilder
                Dim numCommand As Integer = 0
                Dim readyForInsert As Boolean
                ' Holds the group of the IDs currently pending.
                ' DeleteGroupOfMaterialOrProductCostTable takes one group per call, so a batch is
                ' flushed whenever the next row's group differs from it.
                Dim tempProductCostGroupID As Integer = -1

                For i = 0 To productCostList.Count
                    If i = 0 Then
                        readyForInsert = False
                    ElseIf i = productCostList.Count Then
                        readyForInsert = True
                    Else
                        If numCommand > 2500 Then 'delete can be more than add
                            readyForInsert = True
                        ElseIf tempProductCostGroupID <> productCostList(i).ImportProductCostGroupID Then
                            readyForInsert = True
                        Else
                            readyForInsert = False
                        End If
                    End If

                    If readyForInsert = True Then
                        Dim sqlCmdString As String = oneSQLcmd.ToString
                        If sqlCmdString <> "" Then
                            Call DeleteGroupOfMaterialOrProductCostTable(dbUtil, conn, myTrans, False, tempProductCostGroupID, Mid(sqlCmdString, 1, Len(sqlCmdString) - 2))
                        End If
                        oneSQLcmd = New StringBuilder
                        numCommand = 0
                    End If

                    If i = productCostList.Count Then Exit For
                    Dim oneProduct As ImportProductCostTable_Data
                    oneProduct = productCostList(i)
                    tempProductCostGroupID = oneProduct.ImportProductCostGroupID

                    oneSQLcmd.Append(oneProduct.ProductID & ", ")
                    numCommand += 1
                Next

                currentStep = "Add New Product CostTable"

                oneSQLcmd = New StringBuilder
                numCommand = 0
                tempProductCostGroupID = -1
                ' Insert batches are split only by size, flushed once more than 1000 rows are
                ' pending, because each row's text carries its own group ID.
                For i = 0 To productCostList.Count
                    If i = 0 Then
                        readyForInsert = False
                    ElseIf i = productCostList.Count Then
                        readyForInsert = True
                    Else
                        If numCommand > 1000 Then
                            readyForInsert = True
                        Else
                            readyForInsert = False
                        End If
                    End If

                    If readyForInsert = True Then
                        Dim sqlCmdString As String = oneSQLcmd.ToString
                        If sqlCmdString <> "" Then
                            Call AddGroupOfProductCostTable(dbUtil, conn, myTrans, Mid(sqlCmdString, 1, Len(sqlCmdString) - 2))
                        End If
                        oneSQLcmd = New StringBuilder
                        numCommand = 0
                    End If

                    If i = productCostList.Count Then Exit For
                    Dim oneProduct As ImportProductCostTable_Data
                    oneProduct = productCostList(i)

                    oneSQLcmd.Append(StringForAddProductCostTable(oneProduct.ProductID, oneProduct.ImportProductCostGroupID, oneProduct.Cost) & ", ")
                    numCommand += 1

                    ' The group stamp runs whenever the group differs from the previous row's
                    ' group, so a group that appears in separate runs of the list is stamped more
                    ' than once.
                    If tempProductCostGroupID <> oneProduct.ImportProductCostGroupID Then
                        tempProductCostGroupID = oneProduct.ImportProductCostGroupID
                        currentStep = "Update ProductCostGroup "
                        Call UpdateMaterialOrProductCostGroupUpdateDate(dbUtil, conn, myTrans, False, tempProductCostGroupID, updateStaffID, updateDateTime)
                    End If
                Next
            End If

            ' As with materials, an empty list commits nothing and returns True.
            myTrans.Commit()
        Catch ex As Exception
            myTrans.Rollback()
            resultText = ex.ToString
            currentStep = "AddProductCostTable Failed : " & currentStep & " : " & resultText
            InsertErrorDetail(dbUtil, conn, currentStep)
            Return False
        End Try

        resultText = ""
        Return True
    End Function
#End Region

End Module
