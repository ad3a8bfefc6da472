Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    ''' <summary>
    ''' Opens connections to the back-office database.
    ''' </summary>
    Public Class CDBUtil

        ''' <summary>
        ''' An open connection from the POSDB connection string of Web.config.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POSDB").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function
    End Class

    ''' <summary>
    ''' The date/time settings of a language.
    ''' </summary>
    Public Class FormatClass
        Public CultureString As String
        Public FullDateTimeFormat As String
    End Class

    Public Class UtilityFunction

        ''' <summary>
        ''' Fills FormatObject from the language's row in Languages and returns that row.
        ''' </summary>
        Public Function FormatParam(ByVal FormatObject As FormatClass, ByVal langID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtFormat As New DataTable
            Dim cmd As New MySqlCommand("SELECT LangID, CultureString, FullDateTimeFormat FROM Languages WHERE LangID = @LangID", objCnn)
            cmd.Parameters.AddWithValue("@LangID", langID)
            Dim adapter As New MySqlDataAdapter(cmd)
            adapter.Fill(dtFormat)
            If dtFormat.Rows.Count > 0 Then
                FormatObject.CultureString = dtFormat.Rows(0)("CultureString")
                FormatObject.FullDateTimeFormat = dtFormat.Rows(0)("FullDateTimeFormat")
            End If
            Return dtFormat
        End Function

        ''' <summary>
        ''' The site's language folder, which holds the language files.
        ''' </summary>
        Public Function GetLangPath(ByVal appPath As String) As String
            Return System.IO.Path.Combine(appPath, "Lang")
        End Function

        ''' <summary>
        ''' Sends html to the current response as a document that Excel opens, with the stylesheet
        ''' linked in its head, and ends the response.
        ''' </summary>
        Public Sub ExportData(ByVal html As String, ByVal fileName As String, ByVal styleSheet As String, ByVal charSet As String, ByVal exportOption As Integer)
            Dim response As System.Web.HttpResponse = System.Web.HttpContext.Current.Response
            response.Clear()
            response.ContentType = "application/vnd.ms-excel"
            response.Charset = charSet
            response.ContentEncoding = System.Text.Encoding.GetEncoding(charSet)
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            response.Write("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=" & charSet & """>" & _
                           "<link rel=""stylesheet"" type=""text/css"" href=""" & System.Web.HttpUtility.HtmlAttributeEncode(styleSheet) & """></head>" & _
                           "<body>" & html & "</body></html>")
            response.End()
        End Sub
    End Class

End Namespace
