Imports MySql.Data.MySqlClient

Namespace BackOfficeClass.Configuration

    Public Class CPreferences

        ''' <summary>
        ''' The texts of a language group from the site's Language01.xml, a row a text in text order
        ''' and a column a language (Lang1 for LangID 1).
        ''' </summary>
        Public Function GetLangData(ByVal langGroupID As Integer, ByVal langType As Integer, ByVal langID As Integer, ByVal request As System.Web.HttpRequest) As DataTable
            Return POSBackOfficeReport.BackOfficeReport.GetLanguageDataTable(request.PhysicalApplicationPath, "Language01.xml", langGroupID, langType)
        End Function
    End Class

    Public Class CCategory

        ''' <summary>
        ''' The master shops that the staff role may access.
        ''' </summary>
        Public Function ListMasterShop(ByVal staffRole As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtShop As New DataTable
            Dim cmd As New MySqlCommand("SELECT p.ProductLevelID, p.ProductLevelName FROM ProductLevel p " & _
                "INNER JOIN StaffRoleAccess a ON a.ProductLevelID = p.ProductLevelID AND a.StaffRoleID = @StaffRoleID " & _
                "WHERE p.IsMasterShop = 1 ORDER BY p.ProductLevelName", objCnn)
            cmd.Parameters.AddWithValue("@StaffRoleID", staffRole)
            Dim adapter As New MySqlDataAdapter(cmd)
            adapter.Fill(dtShop)
            Return dtShop
        End Function

        ''' <summary>
        ''' The shops that the staff role may access; productLevelID -999 means every shop.
        ''' </summary>
        Public Function GetProductLevelAccess(ByVal productLevelID As Integer, ByVal staffRole As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Return GetProductLevelAccess(productLevelID, staffRole, Nothing, objCnn)
        End Function

        ''' <summary>
        ''' As above, only the shops under the listed master shops ("1, 4"); Nothing lists them all.
        ''' </summary>
        Public Function GetProductLevelAccess(ByVal productLevelID As Integer, ByVal staffRole As Integer, ByVal masterShopIDs As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtShop As New DataTable
            Dim cmd As New MySqlCommand("SELECT p.ProductLevelID, p.ProductLevelName FROM ProductLevel p " & _
                "INNER JOIN StaffRoleAccess a ON a.ProductLevelID = p.ProductLevelID AND a.StaffRoleID = @StaffRoleID " & _
                "WHERE p.IsMasterShop = 0 AND (@ProductLevelID = -999 OR p.ProductLevelID = @ProductLevelID) " & _
                "AND (@MasterShopIDs IS NULL OR FIND_IN_SET(p.MasterShopID, REPLACE(@MasterShopIDs, ' ', ''))) " & _
                "ORDER BY p.ProductLevelName", objCnn)
            cmd.Parameters.AddWithValue("@StaffRoleID", staffRole)
            cmd.Parameters.AddWithValue("@ProductLevelID", productLevelID)
            cmd.Parameters.AddWithValue("@MasterShopIDs", masterShopIDs)
            Dim adapter As New MySqlDataAdapter(cmd)
            adapter.Fill(dtShop)
            Return dtShop
        End Function
    End Class

End Namespace
