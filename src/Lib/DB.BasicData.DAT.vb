Imports System.Data.SqlClient
Imports MyDBTools
Imports ToolsFun

Namespace Global.DB.BasicData.DAT
    '目的: 基本代碼表,各傳回 Code, Name 兩欄。參數保留呼叫端的位置,此處未用(呼叫端都不給值)
    Public Class BasicDataDT
        '會計科目類別
        Public Shared Function GetAccKindDT(Optional ByVal parSelectField As String = Nothing, Optional ByVal parCode As String = Nothing,
                                            Optional ByVal parName As String = Nothing, Optional ByVal parFilter As String = Nothing,
                                            Optional ByVal parOrder As String = Nothing) As DataTable
            ' The optional arguments never reach the query, so every call returns the whole code
            ' table ordered by code.
            Return MsDbFun.GetDbTable("Select accKind As Code, accKindName As Name From codAccKindName Order By 1")
        End Function

        '部門
        Public Shared Function GetDepDT(Optional ByVal parSelectField As String = Nothing, Optional ByVal parCode As String = Nothing,
                                        Optional ByVal parName As String = Nothing, Optional ByVal parFilter As String = Nothing,
                                        Optional ByVal parLevel As Integer = 0, Optional ByVal parFullNameFlag As Boolean = False,
                                        Optional ByVal parDateStr As String = Nothing, Optional ByVal parOrder As String = Nothing) As DataTable
            Return MsDbFun.GetDbTable("Select dptCode As Code, dptName As Name From codDepartName Order By 1")
        End Function

        '預算來源(該年度)
        Public Shared Function GetBgtSourceDT(Optional ByVal parSelectField As String = Nothing, Optional ByVal parWorkYear As Integer = 0) As DataTable
            ' Unlike GetCodeDT, a year of 0 is not replaced by the current year here, so the
            ' default argument filters on codCodeVer = 0.
            Dim paraCollection As New DBBaseTool.ParameterCollection
            paraCollection.Add(New SqlParameter("@year", SqlDbType.SmallInt) With {.Value = parWorkYear})
            Return DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(
                "Select bgsCode As Code, bgsName As Name From codBgtSource Where codCodeVer = @year Order By 1", paraCollection))
        End Function
    End Class
End Namespace

