Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports MyDBTools
Imports ToolsFun

' The rules of the helper libraries that the jobs rest on.
Module HelperTests
    Public Sub SetItemsPutsFirstTextOnTopAndShowsCodeOnlyWhenAsked()
        Dim dt As New DataTable
        dt.Columns.Add("Code") : dt.Columns.Add("Name")
        dt.Rows.Add("D01", "會計室") : dt.Rows.Add("D02", "總務處")
        Dim ddl As New DropDownList
        ' The first text becomes an empty-valued top item. The final True puts the code before the
        ' name, as in "D02 總務處".
        ddl.SetItems(dt, "不區分", Nothing, False, True)
        AreEqual(3, ddl.Items.Count, "items")
        AreEqual("", ddl.Items(0).Value, "first value")
        AreEqual("D02 總務處", ddl.Items(2).Text, "text with code")
        ' A second call replaces the items instead of appending them, so the count stays at 3 and
        ' the text loses its code.
        ddl.SetItems(dt, "......", , , False)
        AreEqual(3, ddl.Items.Count, "items are replaced, not added")
        AreEqual("總務處", ddl.Items(2).Text, "text without code")

        WebDDListFun.SetItem(ddl.Items, "D02", Nothing, -1)
        AreEqual("D02", ddl.SelectedValue, "selected by value")
        ' No item has D09, so the index given, -1, is used and nothing is selected.
        WebDDListFun.SetItem(ddl.Items, "D09", Nothing, -1)
        AreEqual(0, ddl.Items.Cast(Of ListItem).Count(Function(i) i.Selected), "unknown value selects the given index, -1")
        ' The top item counts, so D01 sits at index 1.
        AreEqual(1, ddl.Items.FindIdx("D01"), "FindIdx")
    End Sub

    Public Sub AtoiAndDatesReadTheLeadingPart()
        ' atoi reads only the leading digits, so "112:5101" gives 112 and text starting with ">"
        ' gives 0.
        AreEqual(112, StrFun.atoi("112:5101"), "atoi of year:code")
        AreEqual(0, StrFun.atoi(">=4"), "atoi of a non-number")
        ' Month and day are zero-padded. The second argument supplies the day only when the text
        ' has none.
        AreEqual("2024/03/05", WebDateFun.StrToDate("2024/3/5"), "padded date")
        AreEqual("2024/03/31", WebDateFun.StrToDate("2024/3", 31), "day stands in")
        AreEqual("2024/03/05", WebDateFun.StrToDate("2024/3/5", 31), "day of the text kept")
        ' The ROC year is the western year minus 1911, so 2024 gives 113. A range whose dates are
        ' both in 2024 gives the same year, and Nothing gives today's.
        AreEqual(113, WebDateFun.GetWorkCYear("2024/3/5"), "ROC year of a date")
        AreEqual(113, WebDateFun.GetWorkCYear("2024/1/1,2024/12/31"), "ROC year of a range")
        AreEqual(Today.Year - 1911, WebDateFun.GetWorkCYear(Nothing), "ROC year of today")
    End Sub

    Public Sub CheckConnectionOpensOnceAndARollbackLeavesNothing()
        Dim cm As SqlCommand = Nothing, trans As SqlTransaction = Nothing, cn As SqlConnection = Nothing
        Execute("Delete From actAccSubjectKind")
        ' With the command Nothing, CheckConnection opens the connection, starts a transaction,
        ' binds it to the command and returns True.
        Check(DBSQLTool.CheckConnection(cm, trans, cn), "opens when the command is Nothing")
        Check(cn.State = ConnectionState.Open AndAlso cm.Transaction Is trans, "connection, transaction and command")
        UI.ZenroVan.Web.ActAccSubjectKind.InsertData(Year, "D01", "P01", "5101", "1", "", "", 0, cm, cn, trans)
        Dim params As New DBBaseTool.ParameterCollection
        params.Add(New SqlParameter("@x", 1))
        ' On an already open command it returns False and only sets the SQL text and parameters.
        Check(Not DBSQLTool.CheckConnection(cm, trans, cn, params, "Select @x"), "an open command is only filled")
        AreEqual("Select @x", cm.CommandText, "sql on the given command")
        AreEqual(1, CInt(DBSQLTool.GetDBVal(cm)), "parameters on the given command")
        ' The count runs through the transaction's command, so the uncommitted insert is visible.
        AreEqual(1, CInt(MsDbFun.GetDbVal("Select Count(*) From actAccSubjectKind", cm, cn, trans)), "seen inside the transaction")
        ' Rolling back removes the insert, so a fresh count afterwards is 0.
        trans.Rollback()
        cn.Close()
        AreEqual(0, CInt(MsDbFun.GetDbVal("Select Count(*) From actAccSubjectKind")), "nothing after rollback")
    End Sub

    Public Sub BadStatementRaisesTheServersText()
        Try
            MsDbFun.GetDbVal("Select nosuchcolumn From actAccSubjectKind")
            Check(False, "no exception")
        Catch ex As SqlException
            ' The exception must carry the server's message, which names the bad column.
            Check(ex.Message.Contains("nosuchcolumn"), "message: " & ex.Message)
        End Try
    End Sub

    Public Sub MenuTableRefusesAPageItDoesNotGrant()
        ' Deleting the page's menu row withdraws access. Finally puts the row back so later tests
        ' can open the page.
        Execute("Delete From sysMenu Where mnuID = 'FrmUnPassData'")
        Try
            Dim b = New Browser().Open("FrmUnPassData.aspx")
            AreEqual(403, b.Status, "status")
            ' The refusal must declare UTF-8 so its Chinese text is read correctly.
            AreEqual("text/html; charset=utf-8", b.Headers("Content-Type"), "a browser reads the refusal as UTF-8")
            Check(b.Html.Contains("無此作業權限") AndAlso Not b.Html.Contains("btn_List"), "refused and runs no further")
        Finally
            Execute("Insert Into sysMenu Values ('FrmUnPassData', '未審核傳票查詢')")
        End Try
        ' With the menu row restored, the page must open again with status 200.
        AreEqual(200, New Browser().Open("FrmUnPassData.aspx").Status, "granted page opens")
    End Sub
End Module
