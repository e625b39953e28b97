Partial Public Class FrmPrint

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBBDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBBDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBEDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBEDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Label2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDLBgtDepName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLBgtDepName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBAcmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLWorkDepName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLWorkDepName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBAcmWorkUserName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmWorkUserName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLPassFlag As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLMoneyKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLMoneyKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLPlanName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLPlanName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLOul 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBPayName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBPayName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLRptName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLRptName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''BtnRptCover 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnRptCover As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''UCEDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCEDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCBDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCBDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''DataGrid2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計器檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DataGrid2 As Global.System.Web.UI.WebControls.DataGrid
End Class
