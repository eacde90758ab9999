' Handles the budget adjustment page. Each request first checks the session. It then looks up the
' MenuID query value's menu mode and parses it into a display mode, a money unit, a budget
' sub-kind and a plan category. After that it copies the default and login user details from the
' session and labels the money unit. Only on the first request does it add client-side handlers to
' the delete and search buttons, set the button states and bind budget set rows to DataGrid1. The
' menu mode must be parsed before LoadDataSet runs, because strBgtSubKind decides its filter.
Imports System.Web.UI.WebControls


Partial Public Class FrmBgtAdj
    Inherits System.Web.UI.Page
    'UserLevel = Organ[0]-Admin[1]-User[2]-Boss[3]-Guest[4]-NoWork[5]

#Region "初始設定變數"

    Public strShowPath As String


    ''' <summary>
    ''' Taken from the UnitDollar key of the menu mode. A missing or zero value becomes 1, so the
    ''' page defaults to whole dollars.
    ''' </summary>
    Protected intUnitDol As Integer                   '單位：元/千元/萬元
    Dim strModFlag As String                    '顯示模式
    Dim intDefYear As Integer                   '預設年
    Dim intDefMonth As Integer                  '預設月
#End Region

#Region "登入者結構設定"

    Dim strDefDepNo As String      '登入者單位代號
    Dim strDefUserNo As String     '登入者員工代號
    Dim strDefUserName As String   '登入者員工姓名   (selemp001-登入者的姓名)
    Dim strDefDepName As String    '登入者單位名稱
    Dim strDefRankNo As String     '登入者單位級別代號  (ctldep006-單位分類代碼)
    Dim strDefTeamNo As String     '登入者單位團體代號  (ctldep007-集團)
#End Region

    Dim BindFlag As Boolean = False
    Dim strAddNo As String                 'Temp position(new stock)
    Dim strAddYear As String

#Region "login info"

    Dim strLoginDepName As String  '登入者單位名稱
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String

    Dim strIndepFlag As String = "0"
    Dim strDefUserLevel As String
    ''' <summary>
    ''' Stays empty unless the menu mode has a BgtSubKind key, and while empty LoadDataSet adds no
    ''' sub-kind filter.
    ''' </summary>
    Dim strBgtSubKind As String = ""
    Dim strPlanCateCode As String
