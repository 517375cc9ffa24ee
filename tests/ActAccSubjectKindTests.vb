' ActAccSubjectKind's SQL run through the stand-in.
Module ActAccSubjectKindTests
    Public Sub InsertedRowsComeBackWithNamesAndFilters()
        ' The table is emptied first, so the row counts below depend only on the three inserts.
        Execute("Delete From actAccSubjectKind")
        ActAccSubjectKind.InsertData(Year, "D01", "P01", "5101", "1", "", "", 3)
        ' This insert passes no order number, and the row is expected back with a DBNull order
        ' number.
        ActAccSubjectKind.InsertData(Year, "D02", "", "", "2", "", "")
        ' This row belongs to the previous year, so GetSelectData(Year) must leave it out, which
        ' gives 2 rows.
        ActAccSubjectKind.InsertData(Year - 1, "D02", "P02", "52", "2", "", "")
        Dim dt = ActAccSubjectKind.GetSelectData(Year)
        AreEqual(2, dt.Rows.Count, "rows of the year")
        AreEqual("會計室", dt.Rows(0)("askDepName"), "department name")
        AreEqual("一般行政", dt.Rows(0)("askPlanName"), "plan name of the year")
        AreEqual("辦公費", dt.Rows(0)("askOulName"), "outlay name of the year")
        AreEqual("經常門", dt.Rows(0)("askAccKindName"), "kind name")
        ' The order number column is compared against the Short value 3S.
        AreEqual(3S, dt.Rows(0)("askOrderNo"), "order number")
        Check(dt.Rows(1)("askOrderNo") Is DBNull.Value, "order number 0 is stored as NULL")
        ' A year of 0 is expected to drop the year filter. D02 with kind '2' then matches the rows
        ' of both years, and the raw where text keeps only the earlier year's row, which gives 1.
        AreEqual(1, ActAccSubjectKind.GetSelectData(0, "D02", parAskAccKind:="2", parWhereTxt:=" And askCodeVer < " & Year).Rows.Count, "key and where filters")
        ' There is no year filter and the order text is applied as given. Year then department,
        ' both descending, puts this year's D02 row first.
        Dim sorted = ActAccSubjectKind.GetSelectData(0, parOrderTxt:="askCodeVer DESC, askDepCode DESC")
        AreEqual("D02", sorted.Rows(0)("askDepCode"), "order text")
    End Sub

    Public Sub UpdateFindsTheRowByItsOldKeysAndDeleteRemovesIt()
        Execute("Delete From actAccSubjectKind")
        ActAccSubjectKind.InsertData(Year, "D01", "P01", "5101", "1", "", "")
        ActAccSubjectKind.InsertData(Year, "D02", "P01", "5101", "1", "", "")
        ' The first six arguments are the new values, ending with order number 7. The last five
        ' are the old keys that locate the row to change.
        ActAccSubjectKind.UpdateData(Year, "D03", "P02", "52", "2", 7, Year, "D01", "P01", "5101", "1")
        Dim dt = ActAccSubjectKind.GetSelectData(Year)
        ' The D01 row was rewritten to D03 rather than duplicated, and the D02 row is untouched.
        AreEqual("D02,D03", String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r("askDepCode"))), "old keys changed, other row kept")
        AreEqual("52", dt.Rows(1)("askOulCode"), "new outlay")
        ' Only the D02 row matches all five key parts.
        ActAccSubjectKind.DeleteData(Year, "D02", "P01", "5101", "1")
        AreEqual(1, ActAccSubjectKind.GetSelectData(Year).Rows.Count, "deleted")
        Dim cm As SqlClient.SqlCommand = Nothing, cn As SqlClient.SqlConnection = Nothing, tr As SqlClient.SqlTransaction = Nothing
        ' The three variables come back filled with an open connection, its transaction and a
        ' command.
        MyDBTools.DBSQLTool.CheckConnection(cm, tr, cn)
        ' The insert runs inside the caller's transaction, which stays open until the Commit
        ' below.
        ActAccSubjectKind.InsertData(Year, "D04", "", "", "1", "", "", 0, cm, cn, tr)
        AreEqual(2, ActAccSubjectKind.GetSelectData(Year, parSqlCm:=cm, parSqlCn:=cn, parTrans:=tr).Rows.Count, "read inside the caller's transaction")
        tr.Commit()
        cn.Close()
        ' A fresh read after Commit and Close still sees both rows, so the caller's transaction
        ' committed the insert.
        AreEqual(2, ActAccSubjectKind.GetSelectData(Year).Rows.Count, "caller's transaction still commits")
    End Sub
End Module
