''' <summary>
''' Builds and runs the SQL for the actAccSubjectKind table. The four Get...Sql functions only
''' return command text. The execute functions fill a ParameterCollection, hand it with that text to
''' MyDBTools.DBSQLTool, and run it. A row is picked by code version, department, plan, outlay and
''' account kind, and UpdateData and DeleteData match on all five. Each execute function can work
''' inside a caller's command, connection and transaction passed ByRef; for the write functions, the
''' flag CheckConnection returns decides whether they commit and close these themselves.
''' GetSelectData adds a parameter under exactly the same tests that GetSelectSql uses to add the
''' matching filter, so a change to one needs the same change in the other.
''' </summary>
Public Class ActAccSubjectKind
#Region "SQL String Function"
    '目的: 刪除資料 Sql語法
    Public Shared Function GetDeleteSql() As String

        Dim strSQL As String

        ' All five key columns must match for a row to be removed; "Where 1=1" lets each condition
        ' start with the same " And".
        strSQL = " Delete From  actAccSubjectKind
               Where 1=1 
                   And askCodeVer = @paraskCodeVer
                   And askDepCode = @paraskDepCode
                   And askPlanCode = @paraskPlanCode
                   And askOulCode = @paraskOulCode
                   And askAccKind = @paraskAccKind
"
        Return strSQL

    End Function

    '目的: 更新資料 Sql語法
    Public Shared Function GetEditSql() As String

        Dim strSQL As String

        ' New values come in through the @para... names and the row is found through the
        ' @parOld... names, which is how a key value can be changed; askPlanCodePN and
        ' askOulCodePN are not in the Set list, so an update leaves them as they were.
        strSQL = " Update actAccSubjectKind Set 
               askCodeVer = @paraskCodeVer, askDepCode = @paraskDepCode 
, askPlanCode = @paraskPlanCode, askOulCode = @paraskOulCode 
, askAccKind = @paraskAccKind 
, askOrderNo = @paraskOrderNo 
                    Where 1=1 
                And askCodeVer = @parOldaskCodeVer And askDepCode = @parOldaskDepCode
                And askPlanCode = @parOldaskPlanCode And askOulCode = @parOldaskOulCode
                And askAccKind = @parOldaskAccKind 
"
        Return strSQL

    End Function

    '目的: 新增資料 Sql語法
    Public Shared Function GetInsertSql() As String

        Dim strSQL As String

        ' This is the only statement here that writes askPlanCodePN and askOulCodePN.
        strSQL = " Insert Into actAccSubjectKind ( 
askCodeVer , askDepCode , askPlanCode
 , askOulCode , askAccKind , askPlanCodePN
 , askOulCodePN , askOrderNo                       
                                  ) Values (
@paraskCodeVer , @paraskDepCode , @paraskPlanCode
 , @paraskOulCode , @paraskAccKind , @paraskPlanCodePN
 , @paraskOulCodePN , @paraskOrderNo                       
                            )"
        Return strSQL

    End Function

    '目的: 查詢語法
    Public Shared Function GetSelectSql(Optional paraskCodeVer As Integer = 0, Optional paraskDepCode As String = Nothing, Optional paraskPlanCode As String = Nothing, Optional paraskOulCode As String = Nothing, Optional paraskAccKind As String = Nothing, Optional paraskPlanCodePN As String = Nothing, Optional paraskOulCodePN As String = Nothing, 
                    Optional parSelectTxt As String = Nothing, _
                    Optional parWhereTxt As String = Nothing, _
                    Optional parOrderTxt As String = Nothing) As String

        Dim strSQL As String

        ' VB compares a String with Nothing as if Nothing were an empty string, so both Nothing
        ' and "" mean the default column list; a caller's text replaces the whole Select part,
        ' since the From clause is appended right after it.
        If parSelectTxt <> Nothing Then
            strSQL = parSelectTxt
        Else
            strSQL = " Select 
       A.*
       , DN.dptName As askDepName 
       , P.plnPlanName As askPlanName 
       , O.oulOutlayName As askOulName 
       , K.accKindName As askAccKindName 
