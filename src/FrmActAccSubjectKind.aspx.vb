Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyWebTools
Imports InformationSecurityDefense
Imports ToolsFun
Imports DB.sysMenu.DAT
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT
''' <summary>
''' Code-behind page that maintains ActAccSubjectKind rows for the session's default year, with a
''' paged and sortable grid, detail controls, add/edit/delete/search handlers and an import of the
''' previous year's rows. The workflow mode is kept in ViewState("strWorkStatus") ("add", "edit",
''' "search", "save", "cancel", "Delete", "Print" or empty). Page_PreRender reads that mode after
''' all event handlers have run and decides whether to rebind the grid and refresh the detail
''' controls.
''' </summary>
Public Class FrmActAccSubjectKind
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set by BindGrid1Data so that DataGrid1.DataBind runs once in Page_PreRender, after every
    ''' event handler has had the chance to change the data source, page or sort; PreRender resets
    ''' it.
    ''' </summary>
    Private BindFlag As Boolean = False
    ''' <summary>
    ''' Key of a row just inserted, stored by btn_Save_Click in the add branch and read by
    ''' Page_PreRender in the same request; a non-zero value makes PreRender call MoveToCurrentData
    ''' so the grid jumps to the new row. These fields are not kept in ViewState, so they only live
    ''' for one request.
    ''' </summary>
    Private intAddaskCodeVer As Integer
    Private strAddaskDepCode As String
    Private strAddaskPlanCode As String
    Private strAddaskOulCode As String
    Private strAddaskAccKind As String
    Private strAddaskPlanCodePN As String
    Private strAddaskOulCodePN As String
    ''' <summary>
    ''' Working year for every query, insert, update and delete on this page; refreshed from the
    ''' session on each load.
    ''' </summary>
    Private intDefYear As Integer

    ''' <summary>
    ''' Checks menu rights first, then initialises only on the first request. The dropdowns are
    ''' filled after BindGrid1Data but before PreRender binds the grid and calls ShowGridSelectData,
    ''' so their items exist when a row's codes are selected in them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '放置使用者程式碼以初始化網頁
        sysMenuBZ.CheckMenuID(Nothing, -1, sysMenuBZ.AutoExitType.HavRight)
        ' The session value is converted implicitly to Integer, so a missing entry becomes 0.
        intDefYear = Session("Default_Year")
        If IsPostBack = False Then
            ' Shows two confirm dialogs in a row; returning false from either one stops the
            ' postback, so the delete runs only when both are accepted.
            btn_Delete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            btn_Search.Attributes.Add("onclick", "fnCallSearchDialog();")
            BindGrid1Data()
            BtnSaveStatus()


            LoadDDLAccKindData()
            LoadDDLDepData()
            LoadDDLPlanData()
            LoadDDLOulData()
        End If
    End Sub

    ''' <summary>
    ''' Runs after all event handlers and uses ViewState("strWorkStatus") to choose between
    ''' reloading for a search, refreshing the detail of the selected row, or leaving the user's
    ''' input alone in add/edit mode.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles MyBase.PreRender
        '放置使用者程式碼以初始化網頁
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If
        ' Search mode: reload with the hidden where/order fields, select the clamped row and show
        ' its detail, then clear the mode so later postbacks act as browse.
        If ViewState("strWorkStatus") = "search" Then
            BindGrid1Data()
            ViewState("strWorkStatus") = ""

            ' Binds directly because the BindFlag check above has already run in this request.
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                ' Text "V" in the first cell is the visual marker of the selected row.
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                Dim strDepCode As String = ""
                Dim strPlanCode As String = ""
                Dim strOulCode As String = ""
                Dim strAccKind As String = ""

                ' The row's key is read from the ToolTips of the template labels; a label that is
                ' not found leaves its part of the key as "".
                With DataGrid1.Items(DataGrid1.SelectedIndex)
                    Dim label As Label
                    label = .FindControl("ctl_askAccKind")
                    If Not label Is Nothing Then
                        strAccKind = label.ToolTip
                    End If
                    label = .FindControl("ctl_askDepCode")
                    If Not label Is Nothing Then
                        strDepCode = label.ToolTip
                    End If
                    label = .FindControl("ctl_askPlanCode")
                    If Not label Is Nothing Then
                        strPlanCode = label.ToolTip
                    End If
                    label = .FindControl("ctl_askOulCode")
                    If Not label Is Nothing Then
                        strOulCode = label.ToolTip
                    End If
                    ' The year passed here is not used for filtering, because LoadGrid1Data always
                    ' queries intDefYear; only the first matching row is shown.
                    GetCurrentData(intDefYear, strDepCode, strPlanCode, strOulCode, strAccKind, "", "")
                End With
            End If
        Else
            ' Browse-type modes (empty, "save", "cancel", "Delete", "Print") refresh the detail
            ' controls from the grid. In add or edit mode the user's typed values must not be
            ' overwritten.
            If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
                '以判斷模式開始作不同處理
                If DataGrid1.Items.Count > 0 Then
                    CheckGrid1IndexValide()
                    ' A non-zero value means an insert just succeeded, so the grid is moved to the
                    ' page holding the new row instead of keeping the old selection.
                    If intAddaskCodeVer <> 0 Then
                        MoveToCurrentData(intAddaskCodeVer, Me.strAddaskDepCode, Me.strAddaskPlanCode, strAddaskOulCode, strAddaskAccKind)
                        ' Cleared so that the jump happens only once.
                        intAddaskCodeVer = 0
                    Else
                        Dim strDepCode As String = ""
                        Dim strPlanCode As String = ""
                        Dim strOulCode As String = ""
                        Dim strAccKind As String = ""

                        With DataGrid1.Items(DataGrid1.SelectedIndex)
                            Dim label As Label
                            label = .FindControl("ctl_askAccKind")
                            If Not label Is Nothing Then
                                strAccKind = label.ToolTip
                            End If
                            label = .FindControl("ctl_askDepCode")
                            If Not label Is Nothing Then
                                strDepCode = label.ToolTip
                            End If
                            label = .FindControl("ctl_askPlanCode")
                            If Not label Is Nothing Then
                                strPlanCode = label.ToolTip
                            End If
                            label = .FindControl("ctl_askOulCode")
                            If Not label Is Nothing Then
                                strOulCode = label.ToolTip
                            End If

                            GetCurrentData(intDefYear, strDepCode, strPlanCode, strOulCode, strAccKind, "", "")
                        End With

                    End If
                    ' Placed after MoveToCurrentData, which may rebind the grid and change
                    ' SelectedIndex, so the marker lands on the row that is actually selected.
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                Else
                    ' With no rows there is nothing to show, so the detail controls are emptied.
                    TxtClear()
                End If
                ' Modes such as "save", "cancel" and "Delete" apply to one postback only.
                ViewState("strWorkStatus") = ""
            Else
                ' In add/edit mode only the selection marker is restored; the grid is not rebound
                ' and the detail controls are left as typed.
                If DataGrid1.Items.Count > 0 Then
                    CheckGrid1IndexValide()
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                End If
            End If
        End If

        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then CheckBtnFun()

    End Sub

#Region "DropDownList取資料及設定"
    ''' <summary>
    ''' Each list gets a "不區分" placeholder item. The item values must use the same code formats that
    ''' ShowGridSelectData later selects by.
    ''' </summary>
    Private Sub LoadDDLAccKindData()
        WebDDListFun.SetItems(
            ddl_AccKindName,
            BasicDataDT.GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing),
            "不區分", Nothing, False, True)
    End Sub

    Private Sub LoadDDLDepData()
        WebDDListFun.SetItems(
            ddl_DepName,
            BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing),
            "不區分", Nothing, False, True)
    End Sub

    ''' <summary>
    ''' The ":" argument is the separator of the "year:plan" item values that ShowGridSelectData
    ''' builds from askCodeVer and askPlanCode.
    ''' </summary>
    Private Sub LoadDDLPlanData()
        WebDDListFun.SetItems(
            ddl_PlanName,
            BaseCodeDT.GetDepPlanDT(Nothing, intDefYear,
                                    Nothing,
                                    Nothing,
                                    Nothing,
                                    "1", ":", False, 2,
                                    Nothing, Nothing, False, False),
            "不區分", Nothing, False, True)
    End Sub

    ''' <summary>
    ''' The select text builds values of the form codeVer:outlayCode, with DISTINCT giving one item
    ''' per pair, and display names of the form code plus three spaces plus name; btn_Save_Click and
    ''' the update methods strip the part up to ":" again.
    ''' </summary>
    Private Sub LoadDDLOulData()
        WebDDListFun.SetItems(
            ddl_OulName,
            BaseCodeDT.GetDepPlanOutlayDT(
                       " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ",
                       intDefYear, Nothing, Nothing, Nothing, Nothing, Nothing, ":", True, Nothing, Nothing, Nothing),
            "不區分", Nothing, False, False)

    End Sub

