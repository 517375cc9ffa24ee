Option Strict On
Option Explicit On


Partial Public Class FrmActAccSubjectKind

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''txt_askCodeVer 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txt_askCodeVer As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ddl_DepName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ddl_DepName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddl_AccKindName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ddl_AccKindName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddl_PlanName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ddl_PlanName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddl_OulName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ddl_OulName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txt_askOrderNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txt_askOrderNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btn_Add 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btn_Add As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_Edit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btn_Edit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_Delete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btn_Delete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_Save 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btn_Save As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_Cancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btn_Cancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_Search 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btn_Search As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_Copy 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btn_Copy As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_Print 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btn_Print As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txt_SearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txt_SearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_WhereTxt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txt_WhereTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txt_OrderTxt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txt_OrderTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''lbl_RecordCnt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents lbl_RecordCnt As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txt_PageQty 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents txt_PageQty As Global.System.Web.UI.WebControls.TextBox
End Class