Namespace Global.DB.LSBAct.DAT
    ''' <summary>
    ''' Both public methods funnel into GetCodeDT, passing the table, the code and name columns, and
    ''' the prefix (pln or oul) that names the CreateDate, StopFlag, StopDate and Level columns;
    ''' arguments not passed on, such as the department or filter, have no effect.
    ''' </summary>
    Public Class BaseCodeDT
        '計畫(該年度):層級、日期(起,迄 或單一日)及 GetFlag(0:全部 1:最底層 2:符合者及其上層)條件同 FrmUnPassData.GetLastPlanCodeSQL
        Public Shared Function GetDepPlanDT(Optional ByVal parSelectField As String = Nothing, Optional ByVal parWorkYear As Integer = 0,
                                            Optional ByVal parDepCode As String = Nothing, Optional ByVal parCode As String = Nothing,
                                            Optional ByVal parDateStr As String = Nothing, Optional ByVal parLevelStr As String = Nothing,
                                            Optional ByVal parJoinCodeFlag As String = ":", Optional ByVal parFullNameFlag As Boolean = False,
                                            Optional ByVal parGetFlag As Integer = 1, Optional ByVal parFilter As String = Nothing,
                                            Optional ByVal parOrder As String = Nothing, Optional ByVal parTeamFlag As Boolean = False,
                                            Optional ByVal parStopFlag As Boolean = False) As DataTable
            ' The default parGetFlag of 1 keeps only codes with no longer code under them, and the
            ' plan link is off because codPlanOutlay is matched by outlay code.
            Return GetCodeDT("codPlanCode", "plnPlanCode", "plnPlanName", "pln", parSelectField, parWorkYear, parDateStr, parLevelStr,
                             parJoinCodeFlag, parGetFlag, False, Nothing)
        End Function

        '用途別(該年度);parPlanLinkFlag 時只取計畫代碼 LIKE parPlanCode(空白為全部)的計畫所屬用途別
        Public Shared Function GetDepPlanOutlayDT(Optional ByVal parSelectField As String = Nothing, Optional ByVal parWorkYear As Integer = 0,
                                                  Optional ByVal parDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing,
                                                  Optional ByVal parOutlayCode As String = Nothing, Optional ByVal parDateStr As String = Nothing,
                                                  Optional ByVal parLevelStr As String = Nothing, Optional ByVal parJoinCodeFlag As String = ":",
                                                  Optional ByVal parPlanLinkFlag As Boolean = False, Optional ByVal parFilter As String = Nothing,
                                                  Optional ByVal parOrder As String = Nothing, Optional ByVal parGetFlag As Integer = 0) As DataTable
            ' Nothing also equals "" in Visual Basic, so both become the LIKE pattern %, which
            ' matches every plan. The pattern is used only when parPlanLinkFlag is set, and
            ' parGetFlag defaults to 0 here, so every matching code is returned.
            Return GetCodeDT("codOutlayCode", "oulOutlayCode", "oulOutlayName", "oul", parSelectField, parWorkYear, parDateStr, parLevelStr,
                             parJoinCodeFlag, parGetFlag, parPlanLinkFlag, If(parPlanCode = "", "%", parPlanCode))
        End Function

        Private Shared Function GetCodeDT(ByVal parTable As String, ByVal parCodeField As String, ByVal parNameField As String, ByVal parPrefix As String,
                                          ByVal parSelectField As String, ByVal parWorkYear As Integer, ByVal parDateStr As String,
                                          ByVal parLevelStr As String, ByVal parJoinCodeFlag As String, ByVal parGetFlag As Integer,
                                          ByVal parPlanLinkFlag As Boolean, ByVal parPlanCode As String) As DataTable
            Dim paraCollection As New DBBaseTool.ParameterCollection
            '年度為 0 時取日期的年度
            If parWorkYear = 0 Then parWorkYear = WebDateFun.GetWorkCYear(parDateStr)
            ' With no date either, the year is today's ROC year; with "2023/05/01,2023/06/30" it
            ' is 2023 - 1911 = 112.
            paraCollection.Add(New SqlParameter("@year", SqlDbType.SmallInt) With {.Value = parWorkYear})

            ' A parSelectField that is not Nothing replaces the whole select list, without
            ' DISTINCT. By default Code is the year, parJoinCodeFlag, then the code, e.g.
            ' 112:5101, which StrFun.atoi reads back as 112. DISTINCT drops the duplicates that
            ' the B join adds.
            Dim strSQL As String = "SELECT " & If(parSelectField, "DISTINCT " & If(parJoinCodeFlag <> "", "LTRIM(STR(A.codCodeVer))+'" & parJoinCodeFlag & "'+", "") &
                                                  "A." & parCodeField & " As Code, A." & parNameField & " As Name")
            strSQL &= " FROM " & parTable & " A"
            ' B holds each code of the same year that starts with A's code and has at least one
            ' more character (the _ in '_%'), e.g. 5101 and 510101 under 51.
            If parGetFlag > 0 Then strSQL &= " LEFT OUTER JOIN " & parTable & " B ON A.codCodeVer=B.codCodeVer AND B." & parCodeField & " LIKE A." & parCodeField & " + '_%'"

            ' Every A. in strWhere has a space before it, and the Replace for parGetFlag 2 relies
            ' on that space to swap in B.
            Dim strWhere As String = " A.codCodeVer=@year"
            If parDateStr <> "" Then
                ' Doubling the string lets one date serve as both ends: "2023/05/01" gives start
                ' and stop 2023/05/01, and "2023/05/01,2023/06/30" gives those two dates. A month
                ' alone, "2023/05", runs from 2023/05/01 to 2023/05/31.
                Dim dates() As String = Split(parDateStr & "," & parDateStr, ",")
                paraCollection.Add(New SqlParameter("@start", SqlDbType.VarChar) With {.Value = WebDateFun.StrToDate(dates(0))})
                paraCollection.Add(New SqlParameter("@stop", SqlDbType.VarChar) With {.Value = WebDateFun.StrToDate(dates(1), 31)})
                ' A code with no create date counts as created. A stopped code is kept only if its
                ' stop date falls after the start, and a stop flag of Y with no stop date drops
                ' the row.
                strWhere &= " AND ISNULL( A." & parPrefix & "CreateDate,'')<=@stop AND ( ISNULL( A." & parPrefix & "StopFlag,'')<>'Y' OR A." & parPrefix & "StopDate>@start)"
            End If
            If StrFun.atoi(parLevelStr) <> 0 Then
                paraCollection.Add(New SqlParameter("@level", SqlDbType.SmallInt) With {.Value = StrFun.atoi(parLevelStr)})
                ' Only the leading integer of parLevelStr is used, so "3" keeps codes whose level
                ' is 3 or more, while "0" or text leaves the level unfiltered.
                strWhere &= " AND A." & parPrefix & "Level>=@level"
            End If
            If parPlanLinkFlag Then
                paraCollection.Add(New SqlParameter("@plan", SqlDbType.VarChar) With {.Value = parPlanCode})
                strWhere &= " AND EXISTS (SELECT * FROM codPlanOutlay L WHERE L.codCodeVer= A.codCodeVer AND L.oulOutlayCode= A.oulOutlayCode AND L.plnPlanCode LIKE @plan)"
            End If
            strSQL &= " WHERE (" & strWhere & ")"
            If parGetFlag = 2 Then
                ' Flag 2 also accepts a row whose descendant B meets the conditions, so the
                ' parents of every match come back too.
                strSQL &= " OR (" & strWhere.Replace(" A.", " B.") & ")"
            ElseIf parGetFlag = 1 Then
                ' Flag 1 keeps rows with no descendant at all, and a descendant counts even when
                ' it fails the date or level conditions.
                strSQL &= " AND B." & parCodeField & " IS NULL"
            End If
            Return DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(strSQL & " ORDER BY 1", paraCollection))
        End Function
    End Class
End Namespace
