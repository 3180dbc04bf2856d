Imports System.Web.UI.WebControls

Public Class WebUtilTests
    ''' <summary>
    ''' Builds a seven-row, two-column table whose cells are labelled "L"&amp;i and "X"&amp;i, so
    ''' each placeholder text shows which row and which column it came from.
    ''' </summary>
    Private Shared Function LanguageTable() As DataTable
        Dim table As New DataTable
        table.Columns.Add("lang1")
        table.Columns.Add("lang2")
        For i As Integer = 0 To 6
            table.Rows.Add("L" & i, "X" & i)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Joins all item texts with commas so that one assertion checks both the content and the order
    ''' of the list.
    ''' </summary>
    Private Shared Function Texts(ByVal combo As DropDownList) As String
        Return String.Join(",", combo.Items.Cast(Of ListItem).Select(Function(item) item.Text))
    End Function

    <Fact>
    Public Sub YearComboRunsAroundTheCurrentYearAndSelectsIt()
        Dim combo As New DropDownList
        Dim year As Integer = Now.Year

        ' The third argument picks the column: 1 reads lang1 ("L…"), and 2 reads lang2 ("X…"), as
        ' in the month test.
        BackOfficeSettingWebUtil.SetDisplayYearCombo(combo, LanguageTable(), 1, "")

        ' The expected list is the row-6 placeholder, followed by four years that run from two
        ' before the current year to one after it.
        Assert.Equal(String.Join(",", {"-L6-", year - 2, year - 1, year, year + 1}), Texts(combo))
        Assert.Equal("-1", combo.Items(0).Value)
        Assert.Equal(year.ToString(), combo.SelectedValue)
    End Sub

    <Fact>
    Public Sub MonthComboFollowsTheCultureAndSelectsThisMonth()
        Dim combo As New DropDownList

        BackOfficeSettingWebUtil.SetDisplayMonthCombo(combo, LanguageTable(), 2, "fr-FR")
        Assert.Equal("-X5-", combo.Items(0).Text)
        Assert.Equal("janvier", combo.Items(1).Text)
        Assert.Equal(Now.Month.ToString(), combo.SelectedValue)

        ' The same combo is reused, so matching the full list also shows that earlier items are
        ' replaced. With an empty table and no culture, English defaults are expected.
        BackOfficeSettingWebUtil.SetDisplayMonthCombo(combo, New DataTable, 1, Nothing)
        Assert.Equal("-Month-,January,February,March,April,May,June,July,August,September,October,November,December", Texts(combo))
    End Sub

    <Fact>
    Public Sub DayComboListsOneToThirtyOneAndSelectsToday()
        Dim combo As New DropDownList

        BackOfficeSettingWebUtil.SetDisplayDayCombo(combo, LanguageTable(), 1, "")
        ' The day placeholder comes from row 4, followed by 1 through 31 whatever the month.
        Assert.Equal("-L4-," & String.Join(",", Enumerable.Range(1, 31)), Texts(combo))
        Assert.Equal(Now.Day.ToString(), combo.SelectedValue)

        BackOfficeSettingWebUtil.SetDisplayDayCombo(combo, New DataTable, 1, "")
        Assert.Equal("-Day-", combo.Items(0).Text)
    End Sub

    <Fact>
    Public Sub PageSettingsComeFromAppSettingsWithFallbacks()
        Assert.Equal("UTF-8", BackOfficeSettingWebUtil.GetExportCharSetWhenExportToExcel())
        ' The leading space in the expected colour is part of the asserted value.
        Assert.Equal(" #507093", BackOfficeSettingWebUtil.AdminBGColor())
        Assert.Equal("#cccccc", BackOfficeSettingWebUtil.GrayBGColor())
    End Sub
End Class
