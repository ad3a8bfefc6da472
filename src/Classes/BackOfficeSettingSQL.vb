Imports System.Globalization
Imports System.Web.UI.WebControls

Namespace BackOfficeSettingSQL

    Public Class BackOfficeSettingWebUtil

        ''' <summary>
        ''' Days 1 to 31, today's day selected.
        ''' </summary>
        Public Shared Sub SetDisplayDayCombo(ByVal cbo As DropDownList, ByVal dtLangDefault As DataTable, ByVal langID As Integer, ByVal cultureString As String)
            cbo.Items.Clear()
            For i As Integer = 1 To 31
                cbo.Items.Add(New ListItem(i.ToString(), i.ToString()))
            Next
            cbo.SelectedValue = Date.Today.Day.ToString()
        End Sub

        ''' <summary>
        ''' Months 1 to 12 with their names in the culture, this month selected.
        ''' </summary>
        Public Shared Sub SetDisplayMonthCombo(ByVal cbo As DropDownList, ByVal dtLangDefault As DataTable, ByVal langID As Integer, ByVal cultureString As String)
            Dim culture As New CultureInfo(cultureString)
            cbo.Items.Clear()
            For i As Integer = 1 To 12
                cbo.Items.Add(New ListItem(culture.DateTimeFormat.GetMonthName(i), i.ToString()))
            Next
            cbo.SelectedValue = Date.Today.Month.ToString()
        End Sub

        ''' <summary>
        ''' The years from five years back to this year, shown in the culture's calendar, this year
        ''' selected.
        ''' </summary>
        Public Shared Sub SetDisplayYearCombo(ByVal cbo As DropDownList, ByVal dtLangDefault As DataTable, ByVal langID As Integer, ByVal cultureString As String)
            Dim culture As New CultureInfo(cultureString)
            cbo.Items.Clear()
            For i As Integer = Date.Today.Year - 5 To Date.Today.Year
                cbo.Items.Add(New ListItem(New Date(i, 1, 1).ToString("yyyy", culture), i.ToString()))
            Next
            cbo.SelectedValue = Date.Today.Year.ToString()
        End Sub

        ''' <summary>
        ''' The colour of every other report row.
        ''' </summary>
        Public Shared Function GrayBGColor() As String
            Return "#EEEEEE"
        End Function

        ''' <summary>
        ''' The colour of the report's header row.
        ''' </summary>
        Public Shared Function AdminBGColor() As String
            Return "#C6D9F1"
        End Function

        ''' <summary>
        ''' The character set of exported files, from the ExportCharSet appSetting.
        ''' </summary>
        Public Shared Function GetExportCharSetWhenExportToExcel() As String
            Return System.Configuration.ConfigurationManager.AppSettings("ExportCharSet")
        End Function
    End Class

End Namespace
