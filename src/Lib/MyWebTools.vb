Namespace Global.MyWebTools
    Public Class WebMsgBox
        '目的: 以瀏覽器 alert 顯示訊息(同 ToolsFun.WebMsgFun.Show)
        Public Shared Sub Show(ByVal parMsg As String)
            ToolsFun.WebMsgFun.Show(parMsg)
        End Sub
    End Class
End Namespace