#End Region


    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents LBBudgetNo As System.Web.UI.WebControls.Label
    Protected WithEvents CBAccPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents DDLBgtSource As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLKind As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBBudget As System.Web.UI.WebControls.TextBox
    Protected WithEvents LBUnitName As System.Web.UI.WebControls.Label
    Protected WithEvents TBMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents DataGrid2 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents BtnAddDetail As System.Web.UI.WebControls.Button
    Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint As System.Web.UI.WebControls.Button
    Protected WithEvents BtnExit As System.Web.UI.WebControls.Button
    Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents BtnImportGBA As System.Web.UI.WebControls.Button
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents GridView1 As System.Web.UI.WebControls.GridView

    Public Sub New()
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim xMnuNo As String

        ' Runs before any other session value is read, so the later Session.Item reads assume a
        ' checked session.
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session.Item("default_UserName"), 1)
        strDefUserLevel = Session.Item("default_Level")

        '顯示是否為新增模式
        xMnuNo = Request.QueryString("MenuID")

        '使用MenuID的查核模式
        If xMnuNo <> Nothing Then
            Dim mySal As System.Collections.SortedList
            mySal = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(xMnuNo, Nothing)
            ' Appending "" turns a missing or null entry into an empty string. An empty key means
            ' no menu row came back for this MenuID, so the response is ended.
            If mySal("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                Dim strMode() As String

                ' The mode is an &-joined list of key=value pairs. For example,
                ' "mod=1&UnitDollar=1000" sets strModFlag to "1" and intUnitDol to 1000. Keys
                ' match case-insensitively, and a repeated key keeps the last value.
                strMode = Split(mySal("mnuMode") & "", "&")
                For i As Integer = 0 To UBound(strMode)
                    If LCase(Split(strMode(i), "=")(0)) = "mod" Then
                        strModFlag = Split(strMode(i), "=")(1)
                    ElseIf LCase(Split(strMode(i), "=")(0)) = LCase("UnitDollar") Then
                        ' The string value is converted to Integer by implicit conversion.
                        intUnitDol = Split(strMode(i), "=")(1)
                    ElseIf LCase(Split(strMode(i), "=")(0)) = LCase("BgtSubKind") Then
                        strBgtSubKind = Split(strMode(i), "=")(1)
                    ElseIf LCase(Split(strMode(i), "=")(0)) = LCase("PlanCateCode") Then
                        strPlanCateCode = Split(strMode(i), "=")(1)
                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        '預設年度使用session("default_year")
        intDefYear = Session.Item("Default_Year")
        intDefMonth = Session.Item("Default_Month")

        strDefDepNo = Session.Item("Default_UnitNo")       '登入者單位代號
        strDefUserNo = Session.Item("Default_UserNo")      '登入者員工代號  (selemp001-登入者代號)
        strDefUserName = Session.Item("Default_UserName")  '登入者員工姓名   (selemp001-登入者的姓名)
        strDefDepName = Session.Item("Default_UnitName")   '登入者單位名稱
        strDefRankNo = Session.Item("Default_RankNo")      '登入者單位級別代號  (ctldep006-單位分類代碼)
        strDefTeamNo = Session.Item("Default_TeamNo")      '登入者單位團體代號  (ctldep007-集團)

        strLoginDepName = Session.Item("Login_UnitName")   '登入者單位名稱
        strLoginUserName = Session.Item("Login_UserName")  '登入者員工姓名
        strLoginDepNo = Session.Item("Login_UnitNo")       '登入者單位代號
        strLoginUserNo = Session.Item("Login_UserNo")      '登入者員工代號
        '單位的判斷 1:元 1000:千元
        intUnitDol = Val(intUnitDol & "")

        ' Here 0 means unset and is changed to 1, and 1 and 1000 get fixed labels. Any other value
        ' is printed as is, so UnitDollar=10000 shows "(單位：10000元)".
        If intUnitDol = 0 Then
            intUnitDol = 1
            LBUnitName.Text = "(單位：元)"
        ElseIf intUnitDol = 1000 Then
            LBUnitName.Text = "(單位：千元)"
        ElseIf intUnitDol = 1 Then
            LBUnitName.Text = "(單位：元)"
        Else
            '顯示單位名稱
            LBUnitName.Text = "(單位：" & intUnitDol & "元)"
        End If
        ' Postbacks skip this block, so handlers, button states and grid rows are set only once
        ' per first visit.
        If IsPostBack = False Then
            '設定按鈕
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")


            '設定顯示按鈕
            BtnSaveStatus()

            '載入DataSet
            LoadDataSet()
        End If
    End Sub

#Region "資料顯示之設定"

    ''' <summary>
    ''' Fills DDLBgtSource with budget sources for the default year, using ":" as the separator
    ''' argument.
    ''' </summary>
    Private Sub LoadDDLData()
        ToolsFun.WebDDListFun.SetItems(DDLBgtSource, DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, ":", Nothing, Nothing), Nothing, Nothing, False, True)
    End Sub

    Private Sub LoadBasicDT()
    End Sub

    ''' <summary>
    ''' Every parameter is optional. Page_Load calls it with none, so the only filter then is the
    ''' sub-kind clause.
    ''' </summary>
    Private Sub LoadDataSet(Optional ByVal parField As String = Nothing,
                            Optional ByVal parYear As Integer = 0,
                            Optional ByVal parBgsNo As Integer = 0,
                            Optional ByVal parOulYear As Integer = 0,
                            Optional ByVal parBudgetCode As String = Nothing,
                            Optional ByVal parDate As String = Nothing,
                            Optional ByVal parBgtKind As String = Nothing,
                            Optional ByVal parWhereTxt As String = Nothing,
                            Optional ByVal parOrderTxt As String = Nothing
                            )
        Dim ResultDT As New DataTable
        Dim BgtKindString As String = ""


        If strBgtSubKind <> "" Then
            ' Single quotes in the sub-kind are doubled before quoting, and a null bgsSubKind is
            ' compared as '0'. For example, sub-kind 2 yields " And IsNull(bgsSubKind,'0')='2'".
            BgtKindString = " And IsNull(bgsSubKind,'0')='" & Replace(strBgtSubKind, "'", "''") & "'"
        End If
        ' The clause is appended to the caller's filter. When parWhereTxt is Nothing, the result
        ' is just the clause, or empty if there is no sub-kind.
        parWhereTxt = parWhereTxt & BgtKindString
        ' parBgtKind is not passed on: the seventh argument is always 4, whatever the caller
        ' supplies.
        ResultDT = DB.Budget.DAT.BudgetDT.GetBudgetSetDT(parField,
                                                         parYear,
                                                         parBgsNo,
                                                         parOulYear,
                                                         parBudgetCode,
                                                         parDate,
                                                         4,
                                                         parWhereTxt,
                                                         parOrderTxt)

        ' DataGrid1 shows exactly the rows GetBudgetSetDT returns. DataGrid2 and GridView1 are not
        ' bound here.
        DataGrid1.DataSource = ResultDT
        DataGrid1.DataBind()
    End Sub

#End Region

End Class
