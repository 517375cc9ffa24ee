Imports System.Text.RegularExpressions
Imports ToolsFun

' The jobs of FrmUnPassData.aspx over HTTP, and the SQL builders of the page.
Module FrmUnPassDataTests
    ' A001: this year's outlay, voucher amount; A002: last year's outlay, adjusted amount; A003 is
    ' approved and B001 is of last year: neither is ever listed.
    Private Sub Vouchers()
        Execute("Delete From actVisa")
        Execute("Delete From actMain")
        ' The ninth value is the voucher amount and the last value marks approval. A003 is 'Y' and
        ' excluded, while 'N' and NULL both count as unapproved.
        Execute("Insert Into actMain Values (" & Year & ",'A001','2','支字001','D01','D01','U01','購買文具',100,NULL)," &
                "(" & Year & ",'A002','3','轉字002','D02','D02','U02','以前年度設備',0,'N')," &
                "(" & Year & ",'A003','2','支字003','D01','D01','U01','已審核',30,'Y')," &
                "(" & Year - 1 & ",'B001','2','支字009','D01','D01','U01','去年',10,NULL)")
        ' The eighth value is the outlay's year, and Year - 1 makes A002's outlay an earlier-year
        ' one. Its last value, 50, is the adjusted amount.
        Execute("Insert Into actVisa Values (" & Year & ",'A001','1','1','D01','P0101','5101'," & Year & ",0)," &
                "(" & Year & ",'A002','2','2','D02','P0101','5101'," & Year - 1 & ",50)," &
                "(" & Year & ",'A003','1','1','D01','P02','52'," & Year & ",0)," &
                "(" & Year - 1 & ",'B001','1','1','D01','P01','5101'," & Year - 1 & ",0)")
    End Sub

    Private Function Listed(ByVal b As Browser) As String
        ' Voucher numbers are read from cells holding exactly A or B followed by three digits.
        Return String.Join(",", Regex.Matches(b.Html, "<td>([AB]\d{3})</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Function

    Private Function List(ByVal ParamArray fields As String()) As String
        ' Every listing opens a new session, so filters never carry over from one call to the
        ' next.
        Return Listed(New Browser().Open("FrmUnPassData.aspx").Post("btn_List", fields:=fields))
    End Function

    Public Sub OpenFillsTheLists()
        Vouchers()
        Dim b = New Browser().Open("FrmUnPassData.aspx")
        ' Index 3 of the plan list is the first real plan, after the empty entry and the A and B
        ' choices.
        AreEqual(Year & ":P01,1,2", String.Join(",", {b.Options("ctl_acvPlanCode")(3), b.Options("ctl_acvBgtSourceCode")(1), b.Options("ctl_acvBgtSourceCode")(2)}), "plans and sources of the year")
        AreEqual(",A,B", String.Join(",", b.Options("ctl_acvPlanCode").Take(3)), "first entries of the plan list")
        Check(Not b.Options("ctl_acvPlanCode").Contains(Year & ":P09"), "stopped plan left out")
        Check(b.Options("ctl_acvPlanCode").Contains(Year - 1 & ":P0101"), "earlier-year plan from the vouchers")
        Check(b.Options("ctl_acvOutlayCode").Contains(Year & ":52") AndAlso b.Options("ctl_acvOutlayCode").Contains("5101"), "outlays of the year and earlier-year outlays")
        ' A second visa with the earlier-year outlay 5101 must not make 5101 appear twice.
        Execute("Insert Into actVisa Values (" & Year & ",'A001','1','1','D01','P0101','5101'," & Year - 1 & ",0)")
        Dim outlays = New Browser().Open("FrmUnPassData.aspx").Options("ctl_acvOutlayCode")
        AreEqual(outlays.Distinct().Count(), outlays.Count, "earlier-year outlay of two visas listed once")
        For Each l In {"ctl_AcvAccKind", "ctl_acvBgtDepCode", "ctl_acmWorkUnitNo"}
            Check(b.Options(l)(0) = "" AndAlso b.Options(l).Count > 2, l & " filled")
        Next
    End Sub

    Public Sub ListShowsTheUnapprovedVouchersThatMatch()
        Vouchers()
        AreEqual("A001,A002", List(), "no filter")
        AreEqual("A002", List("ctl_acvBgtDepCode=D02", "ctl_acmMemo=設備"), "filters")
        AreEqual("", List("ctl_acmWordNum=不存在"), "no match")
        Dim listing = New Browser().Open("FrmUnPassData.aspx"), export = New Browser().Open("FrmUnPassData.aspx")
        ' Renaming actVisa makes the page's queries fail. Finally restores the table even when an
        ' assertion throws.
        Execute("Alter Table actVisa Rename To actVisaOff")
        Try
            ' Both pages were opened before the rename, so only these posts meet the missing
            ' table.
            AreEqual(500, listing.Post("btn_List").Status, "database error shown as an error")
            Check(Not export.Post("btn_Print").Headers("Content-Type").StartsWith("application/vnd.ms-excel"), "no file exported on a database error")
        Finally
            Execute("Alter Table actVisaOff Rename To actVisa")
        End Try
    End Sub

    Public Sub PlanOptionsAndMoneyTypes()
        Vouchers()
        AreEqual("A001", List("ctl_acvPlanCode=A"), "outlays of the voucher year")
        AreEqual("A002", List("ctl_acvPlanCode=B"), "outlays of earlier years")
        ' A "year:plan" value also matches its sub-plans, so P0101 under P01 brings in A002.
        AreEqual("A001,A002", List("ctl_acvPlanCode=" & Year & ":P01"), "plan and its sub-plans")
        ' With money type 0 only A002, the one voucher with an adjusted amount, is expected. With
        ' type 1 only A001 is expected, since A002's voucher amount is 0.
        AreEqual("A002", List("ctl_acvPlanCode=B", "ddlMoneyType=0"), "adjusted amount")
        AreEqual("A001", List("ddlMoneyType=1"), "voucher amount")
    End Sub

    Public Sub ExportSendsTheSameRowsAsExcel()
        Vouchers()
        ' Export with the voucher amount must send the same single row that the listing shows.
        Dim b = New Browser().Open("FrmUnPassData.aspx").Post("btn_Print", fields:={"ddlMoneyType=1"})
        Check(b.Headers("Content-Type").StartsWith("application/vnd.ms-excel"), "content type")
        Check(b.Headers("Content-Disposition").Contains("UnPassData.xls"), "file name")
        AreEqual("A001", Listed(b), "rows")
        Check(b.Html.Contains("<th>傳票號碼</th>") AndAlso Not b.Html.Contains("<form"), "only the table")
    End Sub

    Public Sub LastCodeSqlGetFlagBranches()
        Vouchers()
        ' The first column of every row is sorted and joined with commas, so the comparison does
        ' not depend on row order.
        Dim codes = Function(sql As String) String.Join(",", MsDbFun.GetDbTable(sql).Rows.Cast(Of DataRow).Select(Function(r) r(0)).OrderBy(Function(c) c))
        ' GetFlag 1 gives only the leaf codes of the earlier-year plans on this year's vouchers.
        ' GetFlag 2 adds their parents, such as P01 for P0101.
        AreEqual(Year - 1 & ":P0101", codes(UI.ZenroVan.Web.FrmUnPassData.GetLastPlanCodeSQL(Year, GetFlag:=1)), "plan leaves")
        AreEqual(Year - 1 & ":P01," & Year - 1 & ":P0101", codes(UI.ZenroVan.Web.FrmUnPassData.GetLastPlanCodeSQL(Year, GetFlag:=2)), "plans and parents")
        AreEqual("5101", codes(UI.ZenroVan.Web.FrmUnPassData.GetLastOulCodeSQL(Year, SelectField:=" A.oulOutlayCode as Code", GetFlag:=1)), "outlay leaves")
        AreEqual("51,5101", codes(UI.ZenroVan.Web.FrmUnPassData.GetLastOulCodeSQL(Year, SelectField:=" A.oulOutlayCode as Code", GetFlag:=2)), "outlays and parents")
        ' Last year's vouchers carry no outlays of an earlier year, so the result is empty.
        AreEqual("", codes(UI.ZenroVan.Web.FrmUnPassData.GetLastPlanCodeSQL(Year - 1, GetFlag:=2)), "no earlier-year outlays last year")
    End Sub
End Module
