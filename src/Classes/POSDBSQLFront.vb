Imports MySql.Data.MySqlClient

Namespace POSDBSQLFront

    Public Class POSUtilSQL

        ''' <summary>
        ''' The culture name stored for the language, such as "en-US".
        ''' </summary>
        Public Shared Function GetCultureStringFromLanguage(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal langID As Integer) As String
            Dim dtLang As New DataTable
            Dim cmd As New MySqlCommand("SELECT CultureString FROM Languages WHERE LangID = @LangID", objCnn)
            cmd.Parameters.AddWithValue("@LangID", langID)
            Dim adapter As New MySqlDataAdapter(cmd)
            adapter.Fill(dtLang)
            Return dtLang.Rows(0)("CultureString")
        End Function

        ''' <summary>
        ''' The database server's current date and time.
        ''' </summary>
        Public Shared Function GetServerCurrentDateTime(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As DateTime
            Dim dtNow As New DataTable
            Dim adapter As New MySqlDataAdapter("SELECT NOW() AS ServerTime", objCnn)
            adapter.Fill(dtNow)
            Return dtNow.Rows(0)("ServerTime")
        End Function
    End Class

End Namespace
