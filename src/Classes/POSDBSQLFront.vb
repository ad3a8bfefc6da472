Imports MySql.Data.MySqlClient

Namespace POSDBSQLFront

    Public Class POSUtilSQL

        ''' <summary>
        ''' The culture name stored for the language, such as "en-US".
        ''' </summary>
        Public Shared Function GetCultureStringFromLanguage(ByVal objDB As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal langID As Integer) As String
            Dim FormatObject As New POSMySQL.POSControl.FormatClass
            Call New POSMySQL.POSControl.UtilityFunction().FormatParam(FormatObject, langID, objCnn)
            Return FormatObject.CultureString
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
