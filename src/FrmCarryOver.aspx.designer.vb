Option Strict On
Option Explicit On


Partial Public Class FrmCarryOver

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Label1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''CBLOutlay 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CBLOutlay As Global.System.Web.UI.WebControls.CheckBoxList

    '''<summary>
    '''Label2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TBNextYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TBNextYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TBYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLWorkDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLPlan 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLOul 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBacmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TBacmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnList 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BtnList As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCarryNext 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BtnCarryNext As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''LBVisaTotal 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LBVisaTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LBVisaLeftTotal 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LBVisaLeftTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''LBCarryTotal 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LBCarryTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DataGrid2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DataGrid2 As Global.System.Web.UI.WebControls.DataGrid
End Class