"
        End If

        ' Left joins keep every actAccSubjectKind row even when no name row matches, leaving that
        ' name column null; the plan and outlay lookups also match on code version.
        strSQL &= "  From  actAccSubjectKind  A 
  Left Join codDepartName DN On DN.dptCode=askDepCode 
  Left Join codPlanCode P On P.codCodeVer=A.askCodeVer And P.plnPlanCode=A.askPlanCode 
  Left Join codOutlayCode O On O.codCodeVer=A.askCodeVer And O.oulOutlayCode=A.askOulCode 
  Left Join codAccKindName K On K.accKind=A.askAccKind  
   Where 1=1 
"

        ' A filter is added only when its argument is set: a code version above 0, or a string
        ' that is neither Nothing nor empty; e.g. paraskCodeVer:=3 with paraskDepCode:="D1" adds
        ' two conditions and leaves the other columns unfiltered.
        If paraskCodeVer > 0 Then strSQL &= " And askCodeVer =  @paraskCodeVer"
        If paraskDepCode <> Nothing Then strSQL &= " And askDepCode =  @paraskDepCode"
        If paraskPlanCode <> Nothing Then strSQL &= " And askPlanCode =  @paraskPlanCode"
        If paraskOulCode <> Nothing Then strSQL &= " And askOulCode =  @paraskOulCode"
        If paraskAccKind <> Nothing Then strSQL &= " And askAccKind =  @paraskAccKind"
        If paraskPlanCodePN <> Nothing Then strSQL &= " And askPlanCodePN =  @paraskPlanCodePN"
        If paraskOulCodePN <> Nothing Then strSQL &= " And askOulCodePN =  @paraskOulCodePN"

        ' parWhereTxt is appended with no separator, so it must begin with its own space and And,
        ' e.g. " And askOrderNo > 0".
        If parWhereTxt <> Nothing Then strSQL &= parWhereTxt

        ' Without parOrderTxt the result is sorted by " 1 ", the first column of the select list;
        ' a caller's text goes straight after Order By, so it must not repeat those words.
        strSQL &= "  Order By  "
        If parOrderTxt <> Nothing Then
            strSQL &= parOrderTxt
        Else
            strSQL &= "  1  "
        End If

        Return strSQL

    End Function
#End Region


