Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MyDBTools

Namespace Global.ToolsFun
    Public Module StrFun
        '目的: 取字串開頭的整數,如 "112:5101" 得 112,開頭非數字得 0
        Public Function atoi(ByVal parStr As String) As Integer
            ' Digits are read only up to the first other character: " 42abc" gives 42, "-5" gives
            ' 0 because no sign is read, and Nothing gives 0. A digit run too long for Integer
            ' makes TryParse fail and also gives 0.
            Dim s As String = Trim(parStr & "")
            Dim n As Integer = 0
            While n < s.Length AndAlso Char.IsDigit(s(n))
                n += 1
            End While
            Dim ret As Integer
            Integer.TryParse(s.Substring(0, n), ret)
            Return ret
        End Function
    End Module

    Public Module MsDbFun
        '目的: 執行 SQL 傳回第一列第一欄；未給命令時自開連線及交易並 Commit(parTimeOut 保留呼叫端的位置,呼叫端都給 -1)
        Public Function GetDbVal(ByVal parSql As String, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing,
                                 Optional ByVal parSqlTrans As SqlTransaction = Nothing, Optional ByVal parTimeOut As Integer = -1) As Object
            Return Execute(parSql, parSqlCm, parSqlCn, parSqlTrans, True)
        End Function

        '目的: 執行 SQL 傳回影響筆數；未給命令時自開連線及交易並 Commit
        Public Function GetDbExec(ByVal parSql As String, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing,
                                  Optional ByVal parSqlTrans As SqlTransaction = Nothing, Optional ByVal parTimeOut As Integer = -1) As Integer
            Return Execute(parSql, parSqlCm, parSqlCn, parSqlTrans, False)
        End Function

        Private Function Execute(ByVal parSql As String, ByVal parSqlCm As SqlCommand, ByVal parSqlCn As SqlConnection,
                                 ByVal parSqlTrans As SqlTransaction, ByVal parScalar As Boolean) As Object
            ' Any connection that CheckConnection opens lands in Execute's own ByVal copies, never
            ' in the caller's variables. A command passed in has its parameters cleared, so parSql
            ' must carry its values inline, and that command's transaction is left to the caller.
            Dim trans As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, Nothing, parSql)
            Try
                Execute = If(parScalar, DBSQLTool.GetDBVal(parSqlCm), parSqlCm.ExecuteNonQuery())
                ' This commits only when this call opened the transaction. An exception rolls it
                ' back and is rethrown, and the Finally closes the connection either way.
                If trans Then parSqlTrans.Commit()
            Catch
                If trans Then parSqlTrans.Rollback()
                Throw
            Finally
                If trans Then DBSQLTool.CloseCn(parSqlCn)
            End Try
        End Function

        Public Function GetDbTable(ByVal parSql As String) As DataTable
            Return DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(parSql, Nothing))
        End Function

        Public Function GetDbTable(ByVal parSqlCm As SqlCommand) As DataTable
            Return DBSQLTool.GetDBTable(parSqlCm)
        End Function
    End Module

    Public Module WebDateFun
        '目的: 取民國年(西元年 - 1911)；未給日期為今天
        Public Function GetWorkCYear(ByVal parDate As String) As Integer
            ' Nothing equals "", so both give today's year, e.g. 2024 gives 113; otherwise only
            ' the first date of a comma-separated range counts.
            If parDate = "" Then Return Today.Year - 1911
            ' The date must carry a western year: "2023/05/01" gives 112.
            Return CInt(Split(StrToDate(Split(parDate, ",")(0)), "/")(0)) - 1911
        End Function

        '目的: 日期字串轉為補零的 yyyy/MM/dd；字串無日時以 parDay 代替(預設 1)
        Public Function StrToDate(ByVal parStr As String, Optional ByVal parDay As Integer = 1) As String
            Dim parts() As String = Trim(parStr).Split("/"c, "-"c)
            ' Missing parts take defaults: "2023-5" gives 2023/05/01, or 2023/05/31 with parDay
            ' 31. The day is not checked against the month, so "2023/02" with 31 gives 2023/02/31.
            Dim intDay As Integer = If(parts.Length > 2, atoi(parts(2)), parDay)
            Return String.Format("{0:0000}/{1:00}/{2:00}", atoi(parts(0)), If(parts.Length > 1, atoi(parts(1)), 1), intDay)
        End Function
    End Module

    Public Module WebDDListFun
        '目的: 以 DataTable 的 Code/Name 填入下拉選單,第一項為 parFirstText(值為 parFirstValue);parShowCode 決定名稱前是否加代碼
        <Extension()>
        Public Sub SetItems(ByVal parDDL As DropDownList, ByVal parDT As DataTable, Optional ByVal parFirstText As String = Nothing,
                            Optional ByVal parFirstValue As String = Nothing, Optional ByVal parAppend As Boolean = False,
                            Optional ByVal parShowCode As Boolean = True)
            If Not parAppend Then parDDL.Items.Clear()
            If parFirstText IsNot Nothing Then parDDL.Items.Add(New ListItem(parFirstText, parFirstValue & ""))
            For Each row As DataRow In parDT.Rows
                ' When parShowCode is set, the text is the code, a space and the name; the value
                ' is always the code, and a DBNull code becomes "".
                parDDL.Items.Add(New ListItem(If(parShowCode, row("Code") & " ", "") & row("Name"), row("Code") & ""))
            Next
        End Sub

        '目的: 選取值為 parValue 的項目,找不到時選 parDefaultIdx
        Public Sub SetItem(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parText As String, ByVal parDefaultIdx As Integer)
            ' FindIdx gives -1 when no item has that value, and parText is not used. A default
            ' index outside the list leaves nothing selected.
            Dim idx As Integer = FindIdx(parItems, parValue)
            If idx < 0 Then idx = parDefaultIdx
            For i As Integer = 0 To parItems.Count - 1
                parItems(i).Selected = (i = idx)
            Next
        End Sub

        <Extension()>
        Public Sub AddItem(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parText As String)
            parItems.Add(New ListItem(parText, parValue))
        End Sub

        <Extension()>
        Public Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As String) As Integer
            Return parItems.IndexOf(parItems.FindByValue(parValue))
        End Function
    End Module

    Public Module WebMsgFun
        '目的: 在頁面載入後以瀏覽器 alert 顯示訊息
        Public Sub Show(ByVal parMsg As String)
            Dim page As Page = TryCast(HttpContext.Current.Handler, Page)
            If page Is Nothing Then Exit Sub
            ' The message itself is the script key, so the same message shown twice in one request
            ' appears once. JavaScriptStringEncode keeps quotes in the message from ending the
            ' alert string.
            page.ClientScript.RegisterStartupScript(GetType(WebMsgFun), parMsg, "alert('" & HttpUtility.JavaScriptStringEncode(parMsg) & "');", True)
        End Sub
    End Module
End Namespace
