Imports System.Text.RegularExpressions
Imports ToolsFun

' The jobs of FrmActAccSubjectKind.aspx, driven over HTTP.
Module FrmActAccSubjectKindTests
    ' Empties the table and inserts rows given as "year,dep,plan,outlay,kind,order".
    Private Sub Reset(ByVal ParamArray rows As String())
        ' Rows are written with raw SQL, so the page is checked against the table alone. The two
        ' '' values fill the columns between kind and order number.
        Execute("Delete From actAccSubjectKind")
        For Each r In rows
            Dim f = r.Split(","c)
            ' Fields are spliced in as text. The year and order number go in unquoted and the
            ' codes quoted, so an empty field, as in "Year,,,,,2", stores ''.
            Execute("Insert Into actAccSubjectKind Values (" & f(0) & ",'" & f(1) & "','" & f(2) & "','" & f(3) & "','" & f(4) & "','',''," & f(5) & ")")
        Next
    End Sub

    Private Function Open() As Browser
        ' Each call makes a new Browser, so each call has its own cookies and session.
        Return New Browser().Open("FrmActAccSubjectKind.aspx")
    End Function

    ' The grid's rows as "first cell|dep|plan|outlay|kind": V for the selected row, else the select
    ' link's text, then the codes that the labels carry in ToolTip.
    Private Function Rows(ByVal b As Browser) As List(Of String)
        ' The pattern matches lazily, so only the DataGrid1 table up to its first closing table
        ' tag is scanned.
        Dim grid = Regex.Match(b.Html, "id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value
        Dim result As New List(Of String)
        For Each row As Match In Regex.Matches(grid, "<tr>(.*?)</tr>", RegexOptions.Singleline)
            ' Header and pager rows carry no ctl_askDepCode label, so only data rows are kept.
            If Not row.Value.Contains("ctl_askDepCode") Then Continue For
            ' Tags are stripped from the first cell, leaving either the select link's text or the
            ' V mark.
            Dim cells As New List(Of String) From {Regex.Replace(Regex.Match(row.Value, "<td>(.*?)</td>").Groups(1).Value, "<[^>]+>", "")}
            For Each key In {"askDepCode", "askPlanCode", "askOulCode", "askAccKind"}
                ' The title group is optional, so a label without a ToolTip yields an empty code.
                ' The all-empty row therefore reads "V||||".
                cells.Add(Regex.Match(row.Value, "ctl_" & key & "_\d+""(?: title=""([^""]*)"")?").Groups(1).Value)
            Next
            result.Add(String.Join("|", cells))
        Next
        Return result
    End Function

    Private Function Count(ByVal where As String) As Integer
        ' The where text is spliced into the SQL as it is given.
        Return CInt(MsDbFun.GetDbVal("Select Count(*) From actAccSubjectKind Where " & where))
    End Function

    Private Function Alerted(ByVal b As Browser, ByVal msg As String) As Boolean
        ' An alert is recognised only by the exact alert('...') script text in the page.
        Return b.Html.Contains("alert('" & msg & "')")
    End Function

    Public Sub OpenListsTheYearAndShowsTheFirstRow()
        ' The Year - 1 row must not be listed, so the record count is 2.
        Reset(Year & ",D01,P01,5101,1,1", Year & ",D02,,,2,2", Year - 1 & ",D03,P01,5101,1,1")
        Dim b = Open()
        AreEqual("2", Regex.Match(b.Html, "id=""lbl_RecordCnt"">(\d+)<").Groups(1).Value, "record count")
        AreEqual("20", b.TextOf("txt_PageQty"), "rows a page")
        For Each list In {"ddl_DepName", "ddl_PlanName", "ddl_OulName", "ddl_AccKindName"}
            ' Each detail list must start with an empty-valued 不區分 option and hold at least one
            ' real entry after it.
            Check(Regex.IsMatch(b.Html, "name=""" & list & """[^>]*>\s*<option[^>]*value="""">不區分</option>") AndAlso b.Options(list).Count > 1, list & " filled, 不區分 first")
        Next
        AreEqual("V|D01|P01|5101|1", Rows(b)(0), "first row marked")
        AreEqual("D01", b.SelectedValue("ddl_DepName"), "detail department")
        ' Plan and outlay values carry a "year:code" form, so the selection reads as Year followed
        ' by ":P01".
        AreEqual(Year & ":P01", b.SelectedValue("ddl_PlanName"), "detail plan")
        AreEqual(Year.ToString(), b.TextOf("txt_askCodeVer"), "detail year")
    End Sub

    Public Sub SelectShowsTheRow()
        Reset(Year & ",D01,P01,5101,1,1", Year & ",D02,P02,52,2,2")
        ' On opening, the first row is marked V and has no select link, so the first 選取 link found
        ' belongs to the second row.
        Dim b = Open().Post(target:=Open().LinkTarget("選取"))
        AreEqual("選取|D01|P01|5101|1,V|D02|P02|52|2", String.Join(",", Rows(b)), "second row marked")
        AreEqual("D02", b.SelectedValue("ddl_DepName"), "detail department")
        AreEqual(Year & ":52", b.SelectedValue("ddl_OulName"), "detail outlay")
        AreEqual("2", b.TextOf("txt_askOrderNo"), "detail order")
    End Sub

    Public Sub PagesAndRowsAPage()
        Reset(Year & ",D01,,,1,1", Year & ",D02,,,1,2", Year & ",D03,,,1,3")
        ' Posting with txt_PageQty as the target mimics the size box posting back on its own.
        Dim b = Open().Post(target:="txt_PageQty", fields:={"txt_PageQty=2"})
        AreEqual(2, Rows(b).Count, "two rows a page")
        ' The pager text is matched in its escaped form. Three rows at two per page leave D03
        ' alone on page two, marked selected.
        b.Post(target:=b.LinkTarget("&gt;"))
        AreEqual("V|D03|||1", String.Join(",", Rows(b)), "second page")
        b.Post(target:=b.LinkTarget("&lt;"))
        AreEqual(2, Rows(b).Count, "back to the first page")
    End Sub

    Public Sub SortAscendingThenDescending()
        Reset(Year & ",D02,,,1,1", Year & ",D01,,,2,2", Year & ",D03,,,1,3")
        Dim b = Open()
        ' After the first click the header text gains ▲, so the second click must find the link by
        ' that new text.
        b.Post(target:=b.LinkTarget("部門"))
        Check(b.Html.Contains(">部門▲<"), "ascending mark")
        AreEqual("D01,D02,D03", String.Join(",", Rows(b).Select(Function(r) r.Split("|"c)(1))), "ascending")
        b.Post(target:=b.LinkTarget("部門▲"))
        Check(b.Html.Contains(">部門▼<"), "descending mark")
        AreEqual("D03,D02,D01", String.Join(",", Rows(b).Select(Function(r) r.Split("|"c)(1))), "descending")
    End Sub

    Public Sub AddSavesAndSelectsTheNewRow()
        Reset(Year & ",D01,P01,5101,1,1")
        Dim b = Open().Post("btn_Add")
        Check(Not b.Html.Contains("name=""btn_Save"" value=""存檔"" disabled"), "save enabled")
        ' The posted fields override what the form would send for these lists and the order box.
        b.Post("btn_Save", fields:={"ddl_DepName=D03", "ddl_PlanName=" & Year & ":P02", "ddl_OulName=" & Year & ":52", "ddl_AccKindName=2", "txt_askOrderNo=5"})
        AreEqual(1, Count("askCodeVer=" & Year & " And askDepCode='D03' And askPlanCode='P02' And askOulCode='52' And askAccKind='2' And askOrderNo=5"), "inserted")
        Check(Not Alerted(b, "找不到該筆資料。"), "no alert")
        Check(Rows(b).Contains("V|D03|P02|52|2"), "new row selected")
        ' Posting empty values for every detail field is expected to save a row whose codes are
        ' all ''.
        b.Post("btn_Add").Post("btn_Save", fields:={"ddl_DepName=", "ddl_PlanName=", "ddl_OulName=", "ddl_AccKindName=", "txt_askOrderNo="})
        AreEqual(1, Count("askDepCode='' And askPlanCode='' And askOulCode='' And askAccKind=''"), "不區分 inserted")
        ' The all-empty row must still be found and selected afterwards, without the not-found
        ' alert.
        Check(Not Alerted(b, "找不到該筆資料。") AndAlso Rows(b).Contains("V||||"), "不區分 row selected")
    End Sub

    Public Sub EditUpdatesTheRowFoundByItsOldKeys()
        Reset(Year & ",D01,P01,5101,1,1", Year & ",D02,P01,5101,1,2")
        Dim b = Open()
        ' Selecting the second row and then pressing Edit puts D02 in edit mode.
        b.Post(target:=b.LinkTarget("選取")).Post("btn_Edit")
        ' ddl_AccKindName is not posted, so the kind keeps the form's current value, 1.
        b.Post("btn_Save", fields:={"ddl_DepName=D03", "ddl_PlanName=" & Year & ":P02", "ddl_OulName=" & Year & ":52", "txt_askOrderNo=9"})
        AreEqual(0, Count("askDepCode='D02'"), "old keys gone")
        ' D01 shares plan, outlay and kind with D02, so only a lookup that includes the department
        ' leaves D01 alone.
        AreEqual(1, Count("askDepCode='D03' And askPlanCode='P02' And askOulCode='52' And askAccKind='1' And askOrderNo=9"), "updated")
        AreEqual(1, Count("askDepCode='D01' And askPlanCode='P01'"), "other row kept")
        Reset()
        ' With an empty table no row is selected, so Edit must alert instead.
        Check(Alerted(Open().Post("btn_Edit"), "請點選一筆資料。"), "edit with no row")
    End Sub

    Public Sub DeleteRemovesTheSelectedRow()
        Reset(Year & ",D01,P01,5101,1,1", Year & ",D02,P01,5101,1,2")
        Dim b = Open()
        b.Post(target:=b.LinkTarget("選取")).Post("btn_Delete")
        AreEqual(0, Count("askDepCode='D02'"), "deleted from the table")
        AreEqual("V|D01|P01|5101|1", String.Join(",", Rows(b)), "gone from the grid")
        Reset()
        ' With no rows, Delete must alert instead of deleting.
        Check(Alerted(Open().Post("btn_Delete"), "無資料可刪除。"), "delete with no row")
    End Sub

    Public Sub CancelSavesNothing()
        Reset(Year & ",D01,P01,5101,1,1")
        ' The department changed during Add must be dropped by Cancel.
        Dim b = Open().Post("btn_Add").Post("btn_Cancel", fields:={"ddl_DepName=D02"})
        AreEqual(1, Count("1=1"), "nothing saved")
        ' In view mode Save carries disabled, and Add's value is followed directly by id, meaning
        ' it has no disabled attribute.
        Check(b.Html.Contains("name=""btn_Save"" value=""存檔"" disabled=""disabled""") AndAlso b.Html.Contains("name=""btn_Add"" value=""新增"" id"), "view mode")
    End Sub

    Public Sub SearchShowsTheMatchingRowsOfTheYear()
        Reset(Year & ",D01,,,1,1", Year & ",D02,,,1,2", Year - 1 & ",D02,,,1,1")
        ' Last year's D02 row must not match, because the search stays within the year.
        Dim b = Open().Post("btn_Search", fields:={"txt_WhereTxt=askDepCode=D02"})
        AreEqual("V|D02|||1", String.Join(",", Rows(b)), "matching rows")
        AreEqual("1", Regex.Match(b.Html, "id=""lbl_RecordCnt"">(\d+)<").Groups(1).Value, "record count")
    End Sub

    Public Sub FindMovesToTheRowOfTheNumber()
        Reset(Year & ",D01,P01,5101,1,1", Year & ",,,,,2")
        ' The box posts back on its own. The year typed in is expected to select the empty-code
        ' row, and the box then shows its prompt text again.
        Dim b = Open().Post(target:="txt_SearchSql", fields:={"txt_SearchSql=" & Year})
        Check(Rows(b).Contains("V||||") AndAlso Not Alerted(b, "找不到該筆資料。"), "row found")
        AreEqual("尋找編號", b.TextOf("txt_SearchSql"), "box reset")
        ' A year with no rows must give the not-found alert.
        b.Post(target:="txt_SearchSql", fields:={"txt_SearchSql=" & Year - 1})
        Check(Alerted(b, "找不到該筆資料。"), "not found")
    End Sub

    Public Sub CopyLastYearOnlyIntoAnEmptyYear()
        ' Only last year's rows exist, so this year is empty and the copy is allowed.
        Reset(Year - 1 & ",D01,P01,5101,1,1", Year - 1 & ",D02,,,2,2")
        Dim b = Open().Post("btn_Copy")
        Check(Alerted(b, "匯入成功。"), "copied")
        AreEqual(2, Count("askCodeVer=" & Year), "rows of the year")
        AreEqual(2, Rows(b).Count, "grid")
        ' One row of this year is kept, so the year is no longer empty and a second copy must be
        ' refused with the count left at 1.
        Execute("Delete From actAccSubjectKind Where askCodeVer=" & Year & " And askDepCode='D02'")
        Check(Alerted(b.Post("btn_Copy"), "本年度資料已存在，無法匯入上年度資料。"), "refused")
        AreEqual(1, Count("askCodeVer=" & Year), "nothing copied")
    End Sub

    Public Sub PrintPrintsThePageInTheBrowser()
        Reset(Year & ",D01,P01,5101,1,1")
        Dim b = Open()
        ' Printing happens in the browser through window.print(). A post of the button must still
        ' render the grid.
        Check(Regex.IsMatch(b.Html, "name=""btn_Print""[^>]*onclick=""window.print\(\);"""), "print button")
        AreEqual(1, Rows(b.Post("btn_Print")).Count, "page still shown")
    End Sub
End Module
