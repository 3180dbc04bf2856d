' Fills ASP.NET drop-down lists for picking a year, month and day, and reads a few display and
' export settings from the application configuration. Each combo method clears its list and adds a
' placeholder item with value -1, whose text comes from a fixed row of the language table. It then
' adds the real choices and preselects the entry that matches today's date. Month and year text is
' formatted with the given culture, which falls back to en-US when the culture string is empty.
' The setting readers return a built-in default when their key is empty or absent.
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Configuration

Public Class BackOfficeSettingWebUtil

    Public Shared Sub SetDisplayYearCombo(ByVal cboYear As DropDownList, ByVal dtLangData As DataTable, ByVal langID As Integer, ByVal cultureString As String)
        If (cultureString = "") Then
            cultureString = "en-US"
        End If
        Dim displayCulture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(cultureString)
        Dim invariantCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        ' CInt of a missing key yields 0, so an absent DisplayStartYear or DisplayEndYear behaves
        ' like one set to 0.
        Dim startYear As Integer = CInt(System.Configuration.ConfigurationManager.AppSettings("DisplayStartYear"))
        Dim endYear As Integer = CInt(System.Configuration.ConfigurationManager.AppSettings("DisplayEndYear"))
        ' A positive DisplayStartYear counts back from the current year, zero means fifteen years
        ' back, and a negative value starts at the current year. With DisplayStartYear 5 and
        ' DisplayEndYear 2, the list holds the eight years from five before to two after the
        ' current year.
        If startYear = 0 Then
            ' The year is read through the invariant culture so it is a Gregorian number whatever
            ' the thread culture is.
            startYear = CInt(DateTime.Now().ToString("yyyy", invariantCulture)) - 15
        ElseIf startYear > 0 Then
            startYear = CInt(DateTime.Now().ToString("yyyy", invariantCulture)) - startYear
        Else
            startYear = CInt(DateTime.Now().ToString("yyyy", invariantCulture))
        End If

        If endYear = 0 Then
            endYear = CInt(DateTime.Now().ToString("yyyy", invariantCulture))
        Else
            endYear = CInt(DateTime.Now().ToString("yyyy", invariantCulture)) + endYear
        End If

        cboYear.Items.Clear()


        ' The label column is picked by language, so langID 2 reads column "lang2". A non-empty
        ' table must have at least seven rows, since the year label sits at row index 6.
        Dim labelField As String = "lang" & langID
        Dim labelData As String
        If dtLangData.Rows.Count <> 0 Then
            labelData = "-" & dtLangData.Rows(6)(labelField) & "-"
        Else
            labelData = "-Year-"
        End If

        Dim lstItem As ListItem
        lstItem = New ListItem
        lstItem.Value = -1
        lstItem.Text = labelData
        cboYear.Items.Add(lstItem)

        ' Stays 0 when the current year is outside the range, which leaves the placeholder
        ' selected.
        Dim yearIdx As Integer = 0

        Dim yearValue As Integer
        Dim yearDate As DateTime
        For yearValue = startYear To endYear
            lstItem = New ListItem
            yearDate = New DateTime(yearValue, 1, 1)
            lstItem.Value = yearValue
            ' The text follows the display culture's calendar, so a culture whose default calendar
            ' is not Gregorian can show a different year number than the Value.
            lstItem.Text = yearDate.ToString("yyyy", displayCulture)

            cboYear.Items.Add(lstItem)
            If yearValue = Now().Year Then
                ' The index is taken right after adding, so it counts the placeholder at index 0.
                yearIdx = cboYear.Items.Count - 1
            End If
        Next

        cboYear.SelectedIndex = yearIdx

    End Sub

    Public Shared Sub SetDisplayMonthCombo(ByVal cboMonth As DropDownList, ByVal dtLangData As DataTable, ByVal langID As Integer, ByVal cultureString As String)
        If (cultureString = "") Then
            cultureString = "en-US"
        End If
        Dim displayCulture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(cultureString)

        cboMonth.Items.Clear()
        Dim labelField As String = "lang" & langID
        Dim labelData As String
        If dtLangData.Rows.Count <> 0 Then
            labelData = "-" & dtLangData.Rows(5)(labelField) & "-"
        Else
            labelData = "-Month-"
        End If

        Dim lstItem As ListItem
        lstItem = New ListItem
        lstItem.Value = -1
        lstItem.Text = labelData
        cboMonth.Items.Add(lstItem)

        Dim monthIdx As Integer = 0
        Dim monthValue As Integer
        Dim monthDate As DateTime
        For monthValue = 1 To 12
            lstItem = New ListItem
            ' The year 2000 is arbitrary; only the month matters for the full month name.
            monthDate = New DateTime(2000, monthValue, 1)
            lstItem.Value = monthValue
            lstItem.Text = monthDate.ToString("MMMM", displayCulture)
            cboMonth.Items.Add(lstItem)
            If monthValue = Now().Month Then
                monthIdx = cboMonth.Items.Count - 1
            End If
        Next
        cboMonth.SelectedIndex = monthIdx

    End Sub

    Public Shared Sub SetDisplayDayCombo(ByVal cboDay As DropDownList, ByVal dtLangData As DataTable, ByVal langID As Integer, ByVal cultureString As String)
        cboDay.Items.Clear()
        Dim labelField As String = "lang" & langID
        Dim labelData As String
        ' Row index 4 holds the day label, as row 5 does for month and row 6 for year.
        If dtLangData.Rows.Count <> 0 Then
            labelData = "-" & dtLangData.Rows(4)(labelField) & "-"
        Else
            labelData = "-Day-"
        End If

        Dim lstItem As ListItem
        lstItem = New ListItem
        lstItem.Value = -1
        lstItem.Text = labelData
        cboDay.Items.Add(lstItem)

        Dim dayIdx As Integer = 0
        Dim dayValue As Integer
        ' All 31 days are listed for every month; nothing here checks the day against a chosen
        ' month or year.
        For dayValue = 1 To 31
            lstItem = New ListItem
            lstItem.Value = dayValue
            lstItem.Text = dayValue
            cboDay.Items.Add(lstItem)
            If dayValue = Now().Day Then
                dayIdx = cboDay.Items.Count - 1
            End If
        Next
        cboDay.SelectedIndex = dayIdx

    End Sub

    Public Shared Function GetExportCharSetWhenExportToExcel() As String
        Dim exportCharSet As String = System.Configuration.ConfigurationManager.AppSettings("ExportCharSet")
        ' VB treats Nothing as equal to "", so a missing key also yields UTF-8.
        If exportCharSet = "" Then
            exportCharSet = "UTF-8"
        End If
        Return exportCharSet
    End Function

    Public Shared Function AdminBGColor() As String
        Dim adminColor As String = System.Configuration.ConfigurationManager.AppSettings("AdminBGColor")
        ' The default keeps its leading space and is returned as is, like any configured value.
        If adminColor = "" Then
            adminColor = " #507093"
        End If
        Return adminColor
    End Function
    Public Shared Function GrayBGColor() As String
        Dim grayColor As String = System.Configuration.ConfigurationManager.AppSettings("GrayBGColor")
        If grayColor = "" Then
            grayColor = " #ebebeb"
        End If
        Return grayColor
    End Function
End Class
