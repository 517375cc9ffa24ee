Imports System.Data.SqlClient
Imports System.Web
Imports MyDBTools

Namespace Global.DB.sysMenu.DAT
    ''' <summary>
    ''' Only HavRight triggers the automatic refusal; any other value behaves like None.
    ''' </summary>
    Public Class sysMenuBZ
        Public Enum AutoExitType
            None = 0
            HavRight = 2
        End Enum

        '目的: 檢查選單表(sysMenu)是否開放此作業;parMenuID 為 Nothing 時為目前頁面(檔名不含副檔名)。
        '      parRight 保留呼叫端的參數位置(-1: 不限)。HavRight 時無權限即回應拒絕訊息並結束。
        Public Shared Function CheckMenuID(Optional ByVal parMenuID As String = Nothing, Optional ByVal parRight As Integer = -1,
                                           Optional ByVal parExitType As AutoExitType = AutoExitType.None) As Boolean
            Dim context As HttpContext = HttpContext.Current
            ' A FilePath of /app/Report.aspx gives the ID Report.
            If parMenuID Is Nothing Then parMenuID = System.IO.Path.GetFileNameWithoutExtension(context.Request.FilePath)
            Dim paraCollection As New DBBaseTool.ParameterCollection
            paraCollection.Add(New SqlParameter("@mnuID", SqlDbType.VarChar) With {.Value = parMenuID})
            ' The result depends only on whether a sysMenu row with this ID exists; parRight is
            ' not consulted.
            Dim granted As Boolean = DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(
                "Select mnuID From sysMenu Where mnuID = @mnuID", paraCollection)).Rows.Count > 0
            If Not granted AndAlso parExitType = AutoExitType.HavRight Then
                context.Response.Clear()
                context.Response.StatusCode = 403
                context.Response.Charset = "utf-8"
                context.Response.Write("無此作業權限。")
                ' Response.End stops the page here, so Return is reached only when access is
                ' granted or parExitType is None, and in the None case the caller must act on
                ' False.
                context.Response.End()
            End If
            Return granted
        End Function
    End Class
End Namespace
