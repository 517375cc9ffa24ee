<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.ZenroVan.Web.FrmUnPassData" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>未審核傳票查詢</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label1" runat="server" Text="未審核傳票查詢" Font-Bold="true" />
        <table>
            <tr><td>預算來源</td><td><asp:DropDownList ID="ctl_acvBgtSourceCode" runat="server" /></td>
                <td>會計科目類別</td><td><asp:DropDownList ID="ctl_AcvAccKind" runat="server" /></td></tr>
            <tr><td>預算單位</td><td><asp:DropDownList ID="ctl_acvBgtDepCode" runat="server" /></td>
                <td>承辦單位</td><td><asp:DropDownList ID="ctl_acmWorkUnitNo" runat="server" /></td></tr>
            <tr><td>字號</td><td><asp:TextBox ID="ctl_acmWordNum" runat="server" /></td>
                <td>承辦人</td><td><asp:TextBox ID="ctl_acmWorkUserNo" runat="server" /></td></tr>
            <tr><td>計畫</td><td><asp:DropDownList ID="ctl_acvPlanCode" runat="server" /></td>
                <td>用途別</td><td><asp:DropDownList ID="ctl_acvOutlayCode" runat="server" /></td></tr>
            <tr><td>摘要</td><td><asp:TextBox ID="ctl_acmMemo" runat="server" /></td>
                <td>傳票種類</td><td><asp:DropDownList ID="ddlDataKind" runat="server">
                    <asp:ListItem Value="" Text="全部" />
                    <asp:ListItem Value="1" Text="收入傳票" />
                    <asp:ListItem Value="2" Text="支出傳票" />
                    <asp:ListItem Value="3" Text="轉帳傳票" />
                </asp:DropDownList></td></tr>
            <tr><td>金額</td><td><asp:DropDownList ID="ddlMoneyType" runat="server">
                    <asp:ListItem Value="" Text="全部" />
                    <asp:ListItem Value="0" Text="調整金額 &gt; 0" />
                    <asp:ListItem Value="1" Text="傳票金額 &gt; 0" />
                </asp:DropDownList></td>
                <td colspan="2"><asp:Button ID="btn_List" runat="server" Text="查詢" />
                    <asp:Button ID="btn_Print" runat="server" Text="匯出Excel" /></td></tr>
        </table>
        <asp:GridView ID="GV" runat="server" />
    </form>
</body>
</html>
