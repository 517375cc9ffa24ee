Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.MyDBTools
    Public Class DBBaseTool
        '目的: SqlCommand 參數集合
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class
    End Class

    Public Class DBSQLTool
        '目的: 以 Web.config 的連線字串建立連線(未開啟)
        Public Shared Function CreateConnection() As SqlConnection
            ' Each call gives a new, closed connection from the connection string named
            ' DBConnection.
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("DBConnection").ConnectionString)
        End Function

        '目的: 命令為 Nothing 時開啟連線、交易及命令並傳回 True(由呼叫端 Commit)；否則只把 SQL 及參數放入既有命令並傳回 False
        Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection,
                                               Optional ByVal parParameters As DBBaseTool.ParameterCollection = Nothing,
                                               Optional ByVal parSql As String = Nothing) As Boolean
            ' The ByRef arguments hand the new connection, transaction and command back to the
            ' caller. When this returns True, the caller owns the commit or rollback and the
            ' closing, and each later command on parSqlCm runs in that transaction.
            Dim opened As Boolean = parSqlCm Is Nothing
            If opened Then
                parSqlCn = CreateConnection()
                parSqlCn.Open()
                parSqlTrans = parSqlCn.BeginTransaction()
                parSqlCm = parSqlCn.CreateCommand()
                parSqlCm.Transaction = parSqlTrans
            End If
            parSqlCm.CommandText = parSql
            ' Clearing first stops a reused command from carrying the previous statement's
            ' parameters; with Nothing, the command ends up with none.
            parSqlCm.Parameters.Clear()
            If parParameters IsNot Nothing Then parSqlCm.Parameters.AddRange(parParameters.ToArray())
            Return opened
        End Function

        '目的: 執行命令並傳回第一列第一欄
        Public Shared Function GetDBVal(ByVal parSqlCm As SqlCommand) As Object
            Return parSqlCm.ExecuteScalar()
        End Function

        '目的: 建立帶參數的命令(尚無連線)
        Public Shared Function CreateSqlCommand(ByVal parSql As String, ByVal parParameters As DBBaseTool.ParameterCollection) As SqlCommand
            Dim cm As New SqlCommand(parSql)
            ' An SqlParameter can belong to only one command, so the same ParameterCollection
            ' cannot be passed to a second CreateSqlCommand.
            If parParameters IsNot Nothing Then cm.Parameters.AddRange(parParameters.ToArray())
            Return cm
        End Function

        '目的: 執行查詢傳回 DataTable；命令沒有連線時以新連線執行後關閉
        Public Shared Function GetDBTable(ByVal parSqlCm As SqlCommand) As DataTable
            ' A command that already has a connection, as from CheckConnection, runs on it
            ' unchanged. A command from CreateSqlCommand gets a new connection, which Fill opens
            ' and the Finally closes even when the query fails.
            Dim own As Boolean = parSqlCm.Connection Is Nothing
            If own Then parSqlCm.Connection = CreateConnection()
            Try
                Dim dt As New DataTable
                Using da As New SqlDataAdapter(parSqlCm)
                    da.Fill(dt)
                End Using
                Return dt
            Finally
                If own Then CloseCn(parSqlCm.Connection)
            End Try
        End Function

        Public Shared Sub CloseCn(ByVal parSqlCn As SqlConnection)
            If parSqlCn IsNot Nothing Then parSqlCn.Close()
        End Sub
    End Class
End Namespace
