' Declares the state and server-control fields of an ASP.NET Web Forms page partial class that has
' no methods of its own. The public fields carry display settings: a money-unit integer and string
' codes for type, function, data kind, edit mode and display path. The private fields keep money,
' level, default-department and plan flags. The designer region holds one typed reference per
' server control, which the rest of the class reads and handles.
Imports System.Data.SqlClient
Imports DB.Budget.DAT
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT                   ''联审表
Imports DB.DbSum
Imports DB.BaseSql.DAT
Imports DB.BaseSql.BIZ
Imports DB.Base.Tools
Imports DB.Base.BIZ
Imports System.Web.HttpContext
Imports ComponentArt.UIEditor
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DB.Base.DAT
Imports RightManage
Imports ComponentArt.Web.UI
Imports DB.BasicData.BIZ
Partial Public Class FrmBudget
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' An Integer field starts at 0 until it is set, so nothing should divide by it before it is
    ''' assigned.
    ''' </summary>
    Public intUnitDol As Integer    ''记录金额显示单位
    Public strShowType As String    ''记录显示（输入）类型
    Public strFunType As String     ''记录功能类型
    Public strDataType As String    ''记录数据类型
    ''' <summary>
    ''' Public fields can be read from inline expressions in the page markup as well as from code.
    ''' </summary>
    Public strModFlag As String = "0" ''记录是否显示可修改的0 可修改，1不可修改，2调整用的界面

    Public strShowPath As String    ''记录汇总或职能显示的方法，是全系统显示还是部门显示

    ''' <summary>
    ''' These flags are Strings rather than Booleans, so any checks on them must compare against
    ''' string literals such as "1" or "2".
    ''' </summary>
    Private strMoneyFlag As String = "1" ''显示金额
    Private strShowOulLevelFlag As String = "2" ''记录是否到支出
    ''' <summary>
    ''' Stays Nothing until assigned, because it has no initializer.
    ''' </summary>
    Private strDefDepCode As String ''记录默认的用户部门代码

    Private strPlanCateCode As String ''记录是否是计划或收项

    ''' <summary>
    ''' ASP.NET builds the page through this parameterless constructor, and the field initializers
    ''' above run before its empty body.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Web 窗体设计器生成的代码 "

    ''' <summary>
    ''' WithEvents lets handlers attach through Handles clauses, and each field name must match a
    ''' control ID in the markup for the page to bind it.
    ''' </summary>
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents LBBgtNo As System.Web.UI.WebControls.Label
    Protected WithEvents CBAccount As System.Web.UI.WebControls.CheckBox
    Protected WithEvents tb_year As System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLBgtSource As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBBgtSourCnt As System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLWorkDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLAccKind As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLBiz As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLOulYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLPlan As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLOutlay As System.Web.UI.WebControls.DropDownList
    Protected WithEvents CBUP As System.Web.UI.WebControls.CheckBox
    Protected WithEvents DDLBgtKindSet As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents UCDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents TBBudget As System.Web.UI.WebControls.TextBox
    Protected WithEvents LBUnitName As System.Web.UI.WebControls.Label
    Protected WithEvents DDLKind As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBMemo As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' These HTML input buttons raise ServerClick, while the WebControls Buttons below raise Click.
    ''' </summary>
    Protected WithEvents BtnPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents BtnAddDetail As System.Web.UI.WebControls.Button
    Protected WithEvents BtnWholeYear As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents BtnHalfYear As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents BtnSeason As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents BtnMonth As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents BtnMonthTotalUp As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBTotal As System.Web.UI.WebControls.TextBox
    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
    Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint As System.Web.UI.WebControls.Button
    Protected WithEvents DDLRpt As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLPassKind As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Hidden inputs post their Value back on every submit, so values written by client script
    ''' reach the server here.
    ''' </summary>
    Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBOrderTxt As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents CBClear As System.Web.UI.WebControls.CheckBox
    Protected WithEvents BtnShowBgt As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Its contents persist across postbacks only through view state, so rebinding order matters.
    ''' </summary>
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid

#End Region

End Class