#End Region

#Region "處理DataGrid Index"
    ''' <summary>
    ''' Clamps SelectedIndex into 0..Items.Count-1. For example, with 5 items an index of 7 becomes
    ''' 4 and -1 becomes 0. Every caller first checks that Items.Count &gt; 0, because an empty grid
    ''' would otherwise give -1.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()

        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If

    End Sub

#End Region

    Private Sub CheckBtnFun()
    End Sub

    '顯示詳細資料
    Private Sub GetCurrentData(Optional ByVal paraskCodeVer As Integer = 0, _
            Optional ByVal paraskDepCode As String = Nothing, _
            Optional ByVal paraskPlanCode As String = Nothing, _
            Optional ByVal paraskOulCode As String = Nothing, _
            Optional ByVal paraskAccKind As String = Nothing, _
            Optional ByVal paraskPlanCodePN As String = Nothing, _
            Optional ByVal paraskOulCodePN As String = Nothing, _
            Optional ByVal parSelectTxt As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, _
            Optional ByVal parOrderTxt As String = Nothing, _
            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
            )
        ' Loads rows filtered by the given key values and shows only the first one; when nothing
        ' matches, the detail controls keep their previous values.
        Dim objDT As DataTable
        objDT = LoadGrid1Data _
            (paraskCodeVer, paraskDepCode, paraskPlanCode, paraskOulCode, paraskAccKind, paraskPlanCodePN, paraskOulCodePN,
             parSelectTxt:=parSelectTxt, parWhereTxt:=parWhereTxt,
             parOrderTxt:=parOrderTxt, parSqlCm:=parSqlCm, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
        With objDT
            If .Rows.Count > 0 Then
                Call ShowGridSelectData(.Rows(0))
            End If
            ' The table is only needed to fill the controls, so it is disposed here.
            .Dispose()
        End With

    End Sub

    '將DataGrid定位至某筆資料(與DB資料對應)
    Private Sub MoveToCurrentData(Optional ByVal paraskCodeVer As Integer = 0, _
        Optional ByVal paraskDepCode As String = Nothing, _
        Optional ByVal paraskPlanCode As String = Nothing, _
        Optional ByVal paraskOulCode As String = Nothing, _
        Optional ByVal paraskAccKind As String = Nothing, _
        Optional ByVal parSelectTxt As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing, _
        Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
        Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
        Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
        )
        ' Loads every row of the working year, filtered only by the where/order texts, and scans
        ' it for a full key match. The page and the index on that page are derived from the row
        ' position; for example, with PageSize 20, row 45 gives page 45\20 = 2 and index 45 Mod 20
        ' = 5.
        Dim objDT As DataTable
        objDT = LoadGrid1Data(, , , , Nothing, Nothing, Nothing, _
            parSelectTxt:=parSelectTxt, parWhereTxt:=parWhereTxt, _
            parOrderTxt:=parOrderTxt, parSqlCm:=parSqlCm, parSqlCn:=parSqlCn, parSqlTrans:=parSqlTrans)
        With objDT
            Dim intI As Integer
            If .Rows.Count > 0 Then
                For intI = 0 To .Rows.Count - 1
                    ' Rows whose askCodeVer is not positive never count as a match.
                    If .Rows(intI)("askCodeVer") > 0 Then
                        If .Rows(intI)("askCodeVer") = paraskCodeVer _
                            And .Rows(intI)("askDepCode") = paraskDepCode _
                            And .Rows(intI)("askPlanCode") = paraskPlanCode _
                            And .Rows(intI)("askOulCode") = paraskOulCode _
                            And .Rows(intI)("askAccKind") = paraskAccKind _
                            Then
                            ' Sets the data source, page and index and binds at once, so PreRender
                            ' marks the row that was found.
                            DataGrid1.DataSource = objDT
                            DataGrid1.SelectedIndex = intI Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = intI \ DataGrid1.PageSize

                            DataGrid1.DataBind()

                            Call ShowGridSelectData(.Rows(intI))
                            Exit For
                        End If
                    End If
                    ' Reached only when the last row did not match, because a match leaves the
                    ' loop before this test; an empty table shows no message.
                    If intI = .Rows.Count - 1 Then
                        WebMsgFun.Show("找不到該筆資料。")
                    End If
                Next
            End If
            ' Disposed even after it was set as the grid's data source, because DataBind has
            ' already read it.
            .Dispose()
        End With
    End Sub

    '顯示所選資料
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        ' Appending "" turns a DBNull column into an empty string before it reaches the text box.
        txt_askCodeVer.Text = parRow("askCodeVer") & ""
        ' Each list is reset first, so an empty code in the row leaves nothing selected instead of
        ' the previous row's value.
        ddl_DepName.SelectedIndex = -1
        If (parRow("askDepCode") & "") <> "" Then
            WebDDListFun.SetItem(ddl_DepName.Items, (parRow("askDepCode") & ""), Nothing, -1)
        End If
        'ddl_PlanName 以「年度:計畫」值選取
        ddl_PlanName.SelectedIndex = -1
        If parRow("askPlanCode") & "" <> "" Then
            WebDDListFun.SetItem(ddl_PlanName.Items,
                                 parRow("askCodeVer") & ":" & parRow("askPlanCode") & "", Nothing, -1)
        End If

        ddl_OulName.SelectedIndex = -1
        If (parRow("askOulCode") & "") <> "" Then
            ' Outlay items use the same "year:code" value format as plan items.
            WebDDListFun.SetItem(ddl_OulName.Items,
                                 parRow("askCodeVer") & ":" & parRow("askOulCode") & "", Nothing, -1)
        End If
        ddl_AccKindName.SelectedIndex = -1
        If (parRow("askAccKind") & "") <> "" Then
            WebDDListFun.SetItem(ddl_AccKindName.Items, (parRow("askAccKind") & ""), Nothing, -1)
        End If
        txt_askOrderNo.Text = parRow("askOrderNo") & ""
    End Sub


    '按鈕狀態設定
    Private Sub BtnAddStatus()
        ' Switches to edit mode: the action buttons are disabled, Save/Cancel are enabled and the
        ' detail controls are unlocked. GetCurrentIndex saves the page and row, which
        ' DataGrid1_SelectedIndexChanged uses to pin the selection while editing.
        btn_Add.Enabled = False
        btn_Edit.Enabled = False
        btn_Delete.Enabled = False
        btn_Save.Enabled = True
        btn_Cancel.Enabled = True
        btn_Search.Enabled = False
        btn_Print.Enabled = False

        txt_askCodeVer.Enabled = True
        ddl_DepName.Enabled = True
        ddl_PlanName.Enabled = True
        ddl_OulName.Enabled = True
        ddl_AccKindName.Enabled = True
        txt_askOrderNo.Enabled = True

        GetCurrentIndex()

    End Sub

    ''' <summary>
    ''' Browse mode: the inverse of BtnAddStatus, with the detail controls locked so that they only
    ''' display the selected row.
    ''' </summary>
    Private Sub BtnSaveStatus()
        btn_Add.Enabled = True
        btn_Edit.Enabled = True
        btn_Delete.Enabled = True
        btn_Save.Enabled = False
        btn_Cancel.Enabled = False
        btn_Search.Enabled = True
        btn_Print.Enabled = True

        txt_askCodeVer.Enabled = False
        ddl_DepName.Enabled = False
        ddl_PlanName.Enabled = False
        ddl_OulName.Enabled = False
        ddl_AccKindName.Enabled = False
        txt_askOrderNo.Enabled = False
    End Sub

    '將textbox值清空
    Private Sub TxtClear(Optional parReSetFlag As Boolean = False)
        ' True when starting an add, so that the year box is prefilled with the working year.
        If parReSetFlag Then
            txt_askCodeVer.Text = intDefYear
        Else
            txt_askCodeVer.Text = ""
        End If

        ddl_DepName.SelectedIndex = -1
        ddl_PlanName.SelectedIndex = -1
        ddl_OulName.SelectedIndex = -1
        ddl_AccKindName.SelectedIndex = -1
        txt_askOrderNo.Text = ""

    End Sub

#Region "增修刪存查列印"
    ''' <summary>
    ''' The mode is set before DisableGrid1LinkBtn runs because that method enables or disables the
    ''' row link buttons according to the current mode.
    ''' </summary>
    Private Sub btn_Add_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Add.Click
        ViewState("strWorkStatus") = "add"
        TxtClear(True)
        GetCurrentIndex()
        DisableGrid1LinkBtn()
        BtnAddStatus()
    End Sub

    Private Sub btn_Edit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Edit.Click
        DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            ' Both bounds are checked because SelectedIndex may be -1 or point past a page that
            ' became shorter.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgBox.Show("請點選一筆資料。")
            Else
                ViewState("strWorkStatus") = "edit"
                BtnAddStatus()
            End If
        Else
            WebMsgBox.Show("請點選一筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' The "cancel" mode makes PreRender reload the selected row into the detail controls, which
    ''' discards the typed values.
    ''' </summary>
    Private Sub btn_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Cancel.Click
        ViewState("strWorkStatus") = "cancel"
        DisableGrid1LinkBtn()

        '重新顯示grid資料
        BindGrid1Data()

        BtnSaveStatus()

    End Sub

    ''' <summary>
    ''' Saves in edit or add mode. On a failed write ("N") it exits without changing the mode or the
    ''' buttons, so the user can correct the input and save again.
    ''' </summary>
    Private Sub btn_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Save.Click
        DisableGrid1LinkBtn()
        Dim strRet As String
        Dim strMsg As String
        strMsg = CheckAllInputData()
        ' CheckAllInputData returns "OK" to continue; any other string is shown as the message.
        If strMsg = "OK" Then
            If ViewState("strWorkStatus") = "edit" Then
                strRet = UpdateEditData()
                If strRet = "N" Then
                    Exit Sub
                End If

            ElseIf ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then
                    Exit Sub
                End If
                ' The new row's key is kept for PreRender. Mid after the first ":" strips the year
                ' from the dropdown values; for example, "Y:P01" gives InStr = 2 and Mid from 3
                ' returns "P01", while a value without ":" has InStr 0 and is returned whole.
                intAddaskCodeVer = intDefYear
                strAddaskDepCode = ddl_DepName.SelectedValue
                strAddaskPlanCode = Mid(ddl_PlanName.SelectedValue, InStr(ddl_PlanName.SelectedValue, ":") + 1)
                strAddaskOulCode = Mid(ddl_OulName.SelectedValue, InStr(ddl_OulName.SelectedValue, ":") + 1)
                strAddaskAccKind = ddl_AccKindName.SelectedValue
                ' Resets the page and selection before rebinding; MoveToCurrentData later moves
                ' them to the new row.
                ClearGrid1Index()

            End If
            ' "save" is a browse-type mode, so PreRender refreshes the detail and then clears it.
            ViewState("strWorkStatus") = "save"
            BindGrid1Data()

            BtnSaveStatus()

        Else
            WebMsgBox.Show(strMsg)
        End If
    End Sub

    Private Sub btn_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Delete.Click
        If DataGrid1.Items.Count > 0 Then
            ViewState("strWorkStatus") = "Delete"
            UpdateDeleteData()
            ' If the only row on a later page is deleted, that page no longer exists, so the grid
            ' steps back one page; for example, page 3 with one item goes to page 2.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            '重新顯示grid資料
            BindGrid1Data()
            ViewState("strWorkStatus") = ""
        Else
            WebMsgBox.Show("無資料可刪除。")
        End If
    End Sub

    ''' <summary>
    ''' The search itself runs in Page_PreRender's "search" branch; this handler only resets to the
    ''' first page with no selection.
    ''' </summary>
    Private Sub btn_Search_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Search.Click
        ViewState("strWorkStatus") = "search"
        ClearGrid1Index()
    End Sub


    ''' <summary>
    ''' Only records the mode, which PreRender treats as browse.
    ''' </summary>
    Private Sub btn_Print_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Print.Click
        ViewState("strWorkStatus") = "Print"
    End Sub

#End Region

#Region "增修刪及取資料sql設定"

    ''' <summary>
    ''' The optional parameters are not used; the data always comes from the working year filtered
    ''' by the hidden where/order fields. The grid is bound later in PreRender through BindFlag.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal paraskCodeVer As Integer = 0, _
                Optional ByVal paraskDepCode As String = Nothing, _
                Optional ByVal paraskPlanCode As String = Nothing, _
                Optional ByVal paraskOulCode As String = Nothing, _
                Optional ByVal paraskAccKind As String = Nothing, _
                Optional ByVal paraskPlanCodePN As String = Nothing, _
                Optional ByVal paraskOulCodePN As String = Nothing, _
                Optional ByVal parSelectTxt As String = Nothing, _
                Optional ByVal parWhereTxt As String = Nothing, _
                Optional ByVal parOrderTxt As String = Nothing, _
                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                )
        Dim UserCodeVer As Integer = 0
        Dim WhereTxt As String
        Dim strOrderTxt As String
        ' The where and order texts come from client-side hidden fields and are HTML-encoded
        ' before LoadGrid1Data parses them.
        WhereTxt = Defense_XSS.XSSHtmlEncode(txt_WhereTxt.Value, 0)
        strOrderTxt = Defense_XSS.XSSHtmlEncode(txt_OrderTxt.Value, 0)
        Dim dtblist As DataTable
        dtblist = LoadGrid1Data(UserCodeVer, _
            parWhereTxt:=WhereTxt, parOrderTxt:=strOrderTxt)
        DataGrid1.DataSource = dtblist
        ' Commas are stripped so that "1,000" reads as 1000. An empty, non-numeric or non-positive
        ' value (Val gives 0) falls back to 20 rows per page.
        If Val(Replace(txt_PageQty.Text, ",", "")) <= 0 Then
            txt_PageQty.Text = 20
        End If
        DataGrid1.PageSize = Val(Replace(txt_PageQty.Text, ",", ""))

        ' Clamps the page to the last page that exists. For example, 45 rows with PageSize 20
        ' gives a last page of 44\20 = 2. With 0 rows, (-1)\20 truncates to 0.
        If DataGrid1.CurrentPageIndex > (dtblist.Rows.Count - 1) \ DataGrid1.PageSize Then
            DataGrid1.CurrentPageIndex = (dtblist.Rows.Count - 1) \ DataGrid1.PageSize
        End If
        lbl_RecordCnt.Text = dtblist.Rows.Count
        BindFlag = True
    End Sub


    '載入資料
    Private Function LoadGrid1Data(Optional ByVal paraskCodeVer As Integer = 0, _
                    Optional ByVal paraskDepCode As String = Nothing, _
                    Optional ByVal paraskPlanCode As String = Nothing, _
                    Optional ByVal paraskOulCode As String = Nothing, _
                    Optional ByVal paraskAccKind As String = Nothing, _
                    Optional ByVal paraskPlanCodePN As String = Nothing, _
                    Optional ByVal paraskOulCodePN As String = Nothing, _
                    Optional ByVal parSelectTxt As String = Nothing, _
                    Optional ByVal parWhereTxt As String = Nothing, _
                    Optional ByVal parOrderTxt As String = Nothing, _
                    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                    Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                    Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                    ) As DataTable

        ' Every query is forced to intDefYear; paraskCodeVer is not passed on to GetSelectData.
        Dim dtblist As DataTable
        '查詢條件為「欄位=值」,值以參數傳入,不當 SQL 接入；排序只收「欄位 ASC/DESC」
        Dim strWhere() As String = Split(parWhereTxt & "", "=", 2)
        ' Split with a limit of 2 keeps any later "=" in the value. For example, "askDepCode =
        ' D01" sets paraskDepCode to "D01". A field name outside the six listed is ignored, and so
        ' is text without "=".
        If UBound(strWhere) = 1 Then
            Select Case Trim(strWhere(0))
                Case "askDepCode" : paraskDepCode = Trim(strWhere(1))
                Case "askPlanCode" : paraskPlanCode = Trim(strWhere(1))
                Case "askOulCode" : paraskOulCode = Trim(strWhere(1))
                Case "askAccKind" : paraskAccKind = Trim(strWhere(1))
                Case "askPlanCodePN" : paraskPlanCodePN = Trim(strWhere(1))
                Case "askOulCodePN" : paraskOulCodePN = Trim(strWhere(1))
            End Select
        End If
        ' After parsing, the raw where text is never passed on; only the extracted parameter
        ' values are used.
        parWhereTxt = Nothing
        ' For example, "askOrderNo DESC" is kept, while "askOrderNo DESC, askDepCode ASC" or an
        ' empty string becomes Nothing, leaving the order to GetSelectData.
        If Not System.Text.RegularExpressions.Regex.IsMatch(parOrderTxt & "", "^\w+ (ASC|DESC)$") Then parOrderTxt = Nothing
        dtblist = ActAccSubjectKind.GetSelectData _
            (intDefYear, paraskDepCode, paraskPlanCode, paraskOulCode, paraskAccKind,
             paraskPlanCodePN, paraskOulCodePN,
             parSelectTxt, parWhereTxt, parOrderTxt,
             parSqlCm, parSqlCn, parSqlTrans)
        Return dtblist

    End Function


#End Region

#Region "DataGrid 事件設定"
    '改變欄位數
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, _
                ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
                Handles DataGrid1.ItemCreated
        ' Widens the pager row to span nine columns.
        If e.Item.ItemType = ListItemType.Pager Then
            With CType(e.Item.Controls(0), TableCell)
                .Attributes.Add("colspan", 9)
            End With
        End If
    End Sub

    Protected Sub DataGrid1_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
    End Sub

    ''' <summary>
    ''' While adding, editing or searching, the row saved by GetCurrentIndex is restored, so a row
    ''' click cannot move the selection away from the record being worked on.
    ''' </summary>
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Or ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If
    End Sub

    ''' <summary>
    ''' Paging is ignored in the same modes; otherwise the new page is set and the grid rebound.
    ''' </summary>
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            BindGrid1Data()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the sort for the clicked column. If the current order text contains this column and
    ''' "ASC", the order becomes DESC (▼); any other case, including a different column or an empty
    ''' text, gives ASC (▲). The arrow is removed from every header and appended only to the clicked
    ''' column.
    ''' </summary>
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim i As Integer
        Dim strOrderByExpr As String
        Dim strOrderChar As String
        If txt_OrderTxt.Value = "" Then
            strOrderByExpr = e.SortExpression & " ASC"
            strOrderChar = "▲"
        Else
            ' This is a substring test, so a column name that is contained in the name of the
            ' currently sorted column also counts as the same column.
            If txt_OrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                ' A position above 0 suffices because the order text always starts with the column
                ' name.
                If txt_OrderTxt.Value.IndexOf("ASC") > 0 Then
                    strOrderByExpr = e.SortExpression & " DESC"
                    strOrderChar = "▼"
                Else
                    strOrderByExpr = e.SortExpression & " ASC"
                    strOrderChar = "▲"
                End If
            Else
                strOrderByExpr = e.SortExpression & " ASC"
                strOrderChar = "▲"
            End If
        End If
        For i = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▼", "")
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▲", "")
            If DataGrid1.Columns(i).SortExpression = e.SortExpression Then
                DataGrid1.Columns(i).HeaderText += strOrderChar
            End If
        Next
        ' The new order is stored in the hidden field, which BindGrid1Data reads and LoadGrid1Data
        ' validates.
        txt_OrderTxt.Value = strOrderByExpr
        BindGrid1Data()

    End Sub

#End Region

#Region "取得目前選取指標"
    ''' <summary>
    ''' Saves the page and row so that DataGrid1_SelectedIndexChanged can restore them while
    ''' editing.
    ''' </summary>
    Private Sub GetCurrentIndex()
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Despite its name, this enables the first-cell link buttons in add, edit and search mode and
    ''' disables them in any other mode. It casts Controls(0) of the first cell to LinkButton, so
    ''' the first column must hold a link button.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim intI As Integer
        With DataGrid1
            For intI = 0 To .Items.Count - 1
                If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Or ViewState("strWorkStatus") = "search" Then
                    CType(.Items(intI).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(intI).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub
#End Region

#Region "檢查資料正確性"
    ''' <summary>
    ''' strRet starts as Nothing, which VB treats as equal to "", so "OK" is returned.
    ''' </summary>
    Private Function CheckAllInputData()
        Dim strRet As String
        If (strRet = "") Then
            strRet = "OK"
        End If

        Return strRet
    End Function

#End Region

#Region "update DB"

    ''' <summary>
    ''' Deletes the selected row of the working year using the key read from its label ToolTips. On
    ''' success the transaction is committed and "Y" is returned; on failure it is rolled back, the
    ''' error is shown and "N" is returned. The command and connection are closed in Finally in both
    ''' cases.
    ''' </summary>
    Private Function UpdateDeleteData() As String
        Dim objDB As SqlConnection
        Dim objSqlCm As SqlCommand
        Dim objSqlTrans As SqlTransaction
        Dim _askDepCode As String, _askPlanCode As String, _askOulCode As String, _askAccKind As String

        ' Fills the command, transaction and connection variables that are committed, rolled back
        ' and disposed below.
        DBSQLTool.CheckConnection(objSqlCm, objSqlTrans, objDB)
        Dim updateResult As String
        With DataGrid1.Items(DataGrid1.SelectedIndex)
            Dim label As Label
            label = .FindControl("ctl_askAccKind")
            If Not label Is Nothing Then
                _askAccKind = label.ToolTip
            End If
            label = .FindControl("ctl_askDepCode")
            If Not label Is Nothing Then
                _askDepCode = label.ToolTip
            End If
            label = .FindControl("ctl_askPlanCode")
            If Not label Is Nothing Then
                _askPlanCode = label.ToolTip
            End If
            label = .FindControl("ctl_askOulCode")
            If Not label Is Nothing Then
                _askOulCode = label.ToolTip
            End If

            Try
                ActAccSubjectKind.DeleteData(intDefYear, _askDepCode, _askPlanCode, _
                                 _askOulCode, _askAccKind)
                objSqlTrans.Commit()
                updateResult = "Y"
            Catch ex As Exception
                objSqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
                updateResult = "N"
            Finally
                objSqlCm.Dispose()
                objDB.Close()
                objDB.Dispose()
            End Try

        End With

        Return updateResult
    End Function
    ''' <summary>
    ''' Updates one row: the old key, read from the selected row's labels, identifies the row to
    ''' change, and the new values come from the detail controls. The year stays intDefYear on both
    ''' sides.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim objDB As SqlConnection
        Dim objSqlCm As SqlCommand
        Dim objSqlTrans As SqlTransaction
        Dim _askDepCode As String, _askPlanCode As String, _askOulCode As String, _askAccKind As String
        DBSQLTool.CheckConnection(objSqlCm, objSqlTrans, objDB)
        Dim updateResult As String
        With DataGrid1.Items(DataGrid1.SelectedIndex)
            Dim label As Label
            label = .FindControl("ctl_askAccKind")
            If Not label Is Nothing Then
                _askAccKind = label.ToolTip
            End If
            label = .FindControl("ctl_askDepCode")
            If Not label Is Nothing Then
                _askDepCode = label.ToolTip
            End If
            label = .FindControl("ctl_askPlanCode")
            If Not label Is Nothing Then
                _askPlanCode = label.ToolTip
            End If
            label = .FindControl("ctl_askOulCode")
            If Not label Is Nothing Then
                _askOulCode = label.ToolTip
            End If


            Dim paraskPlanCode As String
            ' Takes the segment after ":" in the "year:code" value; for example, "Y:P01" gives
            ' "P01". A value without ":", or one that starts with ":", is used whole. Split keeps
            ' only the second segment, so "a:b:c" gives "b".
            If ddl_PlanName.SelectedValue.IndexOf(":") > 0 Then
                paraskPlanCode = ddl_PlanName.SelectedValue.Split(":")(1)
            Else
                paraskPlanCode = ddl_PlanName.SelectedValue
            End If
            Dim paraskOulCode As String
            If ddl_OulName.SelectedValue.IndexOf(":") > 0 Then
                paraskOulCode = ddl_OulName.SelectedValue.Split(":")(1)
            Else
                paraskOulCode = ddl_OulName.SelectedValue
            End If

            Try
                ActAccSubjectKind.UpdateData(intDefYear,
                                    ddl_DepName.SelectedValue,
                                    paraskPlanCode,
                                    paraskOulCode,
                                    ddl_AccKindName.SelectedValue,
                             Val(txt_askOrderNo.Text),
                             intDefYear,
                             _askDepCode,
                             _askPlanCode,
                             _askOulCode,
                             _askAccKind,
                             objSqlCm, objDB, objSqlTrans)
                objSqlTrans.Commit()
                updateResult = "Y"
            Catch ex As Exception
                objSqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
                updateResult = "N"
            Finally
                objSqlCm.Dispose()
                objDB.Close()
                objDB.Dispose()
            End Try

        End With

        Return updateResult
    End Function

    ''' <summary>
    ''' Inserts a row from the detail controls, using the same year-stripping rule as UpdateEditData
    ''' and empty strings for the two PN columns. It returns "Y" after a commit or "N" after a
    ''' rollback.
    ''' </summary>
    Private Function UpdateAddData()
        Dim objDB As SqlConnection
        Dim objSqlCm As SqlCommand
        Dim objSqlTrans As SqlTransaction

        DBSQLTool.CheckConnection(objSqlCm, objSqlTrans, objDB)

        Try
            Dim paraskPlanCode As String
            If ddl_PlanName.SelectedValue.IndexOf(":") > 0 Then
                paraskPlanCode = ddl_PlanName.SelectedValue.Split(":")(1)
            Else
                paraskPlanCode = ddl_PlanName.SelectedValue
            End If
            Dim paraskOulCode As String
            If ddl_OulName.SelectedValue.IndexOf(":") > 0 Then
                paraskOulCode = ddl_OulName.SelectedValue.Split(":")(1)
            Else
                paraskOulCode = ddl_OulName.SelectedValue
            End If

            ActAccSubjectKind.InsertData(intDefYear,
                              ddl_DepName.SelectedValue,
                              paraskPlanCode,
                              paraskOulCode,
                             ddl_AccKindName.SelectedValue,
                             "",
                             "",
                             Val(txt_askOrderNo.Text),
                             objSqlCm, objDB, objSqlTrans)
            objSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            objSqlTrans.Rollback()
            WebMsgBox.Show(ex.Message)
            Return "N"
        Finally
            objSqlCm.Dispose()
            objDB.Close()
            objDB.Dispose()
        End Try

    End Function

#End Region

#Region "查詢設定"

#Region "在dialog選定查詢鍵後，取值前顯示該筆資料"

    ''' <summary>
    ''' Handles a search code posted from the dialog: it moves the grid to a matching row using the
    ''' hidden where/order texts. CInt raises an error when the text is not numeric.
    ''' </summary>
    Protected Sub txt_SearchSql_TextChanged(sender As Object, e As EventArgs) Handles txt_SearchSql.TextChanged
        Dim intCodeID As Integer
        Dim strWhereTxt As String
        Dim strOrderTxt As String

        If txt_SearchSql.Text <> "" Then
            '將隱藏欄位的資訊給TEXT存起來
            intCodeID = CInt(txt_SearchSql.Text) '編號
            strWhereTxt = txt_WhereTxt.Value '傳送的where字串
            strOrderTxt = txt_OrderTxt.Value '傳送的order字串

            MoveToCurrentData(intCodeID, Nothing, parWhereTxt:=strWhereTxt, parOrderTxt:=strOrderTxt)

        End If
        ' Resetting the text to a fixed placeholder means that posting the same code again still
        ' differs from the last value and raises TextChanged again.
        txt_SearchSql.Text = "尋找編號"

    End Sub

#End Region



    ''' <summary>
    ''' Changing the page size rebinds; BindGrid1Data reads and validates the new size.
    ''' </summary>
    Protected Sub txt_PageQty_TextChanged(sender As Object, e As EventArgs) Handles txt_PageQty.TextChanged
        BindGrid1Data()
    End Sub

#End Region

#Region "匯入上年度資料"
    ''' <summary>
    ''' Copies all rows of the previous year into the working year, relabelled with intDefYear. For
    ''' example, working year N copies the rows of year N-1 as year N. Nothing is copied if the
    ''' working year already has rows.
    ''' </summary>
    Protected Sub btn_Copy_Click(ByVal sender As Object, _
   ByVal e As System.EventArgs) Handles btn_Copy.Click
        Dim strSQL As String
        Dim intCount As Integer
        strSQL =
            "   Select 
       askCodeVer, askDepCode, askPlanCode
       , askOulCode, askAccKind, askPlanCodePN
       , askOulCodePN, askOrderNo 
       From ActAccSubjectKind 
   Where askCodeVer=" & intDefYear
        ' Counts the working year's rows first; any existing row blocks the import, so an import
        ' can never create duplicate keys alongside existing data.
        intCount = CType(ToolsFun.MsDbFun.GetDbVal(
            "Select Count(*) " &
            " From ActAccSubjectKind " &
            " Where askCodeVer=" & intDefYear, Nothing, Nothing, Nothing, -1),
            Integer)
        If intCount > 0 Then
            WebMsgFun.Show("本年度資料已存在，無法匯入上年度資料。")
            Exit Sub
        End If

        ' INSERT ... SELECT copies every column except the year, which is replaced by the literal
        ' intDefYear; the source is rows where askCodeVer equals intDefYear - 1.
        strSQL =
            "Insert Into ActAccSubjectKind 
   (askCodeVer, askDepCode, askPlanCode 
       , askOulCode, askAccKind, askPlanCodePN 
       , askOulCodePN, askOrderNo)
   Select 
       " & intDefYear & " As askCodeVer, askDepCode, askPlanCode
       , askOulCode, askAccKind, askPlanCodePN
       , askOulCodePN, askOrderNo 
       From ActAccSubjectKind 
   Where askCodeVer=" & intDefYear - 1
        Try
            ToolsFun.MsDbFun.GetDbExec(strSQL, Nothing, Nothing, Nothing, -1)
            ' Rebinds so that the imported rows appear; on failure only the error message is
            ' shown.
            BindGrid1Data()
            WebMsgFun.Show("匯入成功。")
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
        End Try


    End Sub

#End Region


End Class
