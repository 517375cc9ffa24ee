Namespace Global.InformationSecurityDefense
    Public Class Defense_XSS
        '目的: 將標記字元 < > 轉為 HTML 實體;引號保留(結果會接在 SQL 之後)。parMode 0: 只處理標記字元
        Public Shared Function XSSHtmlEncode(ByVal parText As String, ByVal parMode As Integer) As String
            Return (parText & "").Replace("<", "&lt;").Replace(">", "&gt;")
        End Function
    End Class
End Namespace
