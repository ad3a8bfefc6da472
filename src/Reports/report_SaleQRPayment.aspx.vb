' An ASP.NET report page that lets an authorised user pick shops, QR payment types and a day,
' month, year or date range, and then shows a "Sale By QR Payment" report built as HTML by
' BackOfficeReport.SaleByQRPaymentReport. Page_Load opens one MySQL connection per request, loads
' the language tables on every request, and fills the pickers only on the first load. On later
' postbacks the controls keep their items and selections from view state. cmdDisplayReport_Click
' turns the selections into comma-separated ID lists and a start and end date, renders the report,
' and stores the combined HTML in Session("ReportResult"). cmdExportData_Click sends that stored
' HTML as an .xls download, so exporting shows whatever the last View produced in the session.
Imports POSDBSQLFront.POSUtilSQL
Imports POSBackOfficeReport
Imports POSMySQL.POSControl

Imports System.Globalization
Imports BackOfficeClass.Configuration
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls

''' <summary>
''' Every handler here shares the page fields below, which Page_Load sets on each request, so any
''' handler depends on Page_Load having finished without an exception.
''' </summary>
Public Class Reports_report_SaleQRPayment
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Controls declared in the page markup and bound by their IDs; WithEvents is what lets the
    ''' Handles clauses further down attach to them.
    ''' </summary>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents lblHeader As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chklQRPaymentType As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents pnlQRPaymentType As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Td1 As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tdQRPaymentType As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents chklMasterShop As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents pnlMasterShop As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Td2 As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents ShowMasterShop As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tdMasterShop As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents chkSelectAllShop As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chklShopInfo As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents pnlShop As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents ShowShopInfoList As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents cboShopInfo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ShowShopInfoCombo As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tdShopInfo As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents optDaily As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboDailyDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDailyMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDailyYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents optMonthly As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboMonthlyMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMonthlyYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents optYearLy As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboYearlyYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents optDateRange As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cboRangeStartDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeStartMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeStartYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboRangeEndYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDisplayBy As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmdDisplayReport As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Td3 As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tbCondition As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents cmdExportData As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents dvPrint As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents HeaderResult As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents CreateReportDate As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ResultData As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Td4 As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents showPage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents errorMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' objCnn is replaced in Page_Load by the connection from objDB and is closed in Page_Unload,
    ''' so each request uses its own connection.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim objCnn As New MySqlConnection

    ''' <summary>
    ''' invc (invariant culture) is used for the export file name, and displayInvc (built from the
    ''' session language) is used for every date shown to the user.
    ''' </summary>
    Dim invc, displayInvc As CultureInfo
    Dim strCultureString As String

    Dim langID As Integer
    Dim getProp As New CPreferences
    Dim getInfo As New CCategory
    Dim Util As New POSMySQL.POSControl.UtilityFunction

    ''' <summary>
    ''' dtLangDefault is a shared language table read in Page_Load, and dtLangData holds the texts
    ''' of this page; both are read by the row or key number each caller passes.
    ''' </summary>
    Dim dtLangDefault As DataTable
    Dim dtLangData As DataTable

    ''' <summary>
    ''' The column of the session language that page texts are read from, set by SetLangaugeDataTable.
    ''' </summary>
    Dim strLangColumnName As String = "Lang2"
    Dim FormatObject As New POSMySQL.POSControl.FormatClass

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Access needs an authenticated user plus the Report_SaleQRPayment session flag, unless
        ' the ForTestData app setting is "1", which opens the page without either check.
        If (User.Identity.IsAuthenticated And Session("Report_SaleQRPayment")) Or System.Configuration.ConfigurationManager.AppSettings("ForTestData") = "1" Then

            Try
                If CDbl(System.Configuration.ConfigurationManager.AppSettings("ForTestData")) = 1 Then
                    Session("StaffRole") = 1
                End If
                ' Language 1 is the default when the session has no language yet;
                ' SetLangaugeDataTable repeats this check so it can also run on its own.
                If Session("LangID") Is Nothing Then
                    Session("LangID") = 1
                End If

                ' Page_Unload closes this connection, and every database call below reuses it.
                objCnn = objDB.EstablishConnection()

                langID = CInt(Session("LangID"))
                strCultureString = POSDBSQLFront.POSUtilSQL.GetCultureStringFromLanguage(objDB, objCnn, langID)

                displayInvc = New CultureInfo(strCultureString)
                invc = CultureInfo.InvariantCulture
                dtLangDefault = getProp.GetLangData(999, 2, -1, Request)
                ' This runs on postbacks too, because the click handlers read dtLangData and
                ' strLangColumnName when building titles and texts.
                SetLangaugeDataTable()

                ' Lists and combos are filled only on the first load; on postbacks, rebuilding
                ' them would wipe the user's selections that view state restores.
                If Not Me.Page.IsPostBack Then
                    SetTextInLabel()
                    InitialDateCombo()
                    ' Shops must be loaded before the button state is decided, and
                    ' InitialQRPaymentType also fills cboDisplayBy, which cmdDisplayReport_Click
                    ' reads.
                    InitialLoadMasterShopIntoCombo()
                    InitialQRPaymentType()
                    HeaderResult.InnerHtml = ""
                    CreateReportDate.InnerHtml = ""
                    ResultData.InnerHtml = ""
                    dvPrint.Visible = False
                    optDaily.Checked = True


                    ' With no QR payment types in the database there is nothing to report on, so
                    ' View stays disabled.
                    If Me.chklQRPaymentType.Items.Count = 0 Then
                        cmdDisplayReport.Enabled = False
                    Else
                        cmdDisplayReport.Enabled = True
                    End If

                End If
            Catch ex As Exception
                ' Any failure during set-up is written as the full exception text into errorMsg,
                ' and the page is left partly filled.
                errorMsg.InnerHtml = ex.ToString
            End Try

        Else
            ' Unauthorised requests get the whole report area hidden and only the denial message
            ' shown.
            showPage.Visible = False
            errorMsg.InnerHtml = "Access Denied"
        End If

    End Sub


    Protected Sub Page_Unload(sender As Object, e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Fills the day, month and year dropdowns for all four period modes, so whichever radio button
    ''' is checked at click time has values to read.
    ''' </summary>
    Private Sub InitialDateCombo()
        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayDayCombo(cboDailyDay, dtLangDefault, langID, strCultureString)
        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayMonthCombo(cboDailyMonth, dtLangDefault, langID, strCultureString)
        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayYearCombo(cboDailyYear, dtLangDefault, langID, strCultureString)

        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayMonthCombo(cboMonthlyMonth, dtLangDefault, langID, strCultureString)
        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayYearCombo(cboMonthlyYear, dtLangDefault, langID, strCultureString)

        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayYearCombo(cboYearlyYear, dtLangDefault, langID, strCultureString)

        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayDayCombo(cboRangeStartDay, dtLangDefault, langID, strCultureString)
        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayMonthCombo(cboRangeStartMonth, dtLangDefault, langID, strCultureString)
        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayYearCombo(cboRangeStartYear, dtLangDefault, langID, strCultureString)
        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayDayCombo(cboRangeEndDay, dtLangDefault, langID, strCultureString)
        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayMonthCombo(cboRangeEndMonth, dtLangDefault, langID, strCultureString)
        BackOfficeSettingSQL.BackOfficeSettingWebUtil.SetDisplayYearCombo(cboRangeEndYear, dtLangDefault, langID, strCultureString)

    End Sub

    ''' <summary>
    ''' The session language ID picks the column name, e.g. LangID 2 gives "lang2", which every
    ''' GetLanguageText call on this page then reads.
    ''' </summary>
    Private Sub SetLangaugeDataTable()
        Dim path As String = Request.PhysicalApplicationPath
        Dim fileName As String = "Language01.xml"
        Dim langGroupID As Integer = 211


        If Session("LangID") Is Nothing Then Session("LangID") = 1
        strLangColumnName = "lang" & Session("LangID").ToString
        dtLangData = BackOfficeReport.GetLanguageDataTable(path, fileName, langGroupID, 1)
    End Sub

    ''' <summary>
    ''' Texts are looked up by their number within dtLangData under the session language column, and
    ''' an English text is passed alongside each number.
    ''' </summary>
    Private Sub SetTextInLabel()
        lblHeader.Text = BackOfficeReport.GetLanguageText(dtLangData, 1, strLangColumnName, "Sale By QR Payment")
        cmdDisplayReport.Text = BackOfficeReport.GetLanguageText(dtLangData, 2, strLangColumnName, "View")
        cmdExportData.Text = BackOfficeReport.GetLanguageText(dtLangData, 3, strLangColumnName, "Export To Excel")
    End Sub

    ''' <summary>
    ''' Builds the shop filter from whichever shop control is visible: in combo mode index 0 means
    ''' every shop and any other index means one shop; in list mode every ticked shop counts, and
    ''' "all" comes only from chkSelectAllShop. The results are passed back through the ByRef
    ''' arguments.
    ''' </summary>
    Private Sub GetSelectShopIDAndName(ByRef selShopID As String, ByRef selShopName As String, ByRef bolSelAllShop As Boolean, ByRef bolSelMultipleShop As Boolean)
        Dim i As Integer
        Dim NoOfSelectedShop As Integer

        bolSelAllShop = False
        bolSelMultipleShop = False
        selShopID = ""
        selShopName = ""

        ' ShowShopInfoCombo is visible only when shops are not grouped by master shop (set in
        ' InitialLoadMasterShopIntoCombo), which is why its visibility chooses the branch.
        If ShowShopInfoCombo.Visible = True Then
            If cboShopInfo.Items.Count > 0 Then
                If cboShopInfo.SelectedIndex = 0 Then   'The first item is ----ALL-----
                    bolSelAllShop = True
                    bolSelMultipleShop = True

                    ' Starting at 1 skips the "All Shops" item with value 0, so only real shop IDs
                    ' are joined.
                    For i = 1 To cboShopInfo.Items.Count - 1
                        selShopID = selShopID & cboShopInfo.Items(i).Value & ", "
                        selShopName = selShopName & cboShopInfo.Items(i).Text & ", "
                    Next
                Else
                    bolSelAllShop = False

                    selShopID = selShopID & cboShopInfo.SelectedItem.Value & ", "
                    selShopName = selShopName & cboShopInfo.SelectedItem.Text & ", "
                End If
            End If
        Else
            ' In list mode the all-shops flag is not derived from the ticks, so ticking every shop
            ' by hand still leaves it False and the shop names are still added to the title.
            bolSelAllShop = chkSelectAllShop.Checked
            NoOfSelectedShop = 0
            For i = 0 To chklShopInfo.Items.Count - 1
                If chklShopInfo.Items(i).Selected = True Then
                    selShopID = selShopID & chklShopInfo.Items(i).Value & ", "
                    selShopName = selShopName & chklShopInfo.Items(i).Text & ", "
                    NoOfSelectedShop += 1
                End If
            Next

            If NoOfSelectedShop > 1 Then
                bolSelMultipleShop = True
            End If
        End If

        ' Each value was followed by ", ", so the last two characters are cut; e.g. "3, 7, "
        ' (length 6) becomes "3, 7". With nothing picked the ID list is "-1" and the name stays
        ' empty.
        If selShopID <> "" Then
            selShopID = Mid(selShopID, 1, Len(selShopID) - 2)
        Else
            selShopID = "-1"
        End If

        If selShopName <> "" Then
            selShopName = Mid(selShopName, 1, Len(selShopName) - 2)
        End If

    End Sub

    ''' <summary>
    ''' When the master-shop setting returns non-zero, shops are shown as a checkbox list under a
    ''' master shop filter; the filter is shown only when there are at least two master shops.
    ''' Otherwise the single-select combo is used.
    ''' </summary>
    Private Sub InitialLoadMasterShopIntoCombo()

        If POSBackOfficeReport.ReportShareSQL.BackOfficeReport_IsDisplayShopByMasterShop(objDB, objCnn) <> 0 Then
            Dim dt As DataTable = getInfo.ListMasterShop(CInt(Session("StaffRole")), objCnn)

            chklMasterShop.Items.Clear()
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim itm2 As New ListItem
                itm2.Text = dt.Rows(i).Item("ProductLevelName")
                itm2.Value = dt.Rows(i).Item("ProductLevelID")
                chklMasterShop.Items.Add(itm2)
            Next i
            If chklMasterShop.Items.Count <= 1 Then
                ShowMasterShop.Visible = False
            Else
                ShowMasterShop.Visible = True
            End If

            ShowShopInfoList.Visible = True
            ShowShopInfoCombo.Visible = False
            tdMasterShop.Visible = True
        Else
            chklMasterShop.Items.Clear()
            ShowMasterShop.Visible = False
            ShowShopInfoList.Visible = False
            ShowShopInfoCombo.Visible = True
            tdMasterShop.Visible = False
        End If


        ' The shop lists are filled in both modes, so both shop controls are always populated and
        ' only their visibility differs.
        LoadShopIntoCheckBoxList()
    End Sub

    ''' <summary>
    ''' Rebuilds both shop controls from the shops the staff role may access, limited to the ticked
    ''' master shops when any are ticked. With no master shop ticked, the overload without a master
    ''' shop list is called.
    ''' </summary>
    Private Sub LoadShopIntoCheckBoxList()
        Dim dtShopType As DataTable
        Dim itm As ListItem
        Dim strSelectedMasterShopID As String = ""

        For i As Integer = 0 To chklMasterShop.Items.Count - 1
            If chklMasterShop.Items(i).Selected = True Then
                ' Master shop IDs are joined as "a, b, " and the trailing ", " is cut before being
                ' passed on, in the same way as the shop and payment type lists.
                strSelectedMasterShopID &= chklMasterShop.Items(i).Value & ", "
            End If
        Next
        If strSelectedMasterShopID = "" Then   'nothing is selected
            dtShopType = getInfo.GetProductLevelAccess(-999, CInt(Session("StaffRole")), objCnn)
        Else
            dtShopType = getInfo.GetProductLevelAccess(-999, CInt(Session("StaffRole")), Mid(strSelectedMasterShopID, 1, Len(strSelectedMasterShopID) - 2), objCnn)
        End If

        ' Both lists are cleared first, so calling this again after a master shop change drops any
        ' shops the user had already ticked.
        chklShopInfo.Items.Clear()
        cboShopInfo.Items.Clear()

        'Add -----ALL----- into combo box
        itm = New ListItem
        ' The combo alone gets this leading "All Shops" item with value 0, so combo index i holds
        ' row i-1 of dtShopType, and GetSelectShopIDAndName relies on index 0 being this item.
        itm.Text = BackOfficeReport.GetLanguageText(dtLangData, 4, strLangColumnName, "----- All Shops -----")
        itm.Value = 0
        cboShopInfo.Items.Add(itm)

        For i As Integer = 0 To dtShopType.Rows.Count - 1
            itm = New ListItem
            itm.Text = dtShopType.Rows(i).Item("ProductLevelName")
            itm.Value = dtShopType.Rows(i).Item("ProductLevelID")
            chklShopInfo.Items.Add(itm)

            itm = New ListItem
            itm.Text = dtShopType.Rows(i).Item("ProductLevelName")
            itm.Value = dtShopType.Rows(i).Item("ProductLevelID")
            cboShopInfo.Items.Add(itm)
        Next i

        ' Each rebuild resets the combo to "All Shops".
        cboShopInfo.SelectedIndex = 0


    End Sub

    ''' <summary>
    ''' Changing the master shop ticks rebuilds the shop lists to match them.
    ''' </summary>
    Protected Sub chklMasterShop_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chklMasterShop.SelectedIndexChanged
        LoadShopIntoCheckBoxList()
    End Sub

    ''' <summary>
    ''' Lists the QR payment types with every one ticked by default, then fills the display mode
    ''' combo.
    ''' </summary>
    Private Sub InitialQRPaymentType()
        Dim dtQRPaymentType As DataTable
        Dim itm As ListItem


        dtQRPaymentType = POSBackOfficeReport.ReportShareSQL.ListQRPaymentType(objDB, objCnn)

        chklQRPaymentType.Items.Clear()
        For i As Integer = 0 To dtQRPaymentType.Rows.Count - 1
            itm = New ListItem
            ' A DBNull display name is replaced with an empty string because assigning DBNull to
            ' ListItem.Text would fail with an invalid cast.
            If IsDBNull(dtQRPaymentType.Rows(i)("DisplayName")) Then
                dtQRPaymentType.Rows(i)("DisplayName") = ""
            End If
            itm.Text = dtQRPaymentType.Rows(i)("DisplayName")
            itm.Value = dtQRPaymentType.Rows(i)("PayTypeID")
            itm.Selected = True

            chklQRPaymentType.Items.Add(itm)

        Next

        ' Value 1 is detail and 2 is summary. The combo is hidden, so the first item (detail)
        ' stays selected, and that is what the click handler reads.
        cboDisplayBy.Items.Clear()
        itm = New ListItem
        itm.Text = BackOfficeReport.GetLanguageText(dtLangData, 5, strLangColumnName, "Display Detail")
        itm.Value = 1
        cboDisplayBy.Items.Add(itm)

        itm = New ListItem
        itm.Text = BackOfficeReport.GetLanguageText(dtLangData, 6, strLangColumnName, "Display Summary")
        itm.Value = 2
        cboDisplayBy.Items.Add(itm)


        cboDisplayBy.SelectedIndex = 0
        cboDisplayBy.Visible = False
    End Sub

    ''' <summary>
    ''' Builds the report: it reads the shop filter, works out the date span and title, joins the
    ''' payment type IDs, renders the HTML and saves it for export.
    ''' </summary>
    Protected Sub cmdDisplayReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDisplayReport.Click
        Dim strSelShopID, strSelShopName As String
        Dim bolSelAllShop, bolSelMultipleShop As Boolean
        'Check upper stream date/time settings
        Util.FormatParam(FormatObject, langID, objCnn)

        ' The saved result is cleared first, so if date validation exits early, an export sends
        ' nothing from an earlier report.
        Session("ReportResult") = ""
        strSelShopID = ""
        strSelShopName = ""
        GetSelectShopIDAndName(strSelShopID, strSelShopName, bolSelAllShop, bolSelMultipleShop)

        Dim FromDate, EndDate As Date
        Dim ReportTitle As String
        ReportTitle = BackOfficeReport.GetLanguageText(dtLangData, 7, strLangColumnName, "Sale By QR Payment")
        ' The shop names are added to the title only when the all-shops flag is off, which in list
        ' mode can mean several names.
        If bolSelAllShop = False Then   'not select all shop, just select one shop
            ReportTitle = ReportTitle & " : " & strSelShopName
        End If

        ' Dates in the query string take precedence over the period controls; here EndDate is used
        ' as given, without the extra day the date range mode adds.
        If (Request.QueryString("fromDate") IsNot Nothing) And (Request.QueryString("todate") IsNot Nothing) Then
            FromDate = CDate(Request.QueryString("fromdate"))
            EndDate = CDate(Request.QueryString("toDate"))
            ReportTitle = ReportTitle & "(" & FromDate.ToString("dd MMMM yyyy", displayInvc) & "-" & EndDate.ToString("dd MMMM yyyy", displayInvc) & ")"

        Else
            If optDaily.Checked = True Then
                Try
                    ' New Date throws for impossible dates such as day 31 of month 2, and CInt
                    ' throws on a non-numeric value; either one shows the error and stops the
                    ' handler.
                    FromDate = New Date(CInt(cboDailyYear.SelectedValue), CInt(cboDailyMonth.SelectedValue), CInt(cboDailyDay.SelectedValue))
                Catch ex As Exception
                    cboDailyDay.Focus()
                    errorMsg.InnerHtml = "Invalid Select Date"

                    Exit Sub
                End Try
                ' EndDate is the next day, e.g. the 31st of January gives the 1st of February, so
                ' the span covers exactly one day.
                EndDate = FromDate.AddDays(1)

                ReportTitle = ReportTitle & "(" & FromDate.ToString("dd MMMM yyyy", displayInvc) & ") "
            ElseIf optMonthly.Checked = True Then
                Try
                    FromDate = New Date(CInt(cboMonthlyYear.SelectedValue), CInt(cboMonthlyMonth.SelectedValue), 1)
                Catch ex As Exception
                    cboMonthlyMonth.Focus()
                    errorMsg.InnerHtml = "Invalid Select Date"

                    Exit Sub
                End Try
                ' The span runs from the first of the month to the first of the next month, e.g.
                ' month 12 ends on the 1st of January of the following year.
                EndDate = FromDate.AddMonths(1)

                ReportTitle = ReportTitle & "(" & FromDate.ToString("MMMM yyyy", displayInvc) & ")"

            ElseIf optYearLy.Checked = True Then
                Try
                    FromDate = New Date(CInt(cboYearlyYear.SelectedValue), 1, 1)
                Catch ex As Exception
                    cboYearlyYear.Focus()
                    errorMsg.InnerHtml = "Invalid Select Date"
                    Exit Sub
                End Try
                ' The span runs from the 1st of January to the 1st of January of the next year.
                EndDate = FromDate.AddYears(1)
                ReportTitle = ReportTitle & "(" & FromDate.ToString("yyyy", displayInvc) & ")"
            Else
                'Check start date
                Try
                    FromDate = New Date(CInt(cboRangeStartYear.SelectedValue), CInt(cboRangeStartMonth.SelectedValue), CInt(cboRangeStartDay.SelectedValue))
                Catch ex As Exception
                    cboRangeStartDay.Focus()
                    errorMsg.InnerHtml = "Invalid Select Date"

                    Exit Sub
                End Try

                'Check end date
                Try
                    EndDate = New Date(CInt(cboRangeEndYear.SelectedValue), CInt(cboRangeEndMonth.SelectedValue), CInt(cboRangeEndDay.SelectedValue))
                Catch ex As Exception
                    cboRangeEndDay.Focus()
                    errorMsg.InnerHtml = "Invalid Select Date"
                    Exit Sub
                End Try
                ' The title is built before the end date is moved, so it shows the last day the
                ' user chose.
                ReportTitle = ReportTitle & "(" & FromDate.ToString("dd MMMM yyyy", displayInvc) & "-" & EndDate.ToString("dd MMMM yyyy", displayInvc) & ")"

                ' One day is added so that, as in the other modes, EndDate is the day after the
                ' last day of the period; e.g. choosing days 1 to 10 passes the 11th.
                EndDate = EndDate.AddDays(1)

            End If
        End If

        Dim strSelectedQRPaymentTypeID As String

        strSelectedQRPaymentTypeID = ""
        For i As Integer = 0 To chklQRPaymentType.Items.Count - 1
            If chklQRPaymentType.Items(i).Selected = True Then
                strSelectedQRPaymentTypeID = strSelectedQRPaymentTypeID & chklQRPaymentType.Items(i).Value & ", "
            End If
        Next
        ' With no payment type ticked, "-1" is sent in place of an ID list, matching the shop
        ' filter's empty case.
        If strSelectedQRPaymentTypeID = "" Then ' nothing is selected
            strSelectedQRPaymentTypeID = "-1"
        Else
            strSelectedQRPaymentTypeID = Mid(strSelectedQRPaymentTypeID, 1, Len(strSelectedQRPaymentTypeID) - 2)
        End If

        ' The combo value is converted implicitly to an Integer; with the combo hidden it is
        ' always the first item's value unless the items are changed.
        Dim SelDisplayBy As Integer = cboDisplayBy.SelectedValue    '1=Detail, 2=Summary

        HeaderResult.InnerHtml = ReportTitle
        Dim objBackOfficeReport As New BackOfficeReport

        Dim langPath As String = Util.GetLangPath(Request.PhysicalApplicationPath)
        Dim dtTime As DateTime

        ' The report HTML comes from the shared report class, which receives the open connection,
        ' two background colours, the session language, the date span, both ID lists, the display
        ' mode, the language path and the staff role.
        ResultData.InnerHtml = objBackOfficeReport.SaleByQRPaymentReport(objCnn, BackOfficeSettingSQL.BackOfficeSettingWebUtil.GrayBGColor(), BackOfficeSettingSQL.BackOfficeSettingWebUtil.AdminBGColor(), _
                                                       CInt(Session("LangID")), FromDate, EndDate, strSelShopID, strSelectedQRPaymentTypeID, SelDisplayBy, langPath, CInt(Session("StaffRole")))

        ' The creation time is read from the database server rather than the web server clock.
        dtTime = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(objDB, objCnn)

        ' FullDateTimeFormat is filled by the Util.FormatParam call at the top of this handler, so
        ' that call must stay before this line; the label in front comes from the third row of
        ' dtLangDefault in the session language column.
        CreateReportDate.InnerHtml = dtLangDefault.Rows(2)(strLangColumnName) & " " & dtTime.ToString(FormatObject.FullDateTimeFormat, displayInvc)

        ' The header, creation time and report are wrapped in one HTML table and kept in the
        ' session, because the export runs on a later postback after these controls have been
        ' rendered.
        Session("ReportResult") = "<table><tr><td align=""center"">" & HeaderResult.InnerHtml & "</td></tr>" & _
                           "<tr><td align=""right"">" & CreateReportDate.InnerHtml & "</td></tr>" & _
                            "<tr><td>" & ResultData.InnerHtml & "</td></tr></table>"

        ' The export link is shown only after a report has been built in this request.
        dvPrint.Visible = True

    End Sub

    ''' <summary>
    ''' Exports the HTML saved by the last View as an .xls file whose name carries the current time
    ''' in yyyyMMdd_HHmmss form under the invariant culture.
    ''' </summary>
    Protected Sub cmdExportData_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdExportData.Click

        Dim filename As String = "SaleByQRPayment" & DateTime.Now.ToString("yyyyMMdd_HHmmss", invc) & ".xls"
        Dim strMainStyleSheet As String
        ' The page's folder path is uppercased, every "REPORTS" in it is removed, and
        ' "StyleSheet\admin.css" is appended; e.g. "X:\APP\REPORTS" becomes
        ' "X:\APP\StyleSheet\admin.css".
        strMainStyleSheet = Replace(UCase(System.IO.Path.GetDirectoryName(Request.ServerVariables("PATH_TRANSLATED"))), UCase("Reports"), "", 1, -1, CompareMethod.Binary) & "StyleSheet\admin.css"
        Dim strCharSet As String
        strCharSet = BackOfficeSettingSQL.BackOfficeSettingWebUtil.GetExportCharSetWhenExportToExcel()

        ' Session("ReportResult") is empty until View succeeds, so exporting before any report
        ' sends an empty result.
        Util.ExportData(Session("ReportResult"), filename, strMainStyleSheet, strCharSet, -1)

    End Sub
End Class
