Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSBackOfficeReport

    ''' <summary>
    ''' Builds language tables and the QR payment report. The Shared members read and filter the
    ''' language files, and GetLanguageText falls back to built-in English, so a missing language
    ''' column or text ID still gives a labelled report.
    ''' </summary>
    Public Class BackOfficeReport

        ''' <summary>
        ''' The rows of a language group of fileName in the site's language folder, found from the
        ''' application path.
        ''' </summary>
        Public Shared Function GetLanguageDataTable(ByVal path As String, ByVal fileName As String, ByVal langGroupID As Integer, ByVal langType As Integer) As DataTable
            ' The folder is GetLangPath's Lang subfolder of the application path, so C:\site\ and
            ' Language01.xml read C:\site\Lang\Language01.xml.
            Return ReadLanguageFile(New UtilityFunction().GetLangPath(path), fileName, langGroupID)
        End Function

        ''' <summary>
        ''' The text of id in column, or defaultText when the row, the column or the text is missing.
        ''' </summary>
        Public Shared Function GetLanguageText(ByVal dtLang As DataTable, ByVal id As Integer, ByVal column As String, ByVal defaultText As String) As String
            ' A missing table or column, such as Lang3 when the file has only Lang1 and Lang2,
            ' returns the default before any row is looked up.
            If dtLang Is Nothing OrElse Not dtLang.Columns.Contains(column) Then Return defaultText
            ' Select compares against the TextID column that ReadLanguageFile retyped to Integer,
            ' so the match is numeric; with duplicate IDs only the first row is used.
            Dim rows() As DataRow = dtLang.Select("TextID = " & id)
            ' DBNull and empty text both count as missing, so an untranslated entry shows the
            ' English default rather than a blank cell.
            If rows.Length = 0 OrElse IsDBNull(rows(0)(column)) OrElse rows(0)(column) = "" Then Return defaultText
            Return rows(0)(column)
        End Function

        ''' <summary>
        ''' Reads a language file of Text elements (LangGroupID, TextID, Lang1, Lang2, ...) and returns
        ''' one group's rows in TextID order.
        ''' </summary>
        Private Shared Function ReadLanguageFile(ByVal langFolder As String, ByVal fileName As String, ByVal langGroupID As Integer) As DataTable
            ' ReadXml infers the schema here, so every column, LangGroupID and TextID included,
            ' arrives as String.
            Dim dsLang As New DataSet
            dsLang.ReadXml(System.IO.Path.Combine(langFolder, fileName))
            ' Clone copies the columns without the rows, which is what lets the DataType changes
            ' below go through: a column's type can't be changed once the table holds data.
            Dim dtLang As DataTable = dsLang.Tables("Text").Clone()
            dtLang.Columns("LangGroupID").DataType = GetType(Integer)
            dtLang.Columns("TextID").DataType = GetType(Integer)
            For Each row As DataRow In dsLang.Tables("Text").Rows
                dtLang.ImportRow(row)
            Next
            ' Filtering and sorting on the Integer columns puts TextID 10 after 9, where string
            ' order would put it after 1; IDs 8 to 13 of group 211 come back as 8, 9, 10, 11, 12,
            ' 13.
            Dim dv As New DataView(dtLang, "LangGroupID = " & langGroupID, "TextID", DataViewRowState.CurrentRows)
            ' ToTable copies only the filtered, sorted rows into a new table, so callers see the
            ' one group alone.
            Return dv.ToTable()
        End Function

        ''' <summary>
        ''' An HTML table of the payments made with the listed QR payment types in the listed shops
        ''' that the staff role may access, from FromDate up to but not including EndDate, with a
        ''' total row. Lists come as "3, 7"; "-1" matches nothing.
        ''' </summary>
        Public Function SaleByQRPaymentReport(ByVal objCnn As MySqlConnection, ByVal grayColor As String, ByVal adminColor As String, ByVal langID As Integer, _
                                              ByVal FromDate As Date, ByVal EndDate As Date, ByVal shopIDs As String, ByVal payTypeIDs As String, _
                                              ByVal displayBy As Integer, ByVal langPath As String, ByVal staffRole As Integer) As String
            ' The header and total labels below are text IDs 8 to 13 of group 211, read from the
            ' LangN column of the chosen language.
            Dim dtLang As DataTable = ReadLanguageFile(langPath, "Language01.xml", 211)
            Dim langColumn As String = "Lang" & langID
            Dim FormatObject As New FormatClass
            ' FormatParam fills the culture name and full date-time pattern from the Languages row
            ' of langID; every date and amount cell below is formatted with them.
            Call New UtilityFunction().FormatParam(FormatObject, langID, objCnn)
            Dim culture As New CultureInfo(FormatObject.CultureString)

            Dim dtSale As New DataTable
            ' REPLACE turns "3, 7" into "3,7" for FIND_IN_SET, which matches whole items only, so
            ' shop 1 doesn't match "11,12". The SaleDate range is half-open: 5 March 00:00 to 6
            ' March 00:00 takes a sale at 23:59:59 but not one at 6 March 00:00. Ordering by shop
            ' ID after the name keeps two shops of one name apart.
            Dim cmd As New MySqlCommand("SELECT s.ProductLevelName, o.ReceiptNumber, o.SaleDate, IFNULL(t.DisplayName, '') AS DisplayName, d.PayAmount " & _
                "FROM PayDetail d " & _
                "INNER JOIN OrderTransaction o ON o.TransactionID = d.TransactionID AND o.ShopID = d.ShopID " & _
                "INNER JOIN PayType t ON t.PayTypeID = d.PayTypeID " & _
                "INNER JOIN ProductLevel s ON s.ProductLevelID = o.ShopID " & _
                "INNER JOIN StaffRoleAccess a ON a.ProductLevelID = o.ShopID AND a.StaffRoleID = @StaffRoleID " & _
                "WHERE t.IsQRPayment = 1 AND o.SaleDate >= @FromDate AND o.SaleDate < @EndDate " & _
                "AND FIND_IN_SET(o.ShopID, REPLACE(@ShopIDs, ' ', '')) AND FIND_IN_SET(d.PayTypeID, REPLACE(@PayTypeIDs, ' ', '')) " & _
                "ORDER BY s.ProductLevelName, o.ShopID, o.SaleDate", objCnn)
            ' Each list is bound as a single string value, so it is matched by FIND_IN_SET and
            ' never spliced into the SQL text.
            cmd.Parameters.AddWithValue("@StaffRoleID", staffRole)
            cmd.Parameters.AddWithValue("@FromDate", FromDate)
            cmd.Parameters.AddWithValue("@EndDate", EndDate)
            cmd.Parameters.AddWithValue("@ShopIDs", shopIDs)
            cmd.Parameters.AddWithValue("@PayTypeIDs", payTypeIDs)
            Dim adapter As New MySqlDataAdapter(cmd)
            adapter.Fill(dtSale)

            Dim html As New System.Text.StringBuilder
            Dim total As Decimal = 0
            html.Append("<table class=""report""><tr bgcolor=""" & adminColor & """>")
            html.Append("<th>" & GetLanguageText(dtLang, 8, langColumn, "Shop") & "</th>")
            html.Append("<th>" & GetLanguageText(dtLang, 9, langColumn, "Receipt No.") & "</th>")
            html.Append("<th>" & GetLanguageText(dtLang, 10, langColumn, "Sale Time") & "</th>")
            html.Append("<th>" & GetLanguageText(dtLang, 11, langColumn, "QR Payment Type") & "</th>")
            html.Append("<th>" & GetLanguageText(dtLang, 12, langColumn, "Amount") & "</th></tr>")
            For i As Integer = 0 To dtSale.Rows.Count - 1
                Dim row As DataRow = dtSale.Rows(i)
                ' Odd indexes are shaded, so the second, fourth and later even-numbered rows are
                ' gray and the first stays plain.
                If i Mod 2 = 1 Then
                    html.Append("<tr bgcolor=""" & grayColor & """>")
                Else
                    html.Append("<tr>")
                End If
                ' Text columns are HTML-encoded, while the date and amount use the language's
                ' culture; 100.5 shows as 100.50 under N2 in en-US.
                html.Append("<td>" & System.Web.HttpUtility.HtmlEncode(row("ProductLevelName")) & "</td>")
                html.Append("<td>" & System.Web.HttpUtility.HtmlEncode(row("ReceiptNumber")) & "</td>")
                html.Append("<td>" & CDate(row("SaleDate")).ToString(FormatObject.FullDateTimeFormat, culture) & "</td>")
                html.Append("<td>" & System.Web.HttpUtility.HtmlEncode(row("DisplayName")) & "</td>")
                html.Append("<td align=""right"">" & CDec(row("PayAmount")).ToString("N2", culture) & "</td></tr>")
                ' The sum adds the raw PayAmount, not the rounded text, so 100.50 and 20 total
                ' 120.50.
                total += row("PayAmount")
            Next
            ' The label spans the first four columns so the sum sits under Amount; with no rows
            ' the table still has its header and a 0.00 total.
            html.Append("<tr bgcolor=""" & adminColor & """><td colspan=""4"">" & GetLanguageText(dtLang, 13, langColumn, "Total") & "</td>")
            html.Append("<td align=""right"">" & total.ToString("N2", culture) & "</td></tr></table>")
            Return html.ToString()
        End Function
    End Class

    ''' <summary>
    ''' Shared queries, run on the given open connection, for the report page's shop layout and its
    ''' QR payment type list.
    ''' </summary>
    Public Class ReportShareSQL

        ''' <summary>
        ''' The back-office setting: non-zero when shops are shown as checkboxes by master shop.
        ''' </summary>
        Public Shared Function BackOfficeReport_IsDisplayShopByMasterShop(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
            Dim dtSetting As New DataTable
            Dim adapter As New MySqlDataAdapter("SELECT DisplayShopByMasterShop FROM BackOfficeSetting", objCnn)
            adapter.Fill(dtSetting)
            ' Only the first row is read, and BackOfficeSetting must hold one: an empty table
            ' makes Rows(0) throw.
            Return dtSetting.Rows(0)("DisplayShopByMasterShop")
        End Function

        ''' <summary>
        ''' PayTypeID and DisplayName of the QR payment types.
        ''' </summary>
        Public Shared Function ListQRPaymentType(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtPayType As New DataTable
            ' Only types flagged IsQRPayment come back, in ID order; a NULL DisplayName arrives as
            ' DBNull.
            Dim adapter As New MySqlDataAdapter("SELECT PayTypeID, DisplayName FROM PayType WHERE IsQRPayment = 1 ORDER BY PayTypeID", objCnn)
            adapter.Fill(dtPayType)
            Return dtPayType
        End Function
    End Class

End Namespace