#Region "SQL Execute Function"
    '目的: 更新資料
    Public Shared Function UpdateData(ByVal parAskCodeVer As Integer, ByVal parAskDepCode As String, ByVal parAskPlanCode As String, ByVal parAskOulCode As String, ByVal parAskAccKind As String, Optional ByVal parAskOrderNo As Integer = 0, Optional ByVal parOldAskCodeVer As Integer = 0, Optional ByVal parOldAskDepCode As String = Nothing, Optional ByVal parOldAskPlanCode As String = Nothing, Optional ByVal parOldAskOulCode As String = Nothing, Optional ByVal parOldAskAccKind As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        ' Returns "Y" when the statement runs and rethrows otherwise; the parameters carry the new
        ' key, the old key that locates the row, and the order number.
        Dim paraCollection As New MyDBTools.DBBaseTool.ParameterCollection
        Dim paraItem As SqlClient.SqlParameter
        Dim trans As Boolean

        paraItem = New SqlClient.SqlParameter("@parAskCodeVer", SqlDbType.SmallInt, 0)
        paraItem.Value = parAskCodeVer
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskDepCode", SqlDbType.VarChar, 0)
        paraItem.Value = parAskDepCode
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskPlanCode", SqlDbType.VarChar, 0)
        paraItem.Value = parAskPlanCode
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskOulCode", SqlDbType.VarChar, 0)
        paraItem.Value = parAskOulCode
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskAccKind", SqlDbType.VarChar, 0)
        paraItem.Value = parAskAccKind
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parOldAskCodeVer", SqlDbType.SmallInt, 0)
        ' Each old-key value falls back to the new one when not given (0 for the version, Nothing
        ' or "" for strings); e.g. UpdateData(3, "D1", "P1", "O1", "K1", 5) finds the row by its
        ' current key, rewrites the key to itself and only sets askOrderNo to 5.
        paraItem.Value = IIf(parOldAskCodeVer > 0, parOldAskCodeVer, parAskCodeVer)
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parOldAskDepCode", SqlDbType.VarChar, 0)
        paraItem.Value = IIf(parOldAskDepCode <> "", parOldAskDepCode, parAskDepCode)
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parOldAskPlanCode", SqlDbType.VarChar, 0)
        paraItem.Value = IIf(parOldAskPlanCode <> "", parOldAskPlanCode, parAskPlanCode)
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parOldAskOulCode", SqlDbType.VarChar, 0)
        paraItem.Value = IIf(parOldAskOulCode <> "", parOldAskOulCode, parAskOulCode)
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parOldAskAccKind", SqlDbType.VarChar, 0)
        paraItem.Value = IIf(parOldAskAccKind <> "", parOldAskAccKind, parAskAccKind)
        paraCollection.Add(paraItem)

        paraItem = New SqlClient.SqlParameter("@parAskOrderNo", SqlDbType.SmallInt, 0)
        ' An order number of 0 or less is stored as database NULL, not as 0.
        paraItem.Value = IIf(parAskOrderNo > 0, parAskOrderNo, SqlTypes.SqlInt16.Null)
        paraCollection.Add(paraItem)

        ' CheckConnection gets the command, transaction and connection ByRef together with the SQL
        ' and parameters, and the command is executed next, so it has to come back usable. When it
        ' returns True this method owns the transaction and connection, commits or rolls back, and
        ' disposes them in Finally; when it returns False they stay open for the caller to finish.
        trans = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paraCollection, GetEditSql())
        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If trans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' Rollback happens only for a transaction this method owns; inside a caller's
            ' transaction the error is rethrown and the caller decides.
            If trans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If trans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

    '目的: 新增資料
    Public Shared Function InsertData(ByVal parAskCodeVer As Integer, ByVal parAskDepCode As String, ByVal parAskPlanCode As String, ByVal parAskOulCode As String, ByVal parAskAccKind As String, ByVal parAskPlanCodePN As String, ByVal parAskOulCodePN As String, Optional ByVal parAskOrderNo As Integer = 0, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        Dim paraCollection As New MyDBTools.DBBaseTool.ParameterCollection
        Dim paraItem As SqlClient.SqlParameter
        Dim trans As Boolean

        paraItem = New SqlClient.SqlParameter("@parAskCodeVer", SqlDbType.SmallInt, 0)
        paraItem.Value = parAskCodeVer
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskDepCode", SqlDbType.VarChar, 0)
        paraItem.Value = parAskDepCode
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskPlanCode", SqlDbType.VarChar, 0)
        paraItem.Value = parAskPlanCode
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskOulCode", SqlDbType.VarChar, 0)
        paraItem.Value = parAskOulCode
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskAccKind", SqlDbType.VarChar, 0)
        paraItem.Value = parAskAccKind
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskPlanCodePN", SqlDbType.VarChar, 0)
        paraItem.Value = parAskPlanCodePN
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskOulCodePN", SqlDbType.VarChar, 0)
        paraItem.Value = parAskOulCodePN
        paraCollection.Add(paraItem)

        paraItem = New SqlClient.SqlParameter("@parAskOrderNo", SqlDbType.SmallInt, 0)
        ' As in UpdateData, 0 or less becomes NULL.
        paraItem.Value = IIf(parAskOrderNo > 0, parAskOrderNo, SqlTypes.SqlInt16.Null)
        paraCollection.Add(paraItem)

        ' Same ownership rule as UpdateData: a True flag means this call commits, rolls back and
        ' closes.
        trans = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paraCollection, GetInsertSql())
        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If trans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If trans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If trans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

    '目的: 刪除資料
    Public Shared Function DeleteData(ByVal parAskCodeVer As Integer, ByVal parAskDepCode As String, ByVal parAskPlanCode As String, ByVal parAskOulCode As String, ByVal parAskAccKind As String, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String

        ' Returns "Y" whenever the statement runs without an exception, even if no row matched,
        ' since nothing here checks an affected-row count.
        Dim paraCollection As New MyDBTools.DBBaseTool.ParameterCollection
        Dim paraItem As SqlClient.SqlParameter
        Dim trans As Boolean

        paraItem = New SqlClient.SqlParameter("@parAskCodeVer", SqlDbType.SmallInt, 0)
        paraItem.Value = parAskCodeVer
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskDepCode", SqlDbType.VarChar, 0)
        paraItem.Value = parAskDepCode
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskPlanCode", SqlDbType.VarChar, 0)
        paraItem.Value = parAskPlanCode
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskOulCode", SqlDbType.VarChar, 0)
        paraItem.Value = parAskOulCode
        paraCollection.Add(paraItem)
        paraItem = New SqlClient.SqlParameter("@parAskAccKind", SqlDbType.VarChar, 0)
        paraItem.Value = parAskAccKind
        paraCollection.Add(paraItem)

        trans = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paraCollection, GetDeleteSql())
        Try
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)
            If trans Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If trans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If trans Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

    '目的: 查詢資料
    Public Shared Function GetSelectData(Optional ByVal parAskCodeVer As Integer = 0, Optional ByVal parAskDepCode As String = Nothing, Optional ByVal parAskPlanCode As String = Nothing, Optional ByVal parAskOulCode As String = Nothing, Optional ByVal parAskAccKind As String = Nothing, Optional ByVal parAskPlanCodePN As String = Nothing, Optional ByVal parAskOulCodePN As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Try

            Dim strSQL As String
            Dim paraCollection As New MyDBTools.DBBaseTool.ParameterCollection

            Dim paraItem As SqlClient.SqlParameter

            ' Each parameter is added under the same test GetSelectSql uses for its filter, so the
            ' command carries a value exactly for each condition that appears in the text.
            If parAskCodeVer > 0 Then
                paraItem = New SqlClient.SqlParameter("@parAskCodeVer", SqlDbType.SmallInt, 0)
                paraItem.Value = parAskCodeVer
                paraCollection.Add(paraItem)
            End If
            If parAskDepCode <> Nothing Then
                paraItem = New SqlClient.SqlParameter("@parAskDepCode", SqlDbType.VarChar, 0)
                paraItem.Value = parAskDepCode
                paraCollection.Add(paraItem)
            End If
            If parAskPlanCode <> Nothing Then
                paraItem = New SqlClient.SqlParameter("@parAskPlanCode", SqlDbType.VarChar, 0)
                paraItem.Value = parAskPlanCode
                paraCollection.Add(paraItem)
            End If
            If parAskOulCode <> Nothing Then
                paraItem = New SqlClient.SqlParameter("@parAskOulCode", SqlDbType.VarChar, 0)
                paraItem.Value = parAskOulCode
                paraCollection.Add(paraItem)
            End If
            If parAskAccKind <> Nothing Then
                paraItem = New SqlClient.SqlParameter("@parAskAccKind", SqlDbType.VarChar, 0)
                paraItem.Value = parAskAccKind
                paraCollection.Add(paraItem)
            End If
            If parAskPlanCodePN <> Nothing Then
                paraItem = New SqlClient.SqlParameter("@parAskPlanCodePN", SqlDbType.VarChar, 0)
                paraItem.Value = parAskPlanCodePN
                paraCollection.Add(paraItem)
            End If
            If parAskOulCodePN <> Nothing Then
                paraItem = New SqlClient.SqlParameter("@parAskOulCodePN", SqlDbType.VarChar, 0)
                paraItem.Value = parAskOulCodePN
                paraCollection.Add(paraItem)
            End If

            ' Arguments are passed in GetSelectSql's own order, so the filters built there match
            ' the parameters collected above.
            strSQL = GetSelectSql(parAskCodeVer, parAskDepCode, parAskPlanCode, parAskOulCode, parAskAccKind, parAskPlanCodePN, parAskOulCodePN, parSelectTxt, parWhereTxt, parOrderTxt)
            Dim selectcmd As SqlClient.SqlCommand = MyDBTools.DBSQLTool.CreateSqlCommand(strSQL, paraCollection)
            '呼叫端給的連線及交易一併使用(未給時 GetDBTable 自行開關連線)
            selectcmd.Connection = parSqlCn
            selectcmd.Transaction = parTrans

            ' The result is whatever table GetDBTable fills from the command.
            Return MyDBTools.DBSQLTool.GetDBTable(selectcmd)
        Catch ex As Exception
            Throw ex
        Finally
            '交易未完成的連線由呼叫端關閉
            If parTrans Is Nothing Then MyDBTools.DBSQLTool.CloseCn(parSqlCn)
        End Try
    End Function

#End Region

End Class
