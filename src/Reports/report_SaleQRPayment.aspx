<%@ Page AutoEventWireup="false" Inherits="Reports_report_SaleQRPayment" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Sale By QR Payment</title>
    <link href="../StyleSheet/admin.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript">
        function selectAllShop() {
            var all = document.getElementById('chkSelectAllShop').checked;
            var boxes = document.querySelectorAll('#chklShopInfo input[type=checkbox]');
            for (var i = 0; i < boxes.length; i++) boxes[i].checked = all;
        }
    </script>
</head>
<body>
<form id="form1" runat="server">
<div id="showPage" runat="server">
    <h1><asp:Label ID="lblHeader" runat="server" /></h1>
    <table id="tbCondition" runat="server" class="condition">
        <tr>
            <td id="Td1" runat="server">QR Payment Type</td>
            <td id="tdQRPaymentType" runat="server">
                <asp:Panel ID="pnlQRPaymentType" runat="server">
                    <asp:CheckBoxList ID="chklQRPaymentType" runat="server" RepeatColumns="4" />
                </asp:Panel>
            </td>
        </tr>
        <tr>
            <td id="Td2" runat="server">Shop</td>
            <td id="tdShopInfo" runat="server">
                <table><tr>
                    <td id="tdMasterShop" runat="server">
                        <div id="ShowMasterShop" runat="server">Master Shop
                            <asp:Panel ID="pnlMasterShop" runat="server">
                                <asp:CheckBoxList ID="chklMasterShop" runat="server" AutoPostBack="true" />
                            </asp:Panel>
                        </div>
                    </td>
                    <td id="ShowShopInfoList" runat="server">
                        <asp:CheckBox ID="chkSelectAllShop" runat="server" Text="All Shops" onclick="selectAllShop()" />
                        <asp:Panel ID="pnlShop" runat="server">
                            <asp:CheckBoxList ID="chklShopInfo" runat="server" RepeatColumns="4" />
                        </asp:Panel>
                    </td>
                    <td id="ShowShopInfoCombo" runat="server">
                        <asp:DropDownList ID="cboShopInfo" runat="server" />
                    </td>
                </tr></table>
            </td>
        </tr>
        <tr>
            <td>Period</td>
            <td>
                <asp:RadioButton ID="optDaily" runat="server" GroupName="Period" Text="Daily" />
                <asp:DropDownList ID="cboDailyDay" runat="server" />
                <asp:DropDownList ID="cboDailyMonth" runat="server" />
                <asp:DropDownList ID="cboDailyYear" runat="server" /><br />
                <asp:RadioButton ID="optMonthly" runat="server" GroupName="Period" Text="Monthly" />
                <asp:DropDownList ID="cboMonthlyMonth" runat="server" />
                <asp:DropDownList ID="cboMonthlyYear" runat="server" /><br />
                <asp:RadioButton ID="optYearLy" runat="server" GroupName="Period" Text="Yearly" />
                <asp:DropDownList ID="cboYearlyYear" runat="server" /><br />
                <asp:RadioButton ID="optDateRange" runat="server" GroupName="Period" Text="Date Range" />
                <asp:DropDownList ID="cboRangeStartDay" runat="server" />
                <asp:DropDownList ID="cboRangeStartMonth" runat="server" />
                <asp:DropDownList ID="cboRangeStartYear" runat="server" /> -
                <asp:DropDownList ID="cboRangeEndDay" runat="server" />
                <asp:DropDownList ID="cboRangeEndMonth" runat="server" />
                <asp:DropDownList ID="cboRangeEndYear" runat="server" />
            </td>
        </tr>
        <tr>
            <td></td>
            <td id="Td3" runat="server">
                <asp:DropDownList ID="cboDisplayBy" runat="server" />
                <asp:Button ID="cmdDisplayReport" runat="server" Text="View" />
            </td>
        </tr>
    </table>
    <div id="dvPrint" runat="server">
        <asp:LinkButton ID="cmdExportData" runat="server" Text="Export To Excel" />
    </div>
    <table class="result"><tr>
        <td id="Td4" runat="server">
            <div id="HeaderResult" runat="server" class="title"></div>
            <div id="CreateReportDate" runat="server" class="created"></div>
            <div id="ResultData" runat="server"></div>
        </td>
    </tr></table>
</div>
<div id="errorMsg" runat="server" class="error"></div>
</form>
</body>
</html>
