' Lists, and exports to Excel, the records returned by an SQL script read from disk, filtered by
' the page's search controls. On first load, Page_Load fills the code dropdowns. LoadPlanData and
' GetPreviousPlan build the plan list, including two added entries "A" and "B", and LoadOulData
' with LoadPreviousOul builds the outlay list from that plan selection. The shared builders
' GetLastPlanCodeSQL and GetLastOulCodeSQL compose SQL text that finds plan or outlay codes used
' by actVisa rows whose acmYear is later than their acvOutlayYear. Both buttons go through GetDT,
' which reads the selections, appends amount filters to the script and runs it with typed
' parameters; the result goes to the grid or to an Excel file.
Imports ToolsFun
Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebDDListFun
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.BasicData.DAT
Imports DB.sysMenu.DAT
Imports MyWebTools
Imports InformationSecurityDefense
Imports ExcelHelper.ShowExcelObj
Imports DB.LSBAct.DAT


Public Class FrmUnPassData
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The WithEvents declarations let the Handles clauses below bind Page_Load and the two button
    ''' click handlers to their events.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ctl_acvBgtSourceCode As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ctl_AcvAccKind As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ctl_acvBgtDepCode As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ctl_acmWorkUnitNo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ctl_acmWordNum As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ctl_acmWorkUserNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ctl_acvPlanCode As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ctl_acvOutlayCode As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ctl_acmMemo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlDataKind As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlMoneyType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btn_List As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_Print As Global.System.Web.UI.WebControls.Button
    Protected WithEvents GV As Global.System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' Working year taken from the session on every request; it is not kept across postbacks, so
    ''' Page_Load must set it before any other method here reads it.
    ''' </summary>
    Dim intDefYear As Int32
    ''' <summary>
    ''' The menu right check and the year lookup run on every request, postbacks included. The
    ''' dropdown fills run only on the first load, because the lists then survive postbacks through
    ''' view state and a refill would lose the user's selections.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        sysMenuBZ.CheckMenuID(, , sysMenuBZ.AutoExitType.HavRight)
        intDefYear = CInt(Session("Default_Year"))
        If Not IsPostBack Then
            ctl_AcvAccKind.SetItems(BasicDataDT.GetAccKindDT(), "......")
            ctl_acvBgtSourceCode.SetItems(BasicDataDT.GetBgtSourceDT(, intDefYear), "......")
            ctl_acvBgtDepCode.SetItems(BasicDataDT.GetDepDT(), "......")
            ctl_acmWorkUnitNo.SetItems(BasicDataDT.GetDepDT(), "......")
            ' The plan list must be loaded before LoadOulData, because LoadOulData branches on the
            ' plan dropdown's selected value.
            LoadPlanData()
            LoadOulData()
        End If
    End Sub

    Private Sub LoadPlanData()
        ' The date string adds 1911 to the working year and appends today's month and day; for
        ' example, intDefYear 112 on 7 May gives "2023/5/7".
        Dim dteEnd As String = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day
        ctl_acvPlanCode.SetItems(BaseCodeDT.GetDepPlanDT(, intDefYear, , , dteEnd, 1, , , 2), "......")
        ' Plans from earlier years are appended after the current-year plans that SetItems just
        ' loaded.
        GetPreviousPlan()
    End Sub
    ''' <summary>
    ''' Appends to the plan dropdown the plans that earlier-year actVisa rows use, then inserts the
    ''' two "all" choices at positions 1 and 2.
    ''' </summary>
    Private Sub GetPreviousPlan()
        Dim dtProv As DataTable
        Dim dt_i As Integer
        Dim SQLstr As String
        ' Only GetFlag is set, to 2, so the default ":" join flag makes each value
        ' "codeVersion:planCode", for example "110:A01". That is the shape LoadOulData and GetDT
        ' split on ":".
        SQLstr = GetLastPlanCodeSQL(, , , , , , , , , , 2)
        dtProv = GetDbTable(SQLstr)
        For dt_i = 0 To dtProv.Rows.Count - 1
            ctl_acvPlanCode.Items.AddItem(dtProv.Rows(dt_i).Item(0), dtProv.Rows(dt_i).Item(1))
        Next

        Dim itm As New ListItem
        ' "A" stands for every current-year plan. GetDT turns it into a filter where acvOutlayYear
        ' equals acmYear, and LoadOulData gives it its own outlay branch.
        itm.Value = "A"
        itm.Text = "全部(本年度)"
        ctl_acvPlanCode.Items.Insert(1, itm)

        Dim itm1 As New ListItem
        ' "B" stands for every earlier-year plan. GetDT turns it into a filter where acvOutlayYear
        ' differs from acmYear, and LoadOulData then lists only earlier-year outlays.
        itm1.Value = "B"
        itm1.Text = "全部(以前年度)"
        ctl_acvPlanCode.Items.Insert(2, itm1)
    End Sub
    'GetFlag:0:纪录列在itmName ,1:查找上层,2:查找上层+自己
    'LevelStr:最小层级>=4,只需设定4
    Public Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Int32 = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, _
                                              Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, _
                                              Optional ByVal oulYear As Int32 = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, _
                                              Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Int32 = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String
        Dim SQLstr As String
        ' A SelectField without a leading comma replaces the whole select list. One that starts
        ' with a comma is appended after the built Code and Name columns.
        If SelectField <> Nothing AndAlso SelectField.StartsWith(",") = False Then
            SQLstr = "SELECT " & SelectField
        Else
            ' With a non-empty JoinCodeFlag, the Code column becomes "version" + flag + "plan
            ' code", for example "111:A01".
            If JoinCodeFlag <> "" Then
                SQLstr = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                SQLstr = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                SQLstr &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                SQLstr &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then
                SQLstr = SQLstr & SelectField
            End If
        End If
        ' Joins each actVisa row to its actMain row, keeping only rows whose acmYear is greater
        ' than acvOutlayYear. A can match every plan whose code is a prefix of the row's plan
        ' code, so it matches ancestors as well as the exact plan. An empty acvPlanCode or a zero
        ' outlay year matches every plan or every version.
        SQLstr &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        If GetFlag > 0 Then
            ' B finds the children of A: codes in the same version that start with A's code and
            ' have at least one more character. GetFlag 1 uses this to keep only A rows that have
            ' no child, and GetFlag 2 uses it to match through a child.
            SQLstr &= " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                ' When atoi gives a nonzero number, the level test is "at least that level".
                ' Otherwise LevelStr follows A.plnLevel exactly as written, so it must carry its
                ' own comparison.
                If atoi(LevelStr) <> 0 Then
                    SQLstr = SQLstr & " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    SQLstr = SQLstr & " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            ' C is A's direct parent, one level up and a prefix of A's code. It lets the Name
            ' column show "parent－child" and lets GetFlag 1 also keep A rows that have a parent.
            SQLstr &= " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If

        Dim WhereStr As String = ""
        If JoinCodeFlag <> "" Then
            Dim tempYear As Int32 = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                tempYear = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tempYear = atoi(OutlayCode)
            End If
            If tempYear <> 0 Then
                oulYear = tempYear
            End If
        End If

        ' With no explicit year, the year comes from GetWorkCYear applied to DateStr. This
        ' condition always opens WhereStr, so WhereStr is never empty below.
        If WorkYear = 0 Then WorkYear = GetWorkCYear(DateStr)

        WhereStr = " W.acmYear=" & WorkYear

        If DateStr <> Nothing Then
            Dim Start_Date As String
            Dim Stop_Date As String
            ' DateStr is either "start,stop" or one date used for both ends. The stop end is read
            ' through StrToDate with 31, and the filter keeps plans created by the stop date that
            ' are not flagged stopped or that stop after the start date.
            If DateStr.IndexOf(",") >= 0 Then
                Dim tempdate() As String = DateStr.Split(",")
                Start_Date = StrToDate(tempdate(0))
                Stop_Date = StrToDate(tempdate(1), 31)
            Else
                Start_Date = StrToDate(DateStr)
                Stop_Date = StrToDate(DateStr, 31)
            End If
            WhereStr = WhereStr & "" & "  AND (ISNULL( A.plnCreateDate,'')<='" & Stop_Date & "'" _
                        & " AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & Start_Date & "')) "
        End If
        If Code <> Nothing Then
            ' A code that contains the flag, such as "112:A01%", is matched on the text after the
            ' flag ("A01%"). Single quotes are doubled in both forms, and the caller may include
            ' LIKE wildcards.
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                WhereStr &= " AND A.plnPlanCode Like '" & Code.Split(JoinCodeFlag)(1).Replace("'", "''") & "' "
            Else
                WhereStr &= " AND A.plnPlanCode Like '" & Code.Replace("'", "''") & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> 0 Then
                WhereStr = WhereStr & " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                WhereStr = WhereStr & " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        ' The unit test uses acmBgtUnitNo, or acmWorkUnitNo when that is null or empty.
        If DepCode <> Nothing Then WhereStr = WhereStr & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"

        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                WhereStr = WhereStr & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1).Replace("'", "''") & "')"
            Else
                WhereStr = WhereStr & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Replace("'", "''") & "')"
            End If
        End If
        ' Filter is appended as raw SQL after " AND ", so it must be a complete condition.
        If Filter <> Nothing Then WhereStr = WhereStr & " AND " & Filter

        If WhereStr <> Nothing Then
            SQLstr = SQLstr & " WHERE (" & WhereStr & ")"
        Else
            SQLstr = SQLstr & " WHERE 1=1 "
        End If
        If GetFlag = 2 Then
            ' The whole WHERE is repeated with every " A." (space before A) turned into " B.", and
            ' the two are joined by OR. A row then also qualifies when one of A's children meets
            ' the conditions. With only the year condition, as in GetPreviousPlan, both halves are
            ' the same.
            SQLstr = SQLstr & " OR (" & WhereStr.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            ' GetFlag 1 keeps only leaf plans, those with no B child. With FullNameFlag it also
            ' keeps plans that have a direct parent C.
            If FullNameFlag Then
                SQLstr = SQLstr & " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                SQLstr = SQLstr & " AND B.plnPlanCode IS NULL"
            End If
        End If

        Return SQLstr
    End Function


    ''' <summary>
    ''' Fills the outlay dropdown to match the plan selection. parOulCode, when given, is reselected
    ''' by its "version:code" value, using intDefYear when the plan carries no version.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)

        Select Case ctl_acvPlanCode.SelectedValue
            ' For "B" the list starts empty, so LoadPreviousOul adds its own blank entry before
            ' the earlier-year outlays.
            Case "B"
                ctl_acvOutlayCode.Items.Clear()
                LoadPreviousOul()

            Case "A"
                Dim tempCodeVer As Int32 = 0
                Dim tempCodeName As String = ""
                If ctl_acvPlanCode.SelectedValue <> "" Then
                    ' "A" has no ":", so Split returns one element and UBound is 0. The version
                    ' therefore stays 0 and the plan name stays "", which asks GetDepPlanOutlayDT
                    ' for outlays without a plan restriction. No "%" is added here, unlike the
                    ' branch below.
                    Dim tempstr() As String = ctl_acvPlanCode.SelectedValue.Split(":")
                    If UBound(tempstr) = 1 Then
                        tempCodeVer = Val(tempstr(0))
                        tempCodeName = tempstr(1)
                    Else
                        tempCodeVer = 0
                        tempCodeName = ""
                    End If
                End If

                Dim dteEnd As String = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day
                ' The select text builds outlay values in the same "version:code" form as the plan
                ' values, for example "112:B03".
                ctl_acvOutlayCode.SetItems(BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", tempCodeVer, , tempCodeName, , dteEnd, , ":", True), "......", , , False)
                If parOulCode <> Nothing Then
                    ctl_acvOutlayCode.SelectedIndex = ctl_acvOutlayCode.Items.FindIdx(IIf(tempCodeVer = 0, intDefYear & ":" & parOulCode, tempCodeVer & ":" & parOulCode))
                End If

            ' This branch covers a specific plan such as "112:A01", giving version 112 and name
            ' "A01", sent as "A01%" so that outlays under that plan prefix are listed. An empty
            ' selection gives version 0 and "%".
            Case Else
                Dim tempCodeVer As Int32 = 0
                Dim tempCodeName As String = ""
                If ctl_acvPlanCode.SelectedValue <> "" Then
                    Dim tempstr() As String = ctl_acvPlanCode.SelectedValue.Split(":")
                    If UBound(tempstr) = 1 Then
                        tempCodeVer = Val(tempstr(0))
                        tempCodeName = tempstr(1)
                    Else
                        tempCodeVer = 0
                        tempCodeName = ""
                    End If
                End If

                Dim dteEnd As String = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day
                ctl_acvOutlayCode.SetItems(BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", tempCodeVer, , tempCodeName & "%", , dteEnd, , ":", True), "......", , , False)
                If parOulCode <> Nothing Then
                    ctl_acvOutlayCode.SelectedIndex = ctl_acvOutlayCode.Items.FindIdx(IIf(tempCodeVer = 0, intDefYear & ":" & parOulCode, tempCodeVer & ":" & parOulCode))
                End If
                ' After the current-year outlays, the earlier-year outlays used by actVisa rows
                ' are appended to the same list.
                LoadPreviousOul()
        End Select
    End Sub


    Private Sub LoadPreviousOul()
        Dim dtProv As DataTable
        Dim dt_i As Integer

        Dim oulfield As String
        Dim SQLstr As String
        ' This field list has no leading comma, so it replaces the select list and names DISTINCT
        ' itself: the values are bare outlay codes with no version prefix.
        oulfield = " DISTINCT A.oulOutlayCode as Code,A.oulOutlayCode +' '+'(以前年度)'+  A.oulOutlayName  As Name "

        ' GetFlag 2 also brings in outlays matched through a child code. Because the codes carry
        ' no "version:" prefix, GetDT uses them unchanged.
        SQLstr = GetLastOulCodeSQL(, , , , , , , , oulfield, , 2)

        dtProv = GetDbTable(SQLstr)
        ' Only an empty list gets the blank choice here. A list already filled by SetItems keeps
        ' the blank entry it has.
        If ctl_acvOutlayCode.Items.Count = 0 Then
            ctl_acvOutlayCode.Items.AddItem("", "......")
        End If

        For dt_i = 0 To dtProv.Rows.Count - 1

            ctl_acvOutlayCode.Items.AddItem(dtProv.Rows(dt_i).Item(0), dtProv.Rows(dt_i).Item(1))
        Next

    End Sub


    'GetFlag:0:纪录列在itmName ,1:查找上层,2:查找上层+自己
    'LevelStr:最小层级>=4,只需设定4
    Public Shared Function GetLastOulCodeSQL(Optional ByVal WorkYear As Int32 = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, _
                                                Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, _
                                                Optional ByVal oulYear As Int32 = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, _
                                                Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Int32 = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String
        ' Mirrors GetLastPlanCodeSQL step for step over codOutlayCode and the outlay columns, and
        ' adds a sort on the first column at the end. A change to one builder's rules likely
        ' belongs in the other too.
        Dim SQLstr As String
        If SelectField <> Nothing AndAlso SelectField.StartsWith(",") = False Then
            SQLstr = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                SQLstr = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                SQLstr = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                SQLstr &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                SQLstr &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.oulOutlayName as Name"
            End If
            If SelectField <> Nothing Then
                SQLstr = SQLstr & SelectField
            End If
        End If
        ' As in the plan builder, A matches every outlay code that prefixes the actVisa row's
        ' outlay code, limited to rows whose acmYear is later than acvOutlayYear.
        SQLstr &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codOutlayCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvOutlayCode='' or  W.acvOutlayCode Like A.oulOutlayCode+'%')"
        If GetFlag > 0 Then
            SQLstr = SQLstr & " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"
            If LevelStr <> Nothing Then
                If atoi(LevelStr) <> 0 Then
                    SQLstr = SQLstr & " AND A.oulLevel >=" & atoi(LevelStr) & " "
                Else
                    SQLstr = SQLstr & " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            SQLstr = SQLstr & " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If

        Dim WhereStr As String = ""
        If JoinCodeFlag <> "" Then

            Dim tempYear As Int32 = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                tempYear = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tempYear = atoi(OutlayCode)
            End If
            If tempYear <> 0 Then
                oulYear = tempYear
            End If
        End If

        If WorkYear = 0 Then WorkYear = GetWorkCYear(DateStr)

        WhereStr = " W.acmYear=" & WorkYear


        If DateStr <> Nothing Then
            Dim Start_Date As String
            Dim Stop_Date As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim tempdate() As String = DateStr.Split(",")
                Start_Date = StrToDate(tempdate(0))
                Stop_Date = StrToDate(tempdate(1), 31)
            Else
                Start_Date = StrToDate(DateStr)
                Stop_Date = StrToDate(DateStr, 31)
            End If
            WhereStr = WhereStr & "" & "  AND (ISNULL( A.oulCreateDate,'')<='" & Stop_Date & "'" _
                        & " AND ( ISNULL(A.oulStopFlag,'')<>'Y' OR A.oulStopDate>'" & Start_Date & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                WhereStr &= " AND A.oulOutlayCode Like '" & Code.Split(JoinCodeFlag)(1).Replace("'", "''") & "' "
            Else
                WhereStr &= " AND A.oulOutlayCode Like '" & Code.Replace("'", "''") & "' "
            End If
        End If

        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> 0 Then
                WhereStr = WhereStr & " AND A.oulLevel >=" & atoi(LevelStr) & " "
            Else
                WhereStr = WhereStr & " AND A.oulLevel " & LevelStr & " "
            End If
        End If
        If DepCode <> Nothing Then WhereStr = WhereStr & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"

        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                WhereStr = WhereStr & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1).Replace("'", "''") & "')"
            Else
                WhereStr = WhereStr & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Replace("'", "''") & "')"
            End If
        End If
        If Filter <> Nothing Then WhereStr = WhereStr & " AND " & Filter

        If WhereStr <> Nothing Then
            SQLstr = SQLstr & " WHERE (" & WhereStr & ")"
        Else
            SQLstr = SQLstr & " WHERE 1=1 "
        End If
        If GetFlag = 2 Then
            ' The A-to-B swap also rewrites the level and code conditions, so child outlays are
            ' tested against the same limits.
            SQLstr = SQLstr & " OR (" & WhereStr.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                SQLstr = SQLstr & " AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL)"
            Else
                SQLstr = SQLstr & " AND B.oulOutlayCode IS NULL"
            End If
        End If
        ' Sorting by column 1 orders the rows by the Code column. Because this comes after the
        ' GetFlag clauses, it applies to the whole WHERE, OR branch included.
        SQLstr &= " Order By 1 "

        Return SQLstr
    End Function

    ''' <summary>
    ''' Returns the text of sql_UnPass.sql under the site root, read as UTF-8, or an empty string
    ''' when the file does not exist.
    ''' </summary>
    Private Function ReadSqlTxt() As String

        Dim dirPath As String = ""

        dirPath = Server.MapPath("~/UI.ZenroVan.Web/sql_UnPass.sql")

        Dim txtStr As String = ""

        If System.IO.File.Exists(dirPath) Then

            txtStr = System.IO.File.ReadAllText(dirPath, System.Text.Encoding.UTF8)

        End If

        Return txtStr

    End Function


    ''' <summary>
    ''' Builds and runs the report query. The script text from ReadSqlTxt has amount filters
    ''' appended, so the script must end where further " And ..." conditions are valid, and it must
    ''' use the named parameters set below.
    ''' </summary>
    Private Function GetDT() As DataTable
        Dim SqlStr As String = ""

        SqlStr = ReadSqlTxt()

        Dim AcvBgtSourceCode As String = ""
        Dim DdlAccKind As String = ""
        Dim AcvBgtDepCode As String = ""
        Dim AcmWorkUnitNo As String = ""
        Dim AcmWordNum As String = ""
        Dim AcmWorkUserNo As String = ""
        Dim AcvPlanCode As String = ""
        Dim AcvOutlayCode As String = ""
        Dim AcmMemo As String = ""
        Dim pDataKind As String = ""

        AcvBgtSourceCode = ctl_acvBgtSourceCode.SelectedValue
        DdlAccKind = ctl_AcvAccKind.SelectedValue
        AcvBgtDepCode = ctl_acvBgtDepCode.SelectedValue
        AcmWorkUnitNo = ctl_acmWorkUnitNo.SelectedValue
        AcmWordNum = Trim(ctl_acmWordNum.Text)
        AcmWorkUserNo = Trim(ctl_acmWorkUserNo.Text)
        AcvPlanCode = ctl_acvPlanCode.SelectedValue

        Dim filter_Money As String

        ' "A" and "B" are not real plan codes. They become year filters, and the plan parameter is
        ' cleared so that no single plan is required.
        If AcvPlanCode = "A" Then

            filter_Money = " And ISNULL(acvOutlayYear,0) = acmYear " & vbCrLf
            AcvPlanCode = ""
        ElseIf AcvPlanCode = "B" Then

            filter_Money = " And ISNULL(acvOutlayYear,0) <> acmYear " & vbCrLf
            AcvPlanCode = ""
        Else
            ' A value such as "112:A01" is reduced to "A01". A value with no ":", or one that
            ' starts with ":", is used as it stands.
            If AcvPlanCode.IndexOf(":") > 0 Then AcvPlanCode = AcvPlanCode.Split(":")(1)

        End If

        ' Money type "0" requires a positive acvAdjustMoney and "1" a positive acmMoney. Any other
        ' value adds no amount filter.
        If ddlMoneyType.SelectedValue = "0" Then
            filter_Money &= " And IsNull(acvAdjustMoney,0) >0 " & vbCrLf
        ElseIf ddlMoneyType.SelectedValue = "1" Then
            filter_Money &= " And IsNull(acmMoney,0) >0 " & vbCrLf
        End If


        AcvOutlayCode = ctl_acvOutlayCode.SelectedValue
        ' Outlay values carry a "version:" prefix only when they come from current-year lists.
        ' Earlier-year entries added by LoadPreviousOul are bare codes and pass through unchanged.
        If AcvOutlayCode.IndexOf(":") > 0 Then AcvOutlayCode = AcvOutlayCode.Split(":")(1)

        AcmMemo = Trim(ctl_acmMemo.Text)
        pDataKind = ddlDataKind.SelectedValue

        ' When neither the plan nor the money type sets a filter, filter_Money is still Nothing.
        ' VB treats Nothing as equal to "", so nothing is appended.
        If filter_Money <> "" Then SqlStr &= filter_Money

        Dim Cmd As New SqlCommand
        Cmd.CommandText = SqlStr

        ' Empty selections are sent as DBNull rather than as empty strings, each parameter with a
        ' fixed SQL type.
        Cmd.Parameters.Add("@acmYear", SqlDbType.SmallInt).Value = intDefYear
        Cmd.Parameters.Add("@acvBgtSourceCode", SqlDbType.VarChar).Value = IIf(AcvBgtSourceCode = "", DBNull.Value, AcvBgtSourceCode)
        Cmd.Parameters.Add("@acvAccKind", SqlDbType.VarChar).Value = IIf(DdlAccKind = "", DBNull.Value, DdlAccKind)
        Cmd.Parameters.Add("@acvBgtDepCode", SqlDbType.VarChar).Value = IIf(AcvBgtDepCode = "", DBNull.Value, AcvBgtDepCode)
        Cmd.Parameters.Add("@acmWorkUnitNo", SqlDbType.VarChar).Value = IIf(AcmWorkUnitNo = "", DBNull.Value, AcmWorkUnitNo)
        Cmd.Parameters.Add("@acmWordNum", SqlDbType.VarChar).Value = IIf(AcmWordNum = "", DBNull.Value, AcmWordNum)
        Cmd.Parameters.Add("@acmWorkUserNo", SqlDbType.NVarChar).Value = IIf(AcmWorkUserNo = "", DBNull.Value, AcmWorkUserNo)
        Cmd.Parameters.Add("@acvPlanCode", SqlDbType.VarChar).Value = IIf(AcvPlanCode = "", DBNull.Value, AcvPlanCode)
        Cmd.Parameters.Add("@acvOutlayCode", SqlDbType.VarChar).Value = IIf(AcvOutlayCode = "", DBNull.Value, AcvOutlayCode)
        Cmd.Parameters.Add("@acmMemo", SqlDbType.NVarChar).Value = IIf(AcmMemo = "", DBNull.Value, AcmMemo)
        Cmd.Parameters.Add("@DataKind", SqlDbType.NVarChar).Value = IIf(pDataKind = "", DBNull.Value, pDataKind)

        Dim dt As DataTable

        Try
            dt = GetDbTable(Cmd)
        Catch ex As Exception
            Throw ex
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Shows the query result in the grid.
    ''' </summary>
    Protected Sub btn_List_Click(sender As Object, e As EventArgs) Handles btn_List.Click
        Dim dt As DataTable = GetDT()
        GV.DataSource = dt
        GV.DataBind()
    End Sub

    ''' <summary>
    ''' Runs the same query as the list button and sends the result as "UnPassData.xls" through
    ''' ShowExcel, without binding the grid.
    ''' </summary>
    Protected Sub btn_Print_Click(sender As Object, e As EventArgs) Handles btn_Print.Click
        Dim dt As DataTable = GetDT()
        ShowExcel(dt, "UnPassData.xls")
    End Sub
End Class
