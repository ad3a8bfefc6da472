Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

''' <summary>
''' Drives the served page as a browser does, and writes the tests' rows into the database.
''' </summary>
Public Class PageClient
    Public Const PageUrl As String = "http://127.0.0.1:8080/Reports/report_SaleQRPayment.aspx"
    Private ReadOnly client As New HttpClient()
    Private ReadOnly url As String
    Public Html As String
    Public Response As HttpResponseMessage

    ''' <summary>
    ''' Writes the test rows (QR and cash payments in two shops, sales of this year and the last)
    ''' and the shop layout setting, runs any extra SQL, then opens the page.
    ''' </summary>
    Public Sub New(ByVal displayShopByMasterShop As Integer, Optional ByVal query As String = "", Optional ByVal extraSql As String = "")
        Dim y As Integer = Date.Today.Year
        Using cnn As New MySqlConnection("Server=127.0.0.1;Database=posbackoffice;Uid=posweb;Pwd=posweb;SslMode=None")
            cnn.Open()
            Dim cmd As New MySqlCommand("DELETE FROM PayDetail; DELETE FROM OrderTransaction; DELETE FROM PayType; DELETE FROM StaffRoleAccess; DELETE FROM ProductLevel;" & _
                "UPDATE BackOfficeSetting SET DisplayShopByMasterShop = @Setting;" & _
                "INSERT INTO ProductLevel VALUES (1, 'North', 1, 0), (2, 'South', 1, 0), (11, 'Shop A', 0, 1), (12, 'Shop B', 0, 1), (21, 'Shop C', 0, 2);" & _
                "INSERT INTO StaffRoleAccess VALUES (1, 1), (1, 2), (1, 11), (1, 12), (1, 21);" & _
                "INSERT INTO PayType VALUES (1, 'Cash', 0), (5, 'PromptPay', 1), (6, NULL, 1);" & _
                "INSERT INTO OrderTransaction VALUES (1, 11, 'A-001', @Y0305 + INTERVAL 10 HOUR), (2, 11, 'A-002', @Y0305 + INTERVAL 86399 SECOND)," & _
                " (3, 11, 'A-003', @Y0305 + INTERVAL 1 DAY), (1, 12, 'B-001', @Y0305 + INTERVAL 12 HOUR), (4, 11, 'A-004', @Y0305 - INTERVAL 5 DAY)," & _
                " (5, 11, 'A-005', @Y0101), (6, 11, 'A-006', @Y0101 - INTERVAL 1 HOUR);" & _
                "INSERT INTO PayDetail VALUES (1, 11, 5, 100.50), (2, 11, 6, 20), (2, 11, 1, 5), (3, 11, 5, 7), (1, 12, 5, 50), (4, 11, 5, 3), (5, 11, 5, 1), (6, 11, 5, 9);" & extraSql, cnn)
            cmd.Parameters.AddWithValue("@Setting", displayShopByMasterShop)
            cmd.Parameters.AddWithValue("@Y0305", New Date(y, 3, 5))
            cmd.Parameters.AddWithValue("@Y0101", New Date(y, 1, 1))
            cmd.ExecuteNonQuery()
        End Using
        url = PageUrl & query
        Response = client.GetAsync(url).Result
        Html = Response.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>
    ''' The fields that a browser would post from the last answer: hidden and ticked inputs and the
    ''' selected options.
    ''' </summary>
    Public Function Form() As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim attr As New Dictionary(Of String, String)
            For Each a As Match In Regex.Matches(m.Groups(1).Value, "(\w+)=""([^""]*)""")
                attr(a.Groups(1).Value) = a.Groups(2).Value
            Next
            If Not attr.ContainsKey("name") OrElse attr("type") = "submit" Then Continue For
            If (attr("type") = "checkbox" OrElse attr("type") = "radio") AndAlso Not attr.ContainsKey("checked") Then Continue For
            fields(attr("name")) = If(attr.ContainsKey("value"), attr("value"), "on")
        Next
        For Each m As Match In Regex.Matches(Html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim opt As Match = Regex.Match(m.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not opt.Success Then opt = Regex.Match(m.Groups(2).Value, "<option value=""([^""]*)""")
            If opt.Success Then fields(m.Groups(1).Value) = opt.Groups(1).Value
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Posts the fields back with the session cookie, as a click on a control does.
    ''' </summary>
    Public Sub Post(ByVal fields As Dictionary(Of String, String))
        Response = client.PostAsync(url, New FormUrlEncodedContent(fields)).Result
        Html = Response.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>
    ''' Clicks View with the given selections: a period radio, then field=value pairs.
    ''' </summary>
    Public Sub View(ByVal period As String, ByVal ParamArray pairs() As String)
        Dim fields As Dictionary(Of String, String) = Form()
        fields("Period") = period
        For Each pair As String In pairs
            Dim kv() As String = pair.Split("="c)
            If kv(1) = "" Then fields.Remove(kv(0)) Else fields(kv(0)) = kv(1)
        Next
        fields("cmdDisplayReport") = "View"
        Post(fields)
    End Sub

    ''' <summary>
    ''' The inner HTML of the element with that ID.
    ''' </summary>
    Public Function Div(ByVal id As String) As String
        Return Regex.Match(Html, "<div id=""" & id & """[^>]*>(.*?)</div>", RegexOptions.Singleline).Groups(1).Value
    End Function

    ''' <summary>
    ''' The labels of the boxes of a CheckBoxList, ticked or not, in page order.
    ''' </summary>
    Public Function Boxes(ByVal listID As String, ByVal tickedOnly As Boolean) As String
        Dim labels As New List(Of String)
        For Each m As Match In Regex.Matches(Html, "name=""" & listID & "\$\d+""( checked=""checked"")?[^>]* value=""(\d+)"" />(<label[^>]*>([^<]*))?")
            If m.Groups(1).Success OrElse Not tickedOnly Then labels.Add(m.Groups(2).Value & ":" & m.Groups(4).Value)
        Next
        Return String.Join(",", labels)
    End Function
End Class
