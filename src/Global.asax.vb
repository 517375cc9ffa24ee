Imports ToolsFun

''' <summary>
''' Session_Start runs once per new session, so a session that crosses New Year's Day keeps its old
''' default year.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        '預設年度為今天的民國年,兩個頁面都讀取 Session("Default_Year")
        Session("Default_Year") = WebDateFun.GetWorkCYear(Nothing)
    End Sub
End Class
