Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The Sale By QR Payment page, served by the README's start command, driven over HTTP.
''' </summary>
Public Class SaleQRPaymentTests
    ''' <summary>
    ''' The test rows are dated in the current year, so the year is posted as text in the
    ''' selections.
    ''' </summary>
    Private ReadOnly y As String = Date.Today.Year.ToString()

    ''' <summary>
    ''' The receipt numbers of the report's rows, in order.
    ''' </summary>
    Private Shared Function Receipts(ByVal report As String) As String
        ' Receipt cells are the only cells of the form letter, hyphen, digits, so this picks them
        ' in table order, as in A-001,A-002.
        Return String.Join(",", Regex.Matches(report, "<td>([A-Z]-\d+)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    Private Shared Function Total(ByVal report As String) As String
        ' Returns the cell after the English Total label, or an empty string when no such row
        ' exists.
        Return Regex.Match(report, "<td colspan=""4"">Total</td><td align=""right"">([^<]*)</td>").Groups(1).Value
    End Function

    <Fact>
    Public Sub Opens_WithOneShopCombo_WhenShopsAreNotShownByMasterShop()
        ' Setting 0 shows the shops as a single drop-down.
        Dim page As New PageClient(0)
        Dim fields As Dictionary(Of String, String) = page.Form()
        Assert.Contains("<span id=""lblHeader"">Sale By QR Payment</span>", page.Html)
        ' The daily combos start on today's day, month and year, as the SetDisplay combo helpers
        ' select them.
        Assert.Equal(Date.Today.Day & "/" & Date.Today.Month & "/" & y, fields("cboDailyDay") & "/" & fields("cboDailyMonth") & "/" & fields("cboDailyYear"))
        Assert.Matches("<select name=""cboShopInfo""[^>]*>\s*<option selected=""selected"" value=""0"">----- All Shops -----</option>\s*" & _
                       "<option value=""11"">Shop A</option>\s*<option value=""12"">Shop B</option>\s*<option value=""21"">Shop C</option>\s*</select>", page.Html)
        Assert.DoesNotContain("id=""chklShopInfo""", page.Html)
        ' Both QR types start ticked; type 6 has a NULL name, so its label is empty, and Cash, not
        ' being a QR type, isn't listed.
        Assert.Equal("5:PromptPay,6:", page.Boxes("chklQRPaymentType", True))

        ' A staff role with no shops gets the all-shops item alone, and selected.
        page = New PageClient(0, "", "DELETE FROM StaffRoleAccess;")
        Assert.Matches("<select name=""cboShopInfo""[^>]*>\s*<option selected=""selected"" value=""0"">----- All Shops -----</option>\s*</select>", page.Html)
    End Sub

    <Fact>
    Public Sub Opens_WithMasterShopCheckboxes_AndTickingOneListsOnlyItsShops()
        Dim page As New PageClient(1)
        ' Setting 1 lists the master shops, and every shop is listed before any master is picked.
        Assert.Equal("1:North,2:South", page.Boxes("chklMasterShop", False))
        Assert.Equal("11:Shop A,12:Shop B,21:Shop C", page.Boxes("chklShopInfo", False))
        Assert.Equal("5:PromptPay,6:", page.Boxes("chklQRPaymentType", True))
        Assert.DoesNotContain("id=""cboShopInfo""", page.Html)

        Dim fields As Dictionary(Of String, String) = page.Form()
        ' Ticking South (value 2, index 1) and naming it as __EVENTTARGET posts as a click on that
        ' box does; only Shop C sits under master 2.
        fields("chklMasterShop$1") = "2"
        fields("__EVENTTARGET") = "chklMasterShop$1"
        page.Post(fields)
        Assert.Equal("21:Shop C", page.Boxes("chklShopInfo", False))
    End Sub

    <Fact>
    Public Sub DailyView_OfOneShop_ListsItsQRPaymentsOfThatDay()
        Dim page As New PageClient(0)
        ' Shop 11 on 5 March has A-001 at 10:00 (100.50) and A-002 at 23:59:59 (QR 20, its Cash 5
        ' left out), 120.50 in all; A-003 at 6 March 00:00 falls outside.
        page.View("optDaily", "cboShopInfo=11", "cboDailyDay=5", "cboDailyMonth=3", "cboDailyYear=" & y)
        Assert.Equal("Sale By QR Payment : Shop A(05 March " & y & ") ", page.Div("HeaderResult"))
        Assert.Equal("A-001,A-002", Receipts(page.Div("ResultData")))
        Assert.Equal("120.50", Total(page.Div("ResultData")))
        Assert.Matches("^Report Created: \d{2} \w+ \d{4} \d{2}:\d{2}:\d{2}$", page.Div("CreateReportDate"))
    End Sub

    <Fact>
    Public Sub Periods_CoverTheWholeMonthYearAndRange_AndTheAddressOverridesThem()
        Dim page As New PageClient(0)
        page.View("optMonthly", "cboMonthlyMonth=3", "cboMonthlyYear=" & y)
        Assert.Equal("Sale By QR Payment(March " & y & ")", page.Div("HeaderResult"))
        ' A-004, five days before 5 March, lies in February and is left out.
        Assert.Equal("A-001,A-002,A-003,B-001", Receipts(page.Div("ResultData")))

        page.View("optYearLy", "cboYearlyYear=" & y)
        ' The year starts at 1 January 00:00, so A-005 is in and A-006, an hour earlier, is out; 1
        ' + 3 + 100.50 + 20 + 7 + 50 = 181.50.
        Assert.Equal("A-005,A-004,A-001,A-002,A-003,B-001", Receipts(page.Div("ResultData")))
        Assert.Equal("181.50", Total(page.Div("ResultData")))

        page.View("optDateRange", "cboRangeStartDay=1", "cboRangeStartMonth=2", "cboRangeStartYear=" & y, "cboRangeEndDay=5", "cboRangeEndMonth=3", "cboRangeEndYear=" & y)
        Assert.Equal("Sale By QR Payment(01 February " & y & "-05 March " & y & ")", page.Div("HeaderResult"))
        ' The range takes the whole end day, 5 March, but stops before A-003 at 6 March 00:00.
        Assert.Equal("A-004,A-001,A-002,B-001", Receipts(page.Div("ResultData")))

        ' The address dates replace the chosen year, and the rows stop before 6 March 00:00, so
        ' A-003 is left out again.
        page = New PageClient(0, "?fromDate=" & y & "-03-05&toDate=" & y & "-03-06")
        page.View("optYearLy", "cboYearlyYear=" & y)
        Assert.Equal("Sale By QR Payment(05 March " & y & "-06 March " & y & ")", page.Div("HeaderResult"))
        Assert.Equal("A-001,A-002,B-001", Receipts(page.Div("ResultData")))
    End Sub

    <Fact>
    Public Sub View_LeavesOutAnUntickedQRPaymentType()
        Dim page As New PageClient(0)
        ' An empty value drops chklQRPaymentType$1 (type 6), leaving PromptPay alone: A-001 100.50
        ' + B-001 50 = 150.50.
        page.View("optDaily", "cboDailyDay=5", "cboDailyMonth=3", "cboDailyYear=" & y, "chklQRPaymentType$1=")
        Assert.Equal("A-001,B-001", Receipts(page.Div("ResultData")))
        Assert.Equal("150.50", Total(page.Div("ResultData")))
    End Sub

    <Fact>
    Public Sub View_Of31February_SaysInvalidDateAndBuildsNoReport()
        Dim page As New PageClient(0)
        ' 31 February doesn't exist, so the page shows the error and no result.
        page.View("optDaily", "cboDailyDay=31", "cboDailyMonth=2", "cboDailyYear=" & y)
        Assert.Equal("Invalid Select Date", page.Div("errorMsg"))
        Assert.Equal("", page.Div("ResultData"))
    End Sub

    <Fact>
    Public Sub Export_SendsTheLastReportAsAnExcelFile()
        Dim page As New PageClient(0)
        page.View("optDaily", "cboDailyDay=5", "cboDailyMonth=3", "cboDailyYear=" & y)
        Dim fields As Dictionary(Of String, String) = page.Form()
        ' Naming cmdExportData as the event target sends the 5 March report of the View above as
        ' an attachment, A-002 included since type 6 stays ticked.
        fields("__EVENTTARGET") = "cmdExportData"
        page.Post(fields)
        Assert.Equal("application/vnd.ms-excel", page.Response.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment", page.Response.Content.Headers.ContentDisposition.DispositionType)
        Assert.Matches("^SaleByQRPayment\d{8}_\d{6}\.xls$", page.Response.Content.Headers.ContentDisposition.FileName)
        Assert.Contains("Sale By QR Payment(05 March " & y & ")", page.Html)
        Assert.Equal("A-001,A-002,B-001", Receipts(page.Html))
    End Sub
End Class
