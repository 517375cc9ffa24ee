<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.ZenroVan.Web.FrmActAccSubjectKind" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>會計科目類別設定</title>
    <script type="text/javascript">
        // 查詢: 條件為「欄位=值」,值由伺服器以參數查詢
        function fnCallSearchDialog() {
            var cond = prompt("查詢條件(欄位=值),例: askDepCode=D01", "");
            document.getElementById("txt_WhereTxt").value = cond ? cond : "";
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:Button ID="btn_Add" runat="server" Text="新增" />
            <asp:Button ID="btn_Edit" runat="server" Text="修改" />
            <asp:Button ID="btn_Delete" runat="server" Text="刪除" />
            <asp:Button ID="btn_Save" runat="server" Text="存檔" />
            <asp:Button ID="btn_Cancel" runat="server" Text="取消" />
            <asp:Button ID="btn_Search" runat="server" Text="查詢" />
            <asp:Button ID="btn_Copy" runat="server" Text="匯入上年度" />
            <asp:Button ID="btn_Print" runat="server" Text="列印" OnClientClick="window.print();" />
            <asp:TextBox ID="txt_SearchSql" runat="server" Text="尋找編號" AutoPostBack="true" onfocus="this.value=''" />
            <input type="hidden" id="txt_WhereTxt" runat="server" />
            <input type="hidden" id="txt_OrderTxt" runat="server" />
        </div>
        <table>
            <tr><td>年度</td><td><asp:TextBox ID="txt_askCodeVer" runat="server" /></td></tr>
            <tr><td>部門</td><td><asp:DropDownList ID="ddl_DepName" runat="server" /></td></tr>
            <tr><td>計畫</td><td><asp:DropDownList ID="ddl_PlanName" runat="server" /></td></tr>
            <tr><td>用途別</td><td><asp:DropDownList ID="ddl_OulName" runat="server" /></td></tr>
            <tr><td>會計科目類別</td><td><asp:DropDownList ID="ddl_AccKindName" runat="server" /></td></tr>
            <tr><td>排序</td><td><asp:TextBox ID="txt_askOrderNo" runat="server" /></td></tr>
        </table>
        <div>
            共 <asp:Label ID="lbl_RecordCnt" runat="server" /> 筆,
            每頁筆數 <asp:TextBox ID="txt_PageQty" runat="server" Text="20" AutoPostBack="true" Columns="3" />
        </div>
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true">
            <Columns>
                <asp:ButtonColumn CommandName="Select" Text="選取" ButtonType="LinkButton" />
                <asp:BoundColumn DataField="askCodeVer" HeaderText="年度" SortExpression="askCodeVer" />
                <asp:TemplateColumn HeaderText="部門" SortExpression="askDepCode">
                    <ItemTemplate><asp:Label ID="ctl_askDepCode" runat="server" Text='<%# Eval("askDepName") %>' ToolTip='<%# Eval("askDepCode") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="計畫" SortExpression="askPlanCode">
                    <ItemTemplate><asp:Label ID="ctl_askPlanCode" runat="server" Text='<%# Eval("askPlanName") %>' ToolTip='<%# Eval("askPlanCode") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="用途別" SortExpression="askOulCode">
                    <ItemTemplate><asp:Label ID="ctl_askOulCode" runat="server" Text='<%# Eval("askOulName") %>' ToolTip='<%# Eval("askOulCode") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="會計科目類別" SortExpression="askAccKind">
                    <ItemTemplate><asp:Label ID="ctl_askAccKind" runat="server" Text='<%# Eval("askAccKindName") %>' ToolTip='<%# Eval("askAccKind") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="askOrderNo" HeaderText="排序" SortExpression="askOrderNo" />
                <asp:BoundColumn DataField="askPlanCodePN" HeaderText="計畫PN" SortExpression="askPlanCodePN" />
                <asp:BoundColumn DataField="askOulCodePN" HeaderText="用途別PN" SortExpression="askOulCodePN" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
