Option Strict On
Option Explicit On


Partial Public Class FrmSortBudget

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''當修改欄位宣告，請在設計工具中，將宣告從設計工具程式碼檔案，
    '''移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''DDLDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''當修改欄位宣告，請在設計工具中，將宣告從設計工具程式碼檔案，
    '''移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLPlan 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''當修改欄位宣告，請在設計工具中，將宣告從設計工具程式碼檔案，
    '''移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLOutlay 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''當修改欄位宣告，請在設計工具中，將宣告從設計工具程式碼檔案，
    '''移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLOutlay As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBPlanName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''當修改欄位宣告，請在設計工具中，將宣告從設計工具程式碼檔案，
    '''移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBPlanName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Label1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''當修改欄位宣告，請在設計工具中，將宣告從設計工具程式碼檔案，
    '''移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Button1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''當修改欄位宣告，請在設計工具中，將宣告從設計工具程式碼檔案，
    '''移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Button1 As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
