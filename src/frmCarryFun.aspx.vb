Imports DB.LSBAct.DAT
Imports ToolsFun.MsDbFun
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun.WebCookieFun
Imports DB.Budget.DAT
Imports DB.BaseSql.DAT
Imports ToolsFun.WebDDListFun
Imports DB.BasicData.DAT
Imports ToolsFun.WebMsgFun
Imports DB.Base.BIZ
Imports MyDBTools


''' <summary>
''' One instance serves one request, so every field below starts at its declared value each time and
''' is refilled by Page_Load before any handler reads it; only what the controls keep in view state
''' survives a postback.
''' </summary>
Public Class FrmCarryFun
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Filled by LoadDDLData from the next year's plan codes; the values of its checked items are
    ''' joined with commas into the reason text that BtnCarryNext_Click hands to the next-year carry
    ''' call.
    ''' </summary>
    Protected WithEvents CBLOutlay As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Read with Val in BtnCarryNext_Click, so empty or non-numeric text reaches the carry call as
    ''' 0.
    ''' </summary>
    Protected WithEvents TBNextYear As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Holds the working year; LoadDataSet and LoadDataSetNextYear convert its text to Integer
    ''' directly, so it has to hold digits, while BtnList_Click goes through Val.
    ''' </summary>
    Protected WithEvents TBYear As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Matched exactly, not by prefix, against the resolved word number in GetReserveSql; leaving
    ''' it empty drops that filter.
    ''' </summary>
    Protected WithEvents TBacmWordNum As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Its selected value becomes parBgtDepCode; an empty selection compares equal to Nothing and
    ''' drops the budget-unit filter.
    ''' </summary>
    Protected WithEvents DDLBgtDep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Values look like 'version:code' from LoadOulData; GetReserveDT keeps only the part after the
    ''' colon.
    ''' </summary>
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents BtnList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnCarryNext As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' LBVisaTotal and LBVisaLeftTotal show LoadDataSet's sums of acvMoney and TotalMoneyUnPaid,
    ''' counted only over rows whose DoneFlag is 0.
    ''' </summary>
    Protected WithEvents LBVisaTotal As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LBVisaLeftTotal As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Current-year rows from LoadDataSet; BtnCarryNext_Click and HideCBdgSelect read its template
    ''' controls back by ID and use Cells(6) as the word number, so those IDs and that cell position
    ''' must match the grid's columns.
    ''' </summary>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Shows LoadDataSetNextYear's acvMoney sum over every next-year row, with no DoneFlag
    ''' condition.
    ''' </summary>
    Protected WithEvents LBCarryTotal As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Next-year rows whose base record has acmBgtKind '1'; BtnDelete_Click reads its labels, and
    ''' HideCBdgSelect2 decides which of its checkboxes can be used.
    ''' </summary>
    Protected WithEvents DataGrid2 As Global.System.Web.UI.WebControls.DataGrid

    '系統變數：
    Dim intDefYear, intDefMonth As Integer
    ''' <summary>
    ''' strDefDepNo is passed to GetDepDT for the budget-unit list outside mode '2', and
    ''' strDefTeamNo goes into every pay header BtnCarryNext_Click writes.
    ''' </summary>
    Dim strDefDepNo, strDefUserNo, strDefUserName, strDefDepName, strDefRankNo, strDefTeamNo As String
    ''' <summary>
    ''' Login values are kept apart from the Default_ ones: pay deletes and inserts record the login
    ''' user and unit, while the lists and the plan date use the default unit and year.
    ''' </summary>
    Dim strLoginDepName, strLoginUserName, strLoginDepNo, strLoginUserNo As String
    ''' <summary>
    ''' Taken from the 'mod' key of the menu mode; only the value '2' changes anything here, giving
    ''' the budget-unit list no unit argument.
    ''' </summary>
    Dim strModFlag As String '歲入歲出模式
    ''' <summary>
    ''' Default '1' adds the temp-pay offset subqueries, the temp-pay join and the temp-pay branch
    ''' of the final filter to GetReserveSql; '0' zeroes TotalTempPayLeft and drops those parts, and
    ''' any other value drops them too but leaves TotalTempPayLeft equal to TotalTempPaid.
    ''' </summary>
    Dim strCntTmpPayFlag As String = "1"
    ''' <summary>
    ''' Default '1'; Page_Load turns an empty menu value into '0'. In BtnCarryNext_Click '1' and '0'
    ''' write pays, every value but '1' also calls the next-year carry, and '2' locks the amount and
    ''' reason inputs.
    ''' </summary>
    Dim strFunFlag As String = "1"
    ''' <summary>
    ''' strShowFlag and strGrid1Height are set on every load from strFunFlag: in mode '1' DataGrid1
    ''' gets 600px and strShowFlag holds a display:none style, otherwise DataGrid1 gets 300px.
    ''' </summary>
    Public strShowFlag As String = ""
    Public strGrid1Height As String

    ''' <summary>
    ''' Runs on every request, postbacks included, because the menu flags live only in fields; only
    ''' the filling of lists and defaults is limited to the first request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("default_UserName"), 1)

        ' CInt of a missing session value gives 0, so a session without the year yields year 0
        ' here rather than an error.
        intDefYear = CInt(Session("Default_Year"))  '預設年度
        intDefMonth = CInt(Session("Default_Month"))   '預設月份
        strDefDepNo = Session("Default_UnitNo")  '預設單位代碼
        strDefUserNo = Session("Default_UserNo")  '預設者代碼
        strDefUserName = Session("Default_UserName") '預設者姓名
        strDefDepName = Session("Default_UnitName") '預設者單位姓名
        strDefRankNo = Session("Default_RankNo") '預設者職稱代碼
        strDefTeamNo = Session("Default_TeamNo") '預設者組別代碼

        ' These login values feed the pay header and the user recorded on pay deletes, kept apart
        ' from the Default_ values used for lists and the plan date.
        strLoginDepName = Session("Login_UnitName")  '登入單位名稱
        strLoginUserName = Session("Login_UserName") '登入者姓名
        strLoginDepNo = Session("Login_UnitNo")  '登入單位代碼
        strLoginUserNo = Session("Login_UserNo") '登入者代碼

        ' The menu ID decides access and mode; VB compares a string with Nothing as if it were
        ' empty text, so a missing ID and an empty one both end the response.
        Dim strMnuNo As String = Request.QueryString("MenuID")
        If strMnuNo <> Nothing Then
            Dim SLMenuMode As SortedList = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMnuNo, Nothing)
            ' Appending an empty string turns a missing PK_MnuNo entry into text, so a menu with
            ' no matching row is refused just like one with an empty key.
            If SLMenuMode.Item("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                ' Response.End stops the page after the message, so none of the code below runs
                ' for a refused request.
                Response.End()
            Else
                ' mnuMode holds key=value pairs joined by '&'. For 'mod=2&FunFlag=0' the loop sets
                ' strModFlag to '2' and strFunFlag to '0' and leaves strCntTmpPayFlag at '1'. Keys
                ' compare case-insensitively, values are taken as written, and unknown keys are
                ' ignored.
                Dim ArrModeData() As String = Split(SLMenuMode.Item("mnuMode") & "", "&")
                For I As Integer = 0 To UBound(ArrModeData)
                    ' Each pair is split again on '=': element 0 is the key and element 1 the
                    ' value, so every key acted on below has to be followed by '='.
                    If LCase(Split(ArrModeData(I), "=")(0)) = "mod" Then
                        strModFlag = Split(ArrModeData(I), "=")(1)
                    ElseIf LCase(Split(ArrModeData(I), "=")(0)) = LCase("CntTmpPayFlag") Then
                        strCntTmpPayFlag = Split(ArrModeData(I), "=")(1)
                    ElseIf LCase(Split(ArrModeData(I), "=")(0)) = LCase("BgtSubKind") Then
                    ElseIf LCase(Split(ArrModeData(I), "=")(0)) = LCase("FunFlag") Then
                        strFunFlag = Split(ArrModeData(I), "=")(1)
                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        '決定呼叫功能
        If strFunFlag = "" Then
            ' A FunFlag key with no value leaves an empty string, which is treated as '0', the
            ' mode that both saves pays and carries to the next year.
            strFunFlag = "0"
        End If

        ' Any FunFlag other than '1' ('0', '2' or an unknown value) takes the second branch and
        ' gets the carry button text and the shorter DataGrid1.
        If strFunFlag = "1" Then
            strGrid1Height = "600px"
            strShowFlag = "display:none"
            BtnCarryNext.Text = "保留資料存檔"
        Else
            strShowFlag = "display:balck"
            strGrid1Height = "300px"
            BtnCarryNext.Text = "結轉至下年度"
        End If

        ' Lists and the year box are filled once; on postbacks their items and the user's choices
        ' come back from view state, and refilling here would reset the filters.
        If Not IsPostBack Then
            '載入選單及各項預設值
            TBYear.Text = intDefYear
            ' The plan lookup date is the session year plus 1911, a slash, and today's month and
            ' day, so it keeps today's month and day but takes its year from the session.
            Dim strPlanDate As String = (intDefYear + 1911) & "/" & Format(Date.Today.Date, "MM/dd")
            ' Plan values come back with ':' between year and code; LoadDataSet depends on that
            ' separator when it splits the selection.
            ToolsFun.WebDDListFun.SetItems(DDLPlan, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, 0, Nothing, Nothing, strPlanDate, 1, ":", False, 2, Nothing, Nothing, False, False),
                                           "......", Nothing, False, True)
            ToolsFun.WebDDListFun.SetItems(DDLWorkDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            ' Mode '2' loads the department list with no unit argument; the other branch passes
            ' strDefDepNo and no '......' text.
            If strModFlag = "2" Then  '事業計畫模式
                ToolsFun.WebDDListFun.SetItems(DDLBgtDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            Else
                ToolsFun.WebDDListFun.SetItems(DDLBgtDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, Nothing, 0, False, Nothing, Nothing), Nothing, Nothing, False, True)
            End If

            ' LoadOulData takes no argument here, so the outlay list is loaded the same way for
            ' every user.
            Call LoadOulData()

        End If

    End Sub

    ''' <summary>
    ''' The DISTINCT select text builds Code as the version, a colon and the outlay code (version 3
    ''' with code '52' gives '3:52') and Name as the code, three spaces and the name; GetReserveDT
    ''' later drops everything before the colon.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        ToolsFun.WebDDListFun.SetItems(DDLOul,
            DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(
                " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ",
                0, Nothing, Nothing, Nothing, Nothing, Nothing, ":", True, Nothing, Nothing, Nothing),
                 "......", Nothing, False, False)
    End Sub

    ''' <summary>
    ''' Binds the outlay checkboxes to the plan codes of parOulYear; BtnList_Click passes the
    ''' working year plus one. DataBind replaces the items, so each list click clears any earlier
    ''' checks.
    ''' </summary>
    Private Sub LoadDDLData(ByVal parOulYear As Integer)
        Dim dtPlanOutlay As New DataTable
        dtPlanOutlay = DB.DbSum.DAT.codPlanOutlayDT.GetPlanCodeDT("=1", Nothing, parOulYear, Nothing, Nothing, Nothing, 0, False, "", Nothing)
        With CBLOutlay
            .DataTextField = "Name"
            .DataValueField = "Code"
            .DataSource = dtPlanOutlay
            .DataBind()
        End With
    End Sub

    '載入資料
    Private Sub LoadDataSet()
        ' strPlanYear stays Nothing when no plan is chosen, and CInt then turns it into 0.
        Dim strPlanYear, strPlanCode As String
        ' A plan value 'Y:C' splits into year Y and code C; HTML encoding comes first and leaves
        ' the colon unchanged.
        If DDLPlan.SelectedValue <> "" Then
            strPlanYear = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(0)
            strPlanCode = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(1)
        End If
        ' TBYear.Text is converted to Integer for parYear. Leaving parAcmBgtKind out passes
        ' Nothing, so GetReserveSql applies no budget-kind filter and looks reasons up under each
        ' row's own keys.
        Dim dt1 As DataTable = GetReserveDT(TBYear.Text, , CInt(strPlanYear), strPlanCode, Server.HtmlEncode(DDLWorkDep.SelectedValue),
                                             Server.HtmlEncode(DDLBgtDep.SelectedValue), , Server.HtmlEncode(DDLOul.SelectedValue), Server.HtmlEncode(TBacmWordNum.Text))
        DataGrid1.DataSource = dt1
        DataGrid1.DataBind()
        Dim T As Double = 0
        Dim L As Double = 0
        ' Rows already present in the next year (DoneFlag above 0) stay in the grid but are left
        ' out of both totals; with rows of 1,000 (DoneFlag 0) and 500 (DoneFlag 1), LBVisaTotal
        ' shows 1,000.
        For I As Integer = 0 To dt1.Rows.Count - 1
            If dt1.Rows(I)("DoneFlag") = 0 Then
                T += dt1.Rows(I)("acvMoney")
                L += dt1.Rows(I)("TotalMoneyUnPaid")
            End If
        Next
        ' '#,##0' rounds to whole units and groups thousands, so 1234567.6 shows as 1,234,568.
        LBVisaTotal.Text = Format(T, "#,##0")
        LBVisaLeftTotal.Text = Format(L, "#,##0")

    End Sub

    '第二個dataGrid 載入

    Private Sub LoadDataSetNextYear()
        Dim strPlanYear, strPlanCode As String
        If DDLPlan.SelectedValue <> "" Then
            strPlanYear = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(0)
            strPlanCode = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(1)
        End If
        ' Asks for year + 1 and budget kind '1', so only rows whose base record has acmBgtKind '1'
        ' appear, and their reasons are looked up under acmBgtYear and acmBgtAcmNo rather than
        ' under the row's own keys. The text plus 1 is numeric addition: '100' gives 101.
        Dim dt1 As DataTable = GetReserveDT(TBYear.Text + 1, "1", CInt(strPlanYear), strPlanCode, Server.HtmlEncode(DDLWorkDep.SelectedValue),
                                             Server.HtmlEncode(DDLBgtDep.SelectedValue), , Server.HtmlEncode(DDLOul.SelectedValue), Server.HtmlEncode(TBacmWordNum.Text))
        DataGrid2.DataSource = dt1
        DataGrid2.DataBind()
        Dim T As Double = 0
        Dim L As Double = 0
        ' Unlike LoadDataSet, every returned row counts toward LBCarryTotal, whatever its
        ' DoneFlag.
        For I As Integer = 0 To dt1.Rows.Count - 1
            T += dt1.Rows(I)("acvMoney")
            L += dt1.Rows(I)("TotalMoneyUnPaid") ' 這是假算
        Next
        LBCarryTotal.Text = Format(T, "#,##0")
    End Sub

    ''' <summary>
    ''' Normalises the plan and outlay codes, then builds and runs the query. A code with a colon
    ''' after its first character keeps the second colon-separated part ('3:52' becomes '52'); a
    ''' code without a colon, or starting with one, is used unchanged, and Nothing stays Nothing,
    ''' which GetReserveSql treats as no filter. The temp-pay flag comes from the field set in
    ''' Page_Load.
    ''' </summary>
    Private Function GetReserveDT(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing,
                                  Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing,
                                  Optional ByVal parWorkDep As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing,
                                  Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing,
                                  Optional ByVal parAcmWordNum As String = Nothing
                                  ) As DataTable
        Dim strPlanCode As String
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                strPlanCode = parPlanCode.Split(":")(1)
            Else
                strPlanCode = parPlanCode
            End If
        End If
        Dim strOulCode As String
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                strOulCode = parOulCode.Split(":")(1)
            Else
                strOulCode = parOulCode
            End If
        End If

        Dim strSQL As String = GetReserveSql(parYear, parAcmBgtKind, parOulYear, strPlanCode, parWorkDep, parBgtDepCode, parFieldTxt,
                                             strOulCode, parAcmWordNum, strCntTmpPayFlag)
        Return ToolsFun.MsDbFun.GetDbTable(strSQL, Nothing, Nothing, Nothing, -1)
    End Function

    ''' <summary>
    ''' Builds one SELECT as text. An inner query DS takes every actMain/actVisa pair, attaches the
    ''' optional levels actMain1/actVisa1 and actMain2/actVisa2, and for most columns prefers level
    ''' 2, then level 1, then the base; correlated subqueries add up payment lines on the seven-part
    ''' key acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2. The outer query attaches the
    ''' stored reason and keeps only rows with money still open. Text filters are inlined with
    ''' single quotes doubled; the year is an Integer and is inlined as digits.
    ''' </summary>
    Private Function GetReserveSql(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing,
                                   Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing,
                                   Optional ByVal parWorkDep As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing,
                                   Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing,
                                   Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parCntTmpPayFlag As String = "1"
                                   ) As String
        Dim strSql As String

        ' DISTINCT drops rows that come out identical in every selected column, such as copies
        ' from a join that matches several rows yielding the same values; rows that differ in any
        ' column stay separate.
        strSql &= " Select Distinct " & vbCrLf
        strSql &= "       DS.acmYear, DS.acmNo, DS.acmNoPrv, DS.acmNo1, DS.acmNo2  " & vbCrLf
        strSql &= "       , DS.acvNo, DS.acvNo1, DS.acvNo2, DS.acmWordNum, DS.WorkDepName,  DS.AcmBgtUnitNo  " & vbCrLf
        strSql &= "       , DS.acmMarkDate, DS.acmWorkUserNo, DS.acvBgtSourceCode, DS.acvBizCode " & vbCrLf
        strSql &= "       , DS.acvAccKind, DS.acvOutlayYear, DS.acvOutlayCode, DS.acvPlanCode  " & vbCrLf
        strSql &= "       , DS.acvMoney, DS.acmMemo, DS.acmBgtYear, DS.acmBgtAcmNo  " & vbCrLf
        strSql &= "       , ResPayNo, DoneFlag " & vbCrLf
        strSql &= "       --, IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0) + IsNull(ResAdjMoney, 0) As TotalMoneyUnPaid  " & vbCrLf
        ' Remaining amount: acvMoney minus true payments, temp payments and payment adjustments,
        ' plus 保留調整數; with 10,000, 3,000, 2,000, 500 and 300 that is 4,800. Each term is wrapped
        ' in IsNull, so a missing sum counts as 0.
        strSql &= "       , IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0) + IsNull(保留調整數,0)  As TotalMoneyUnPaid  " & vbCrLf
        ' 保留數準備 and 應付歲出款 are filled only once a kind-2 pay exists (ResPayNo above 0); otherwise
        ' both are 0.
        strSql &= "       ,  ( Case When IsNull(ResPayNo,0)>0 Then  IsNull(保留數準備,0) Else 0 End )  As 保留數準備 " & vbCrLf
        ' 應付歲出款 subtracts 保留數準備 where TotalMoneyUnPaid adds 保留調整數: with the figures above and
        ' 保留數準備 1,000 it is 10,000 - 3,000 - 2,000 - 500 - 1,000 = 3,500.
        strSql &= "       , ( Case When IsNull(ResPayNo,0)>0 Then IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0)  - IsNull(保留數準備,0) Else 0 End) As 應付歲出款 " & vbCrLf
        strSql &= "       , 保留調整數, acvBgtKindSet " & vbCrLf
        ' Flag '0' shows no open temp payments; any other value shows TotalTempPaid less
        ' TotalOffSetPaid, and TotalOffSetPaid can only be non-zero when the flag is '1'.
        If parCntTmpPayFlag = "0" Then
            strSql &= "       , 0 As TotalTempPayLeft  " & vbCrLf
        Else
            strSql &= "       , IsNull(DS.TotalTempPaid,0) - IsNull(DS.TotalOffSetPaid,0) As TotalTempPayLeft  " & vbCrLf
        End If
        ' acmReason comes from the actExtraDtl join added after DS; PayCnt is what HideCBdgSelect2
        ' tests.
        strSql &= "       , ED.acmReason, PayCnt  " & vbCrLf
        strSql &= "   From ( " & vbCrLf
        strSql &= "          SELECT  " & vbCrLf
        ' Each ISNULL chain takes the deepest level present: the level-2 value if a level-2 row
        ' joined, else level 1, else the base row.
        strSql &= "                   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS AcmYear " & vbCrLf
        strSql &= "                   , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf
        ' acmNoPrv is produced by the same expression as acmNo, so in these results the two always
        ' match.
        strSql &= "                   , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNoPrv " & vbCrLf
        ' Without a level-1 row acmNo1 and acvNo1 become 0, and without a level-2 row acmNo2 and
        ' acvNo2 become 0; the payment subqueries match against these values, so payments on a
        ' base line are counted only when they carry 0 in those key parts.
        strSql &= "                   , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf
        strSql &= "                   , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf
        strSql &= "                   , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf
        strSql &= "                   , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf
        strSql &= "                   , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf
        ' The word number prefers acmTopWordNum, then acmSourWordNum, then acmWordNum, all from
        ' the base record; the results are ordered by this resolved value, and the word-number
        ' filter compares against the same chain.
        strSql &= "                   , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum, D.dptName As WorkDepName  " & vbCrLf
        ' The budget unit falls back to the work unit, level 1 before base; level 2 is not
        ' consulted.
        strSql &= "                   , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As AcmBgtUnitNo " & vbCrLf
        strSql &= "                   , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf
        strSql &= "                   , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf
        strSql &= "                   , IsNull(IsNull(V2.acvBgtSourceCode,  V1.acvBgtSourceCode), V.acvBgtSourceCode) As acvBgtSourceCode" & vbCrLf
        strSql &= "                   , IsNull(IsNull(V2.acvBizCode,  V1.acvBizCode), V.acvBizCode) As acvBizCode " & vbCrLf
        strSql &= "                   , IsNull(IsNull(V2.acvAccKind,  V1.acvAccKind), V.acvAccKind) As acvAccKind " & vbCrLf
        ' Outlay year, outlay code and plan code come only from level 1 or the base, although the
        ' plan and outlay filters below also look at level 2.
        strSql &= "                   , IsNull(V1.acvOutlayYear, V.acvOutlayYear) As acvOutlayYear " & vbCrLf
        strSql &= "                   , IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode " & vbCrLf
        strSql &= "                   , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode  " & vbCrLf
        strSql &= "                   , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf
        ' Memo order: level-2 visa, level-2 main, level-1 visa, level-1 main, base visa, base
        ' main.
        strSql &= "                   , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf
        ' acmBgtYear and acmBgtAcmNo come from the base record and are the keys for the reason
        ' join when a budget kind is given.
        strSql &= "                   , M.acmBgtYear, M.acmBgtAcmNo  " & vbCrLf
        ' Turns the code into its label text: '2' gives 保留數準備, '1' gives 應付歲出款, anything else an
        ' empty string.
        strSql &= "                   , (Case When IsNull(IsNull(V2.acvBgtKindSet, V1.acvBgtKindSet), V.acvBgtKindSet) ='2' Then '保留數準備' Else (Case When IsNull(IsNull(V2.acvBgtKindSet, V1.acvBgtKindSet), V.acvBgtKindSet) ='1' Then  '應付歲出款' Else '' End ) End ) as acvBgtKindSet " & vbCrLf
        ' DoneFlag counts actMain rows one year later with the same raw acmWordNum, not the
        ' resolved one. Any count above 0 disables the row's checkboxes in DataGrid1_ItemDataBound
        ' and keeps it out of LoadDataSet's totals.
        strSql &= "                   ,(Select COUNT(*) FROM actMain MD  " & vbCrLf
        strSql &= "                           WHERE  MD.acmYear = M.acmYear + 1 And MD.acmWordNum=M.acmWordNum  " & vbCrLf
        strSql &= "                       ) AS DoneFlag  " & vbCrLf
        ' PayCnt counts every actPay row on the base year and number, whatever its kind.
        strSql &= "                   , (Select Count(*) From actPay P Where P.acmYear=M.acmYear And P.acmNo=M.acmNo) As PayCnt " & vbCrLf
        ' TotalTruePaid sums acvMoney of payment lines on this line's seven-part key whose prepay
        ' flag is '0' or NULL; the outer IsNull turns "no lines" into 0 instead of NULL.
        strSql &= "                   ,( Select IsNull(SUM(IsNull(PVD.acvMoney,0)) ,0)  " & vbCrLf
        strSql &= "                           FROM actpayVisa PVD  " & vbCrLf
        strSql &= "                           WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf
        strSql &= "                               AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSql &= "                               AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= "                               AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)   " & vbCrLf
        strSql &= "                               AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf
        strSql &= "                               AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf

        strSql &= "                               AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf

        strSql &= "                       ) AS TotalTruePaid  " & vbCrLf
        ' TotalTempPaid is the same sum over lines flagged '1'; lines with any other flag fall
        ' into neither sum.
        strSql &= "                   ,(Select IsNull(SUM(IsNull(PVD.acvMoney,0)),0) " & vbCrLf
        strSql &= "                           FROM actpayVisa PVD   " & vbCrLf
        strSql &= "                           WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf
        strSql &= "                               AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)   " & vbCrLf
        strSql &= "                               AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)   " & vbCrLf
        strSql &= "                               AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)    " & vbCrLf
        strSql &= "                               AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)    " & vbCrLf
        strSql &= "                               AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= "                               AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1'   " & vbCrLf
        strSql &= "                       ) AS TotalTempPaid   " & vbCrLf

        If parCntTmpPayFlag = "1" Then
            ' TotalOffSetPaid sums actpayVisa1 lines tied to the joined temp payment PV, matched
            ' on its whole key including pay year, pay number and sub-number. With no PV row every
            ' key becomes 0, so only lines keyed entirely with 0 would be counted.
            strSql &= "                   ,(Select IsNull(SUM(IsNull(PVD1.acvMoney,0)) ,0)   " & vbCrLf
            strSql &= "                           FROM actpayVisa1 PVD1  " & vbCrLf
            strSql &= "                           WHERE PVD1.acmyear = IsNull(PV.acmYear, 0)  " & vbCrLf
            strSql &= "                               AND PVD1.acmno = IsNull(PV.acmNo,0)  " & vbCrLf
            strSql &= "                               AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0)    " & vbCrLf
            strSql &= "                               AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0)   " & vbCrLf
            strSql &= "                               AND PVD1.acvNo =  ISNULL(PV.acvNo,0)    " & vbCrLf
            strSql &= "                               AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)   " & vbCrLf
            strSql &= "                               AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)   " & vbCrLf
            strSql &= "                               And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf
            strSql &= "                               And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf
            strSql &= "                               And PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf
            strSql &= "                       ) AS TotalOffSetPaid " & vbCrLf
        Else
            strSql &= "                   , 0 As TotalOffSetPaid  " & vbCrLf
        End If
        '整個BLOCK算出該筆暫付的調整數(包括直接扣沖數)
        strSql &= " , (SELECT IsNull(SUM(IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf
        strSql &= "               FROM  actPayVisa PVD   " & vbCrLf
        ' TotalPayAdj uses the same key and '0' flag as TotalTruePaid but sums acvAdjustmoney; it
        ' is subtracted both in TotalMoneyUnPaid and in the final filter.
        strSql &= "                   WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf
        strSql &= "                       AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSql &= "                       AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= "                       AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)   " & vbCrLf
        strSql &= "                       AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf
        strSql &= "                       AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= "                       AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf
        strSql &= "                       ) AS TotalPayAdj  " & vbCrLf

        If parCntTmpPayFlag = "1" Then
            strSql &= "                   , (SELECT IsNull(SUM(IsNull(PVD1.acvAdjustmoney,0) ) ,0)   " & vbCrLf
            strSql &= "               FROM actpayVisa1 PVD1  " & vbCrLf
            strSql &= "                   WHERE PVD1.acmyear = IsNull(PV.acmYear, 0)  " & vbCrLf
            strSql &= "                       AND PVD1.acmno = IsNull(PV.acmNo,0)  " & vbCrLf
            strSql &= "                       AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0)    " & vbCrLf
            strSql &= "                       AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0)   " & vbCrLf
            strSql &= "                       AND PVD1.acvNo =  ISNULL(PV.acvNo,0)    " & vbCrLf
            strSql &= "                       AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)   " & vbCrLf
            strSql &= "                       AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)   " & vbCrLf
            strSql &= "                       And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf
            strSql &= "                       And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf
            strSql &= "                       And PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf
            strSql &= "                       ) AS TotalOffSetAdj  " & vbCrLf
        Else
            strSql &= "                   , 0 As TotalOffSetAdj " & vbCrLf
        End If

        '獨立一個Block算出準備數
        strSql &= ", (Select Sum(PVD.acvAdjustMoney) From actPay PD  " & vbCrLf
        ' Pays are joined to their lines on year, pay year and pay number, with PD.acmNo compared
        ' against acmNoPrv when one is set. 保留數準備 sums the adjustments of kind-2 lines with
        ' non-zero acvMoney; SUM gives NULL when nothing matches, and the outer select turns that
        ' into 0.
        strSql &= " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf
        strSql &= " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf
        strSql &= " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf
        strSql &= " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSql &= " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSql &= " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSql &= " And PD.acpPayKind = '2'  And IsNull(PVD.acvMoney,0) <> 0  " & vbCrLf
        strSql &= " ) as 保留數準備  " & vbCrLf

        ' 保留調整數 is the same sum over kind-2 lines whose acvMoney is 0 or NULL, so each kind-2 line
        ' lands in exactly one of the two sums.
        strSql &= ", (Select Sum(PVD.acvAdjustMoney) From actPay PD  " & vbCrLf
        strSql &= " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf
        strSql &= " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf
        strSql &= " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf
        strSql &= " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSql &= " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSql &= " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSql &= " And PD.acpPayKind = '2' And IsNull(PVD.acvMoney,0) =0 " & vbCrLf
        strSql &= " ) as 保留調整數  " & vbCrLf
        ' ResPayNo is the number of a kind-2 pay on this line, or NULL when there is none;
        ' BtnCarryNext_Click reuses it, so saving a row again replaces that pay instead of adding
        ' another.
        strSql &= ", (Select Top 1 PVD.acpPayNo From actPay PD  " & vbCrLf
        strSql &= " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf
        strSql &= " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf
        strSql &= " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf
        strSql &= " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSql &= " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSql &= " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSql &= " And PD.acpPayKind = '2'  " & vbCrLf
        strSql &= " ) as ResPayNo  " & vbCrLf

        ' A base record needs at least one actVisa line to appear; the level-1 pair is attached
        ' per visa line, matching M1.acmNo against V1.acmNoPrv when V1 has one.
        strSql &= " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf
        strSql &= " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 )  " & vbCrLf
        strSql &= "                   ON V1.acmYear=V.acmYear AND V1.acmNo = V.acmNo And V1.acvNo=V.acvNo   " & vbCrLf
        ' The level-2 pair hangs off level 1 when it exists and off the base otherwise, with
        ' acmNo1 and acvNo1 defaulting to 0.
        strSql &= " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv, V2.acmNo) And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2)   " & vbCrLf
        strSql &= "                             ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear)  " & vbCrLf
        strSql &= " AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo)   " & vbCrLf
        strSql &= " AND V2.acmNo1 = ISNULL(V1.acmNo1, 0) AND V2.acvNo1 = ISNULL(V1.acvNo1, 0)   " & vbCrLf
        ' A work unit missing from codDepartName leaves WorkDepName NULL but keeps the row.
        strSql &= " LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode   " & vbCrLf

        If parCntTmpPayFlag = "1" Then
            ' Only with flag '1': PV is a temp-pay line (acvPrePayFlag '1') of this visa line,
            ' used by the offset subqueries; several such lines multiply the DS rows.
            strSql &= " Left Join  ( actPayVisa PV INNER JOIN actPay P ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo    " & vbCrLf
            strSql &= " AND PV.acmNo1=P.acmNo1 and PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo And PV.acvPrePayFlag ='1')  "
            strSql &= "On PV.acmYear =IsNull(IsNull(V2.acmYear, V1.acmYear),V.acmYear) And PV.acmNo=IsNull(IsNull(V2.acmNo ,V1.acmNo),V.acmNo )   " & vbCrLf
            strSql &= " And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf
            strSql &= " And PV.acmNo1= IsNull(IsNull(V2.acmNo1,V1.acmNo1),0) And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)    " & vbCrLf
            strSql &= " And PV.acmNo2=IsNull(V2.acmNo2,0)  And PV.acvNo2= IsNull(V2.acvNo2,0) " & vbCrLf
        End If

        ' 1=1 lets every optional filter below start with And.
        strSql &= "      Where 1=1 "
        strSql &= " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear
        ' A NULL final kind counts as '0' and is kept; the pass flag must be exactly '1', taken
        ' from level 1 when not NULL and otherwise from the base.
        strSql &= " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        strSql &= " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "
        ' The plan code is a prefix match with single quotes doubled, so 'A0' also keeps 'A01'. VB
        ' compares an empty string and Nothing as equal here, so both skip the filter.
        If parPlanCode <> "" Then
            strSql &= " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%'"
        End If
        ' The work unit is an exact match on level 1 when set, otherwise the base.
        If parWorkDep <> Nothing Then
            strSql &= " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'"
        End If
        ' The budget-unit chain tries the level-1 budget unit, then the base budget unit, then the
        ' base work unit, which differs from the AcmBgtUnitNo column's order.
        If parBgtDepCode <> Nothing Then
            strSql &= " And IsNull(IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) ,0)= '" & Replace(parBgtDepCode, "'", "''") & "'"
        End If
        ' The outlay code, with GetReserveDT's version prefix already removed, is a prefix match
        ' across all three levels.
        If parOulCode <> "" Then
            strSql &= " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  '" & Replace(parOulCode, "'", "''") & "%' " & vbCrLf
        End If
        ' Compared against the same resolved word number the select returns.
        If parAcmWordNum <> Nothing Then
            strSql &= " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
        End If
        ' parAcmBgtKind filters the base record's acmBgtKind; a NULL kind counts as an empty
        ' string.
        If parAcmBgtKind <> Nothing Then
            strSql &= " And IsNull(M.acmBgtKind,'')='" & Replace(parAcmBgtKind, "'", "''") & "'"
        End If
        strSql &= " ) DS  "

        ' With a budget kind the reason is looked up under acmBgtYear and acmBgtAcmNo without
        ' acmNo1; otherwise under the row's own year, number and acmNo1, the keys
        ' UpdateCarryOverReason writes.
        If parAcmBgtKind <> Nothing Then
            strSql &= " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            strSql &= " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If

        strSql &= " Where 1=1 " & vbCrLf
        ' Keeps a row when acvMoney less true paid, temp paid and payment adjustments is still
        ' above 0 (保留調整數 is not counted here), or, with flag '1', when temp payments exceed their
        ' offsets. A 5,000 line with 4,200 true and 800 temp paid drops out under flag '0' but
        ' stays under flag '1' if offsets total 300, leaving 500 open.
        strSql &= "       And ( IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0) > 0 " & vbCrLf
        If parCntTmpPayFlag = "1" Then
            strSql &= "               Or IsNull(DS.TotalTempPaid,0) - IsNull(DS.TotalOffSetPaid,0) >0  " & vbCrLf
        End If
        strSql &= "           )  " & vbCrLf

        ' Sorting by word number keeps rows of one word number together, which HideCBdgSelect and
        ' HideCBdgSelect2 need when they hide everything but the first.
        strSql &= " Order by DS.acmWordNum , DS.acmNo "
        Return strSql
    End Function

    Private Function GetReserveSqlV2(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing,
                         Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing,
                         Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing,
                         Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing,
                         Optional ByVal parCntTmpPayFlag As String = "1"
                         ) As String
        Dim strSql As String
        strSql &= " Select Distinct DS.*, ED.acmReason From ( " & vbCrLf
        strSql &= " SELECT  " & vbCrLf
        strSql &= "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmyear " & vbCrLf
        strSql &= " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf
        strSql &= " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf
        strSql &= " , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf
        strSql &= " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf
        strSql &= " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf
        strSql &= " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf
        strSql &= " , M.acmWordNum, D.dptName  " & vbCrLf
        strSql &= " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf
        strSql &= " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf
        strSql &= " , IsNull(IsNull(V2.acvBgtSourceCode,  V1.acvBgtSourceCode), V.acvBgtSourceCode) As acvBgtSourceCode" & vbCrLf
        strSql &= "   , IsNull(IsNull(V2.acvBizCode,  V1.acvBizCode), V.acvBizCode) As acvBizCode " & vbCrLf
        strSql &= "   , IsNull(IsNull(V2.acvAccKind,  V1.acvAccKind), V.acvAccKind) As acvAccKind " & vbCrLf
        strSql &= "   , IsNull(V1.acvOutlayYear, V.acvOutlayYear) As acvOutlayYear " & vbCrLf
        strSql &= "   , IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode " & vbCrLf
        strSql &= "   , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode  " & vbCrLf
        strSql &= " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf
        strSql &= " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf
        strSql &= " FROM actpayVisa PVD  " & vbCrLf
        strSql &= " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf
        strSql &= "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSql &= "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)   " & vbCrLf
        strSql &= "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf
        strSql &= "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf
        strSql &= " ) AS TotalTruePaid  " & vbCrLf
        strSql &= " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)   " & vbCrLf
        strSql &= " FROM actpayVisa PVD   " & vbCrLf
        strSql &= " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf
        strSql &= "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)   " & vbCrLf
        strSql &= "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)   " & vbCrLf
        strSql &= "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)    " & vbCrLf
        strSql &= "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)    " & vbCrLf
        strSql &= "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1'   " & vbCrLf
        strSql &= "  ) AS TotalTempPaid   " & vbCrLf

        strSql &= " , (   SELECT IsNull(SUM(IsNull(PVD1.acvMoney,0)+ IsNull(PVD1.acvAdjustmoney,0) ) ,0)   " & vbCrLf
        strSql &= " FROM actpayVisa1 PVD1  " & vbCrLf
        strSql &= "  WHERE PVD1.acmyear = IsNull(PV.acmYear, 0)  " & vbCrLf
        strSql &= "    AND PVD1.acmno = IsNull(PV.acmNo,0)  " & vbCrLf
        strSql &= "    AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0)    " & vbCrLf
        strSql &= "    AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0)   " & vbCrLf
        strSql &= "    AND PVD1.acvNo =  ISNULL(PV.acvNo,0)    " & vbCrLf
        strSql &= "    AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)   " & vbCrLf
        strSql &= "    AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)   " & vbCrLf
        strSql &= "    And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf
        strSql &= "    And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf
        strSql &= "    And PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf
        strSql &= "    ) AS TotalOffSetPaid  "
        strSql &= " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf
        strSql &= " , ( " & vbCrLf
        strSql &= "            ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) -  " & vbCrLf
        strSql &= "               ( SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0)  " & vbCrLf
        strSql &= "                       FROM actpayVisa PVD  WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)  " & vbCrLf
        strSql &= "                                   AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & vbCrLf
        strSql &= "                                   AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & vbCrLf
        strSql &= "                                   AND PVD.acmno2 = ISNULL(M2.acmNo2, 0)   " & vbCrLf
        strSql &= "                                   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSql &= "                                   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)   " & vbCrLf
        strSql &= "                                   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)   " & vbCrLf
        strSql &= "                )  " & vbCrLf
        strSql &= "     ) as TotalMoneyUnPaid     " & vbCrLf
        strSql &= " , Case When IsNull(PV.acvPrePayFlag,0)='1' Then " & vbCrLf
        strSql &= "           (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf
        strSql &= "                       FROM actpayVisa PVD " & vbCrLf
        strSql &= "                       WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf
        strSql &= "                         AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf
        strSql &= "                         AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= "                         AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSql &= "                         AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf
        strSql &= "                         AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf
        strSql &= "                         AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf
        strSql &= "                           And PVD.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf
        strSql &= "                           And PVD.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf
        strSql &= "                           and PVD.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf
        strSql &= "            )   " & vbCrLf
        strSql &= "        -         " & vbCrLf
        strSql &= "            (   SELECT IsNull(SUM(IsNull(PVD1.acvMoney,0)+ IsNull(PVD1.acvAdjustmoney,0) ) ,0)  " & vbCrLf
        strSql &= "                         FROM actpayVisa1 PVD1  " & vbCrLf
        strSql &= "                         WHERE PVD1.acmyear = IsNull(PV.acmYear, 0) " & vbCrLf
        strSql &= "                           AND PVD1.acmno = IsNull(PV.acmNo,0) " & vbCrLf
        strSql &= "                           AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0) " & vbCrLf
        strSql &= "                           AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0) " & vbCrLf
        strSql &= "                           AND PVD1.acvNo =  ISNULL(PV.acvNo,0)  " & vbCrLf
        strSql &= "                           AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)  " & vbCrLf
        strSql &= "                           AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)  " & vbCrLf
        strSql &= "                           And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf
        strSql &= "                           And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf
        strSql &= "                           and PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf
        strSql &= "             )    " & vbCrLf
        strSql &= " Else                          " & vbCrLf
        strSql &= "           0 " & vbCrLf
        strSql &= " End As TotalTempPayLeft  " & vbCrLf
        strSql &= ", (    SELECT COUNT(*) FROM actMain MD  " & vbCrLf
        strSql &= " WHERE  MD.acmYear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1  " & vbCrLf
        strSql &= " And MD.acmWordNum=M.acmWordNum  " & vbCrLf
        strSql &= ") AS DoneFlag  " & vbCrLf


        strSql &= ", (Select Count(PVD.acpPayNo) From    " & vbCrLf
        strSql &= " actPayVisa PVD   " & vbCrLf
        strSql &= " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf
        strSql &= " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf
        strSql &= " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSql &= " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSql &= " And PVD.acpPayYear=PVD.acmYear " & vbCrLf
        strSql &= " ) as PayCount "
        strSql &= ", (Select top 1 PVD.acpPayNo From actPay PD  " & vbCrLf
        strSql &= " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo  " & vbCrLf
        strSql &= " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf
        strSql &= " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf
        strSql &= " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSql &= " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSql &= " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSql &= " And PD.acpPayKind = '2'  " & vbCrLf
        strSql &= " ) as ResPayNo  " & vbCrLf

        strSql &= " , M.acmBgtYear, M.acmBgtAcmNo, IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo " & vbCrLf
        strSql &= " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf
        strSql &= " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo   " & vbCrLf
        strSql &= " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear)  " & vbCrLf
        strSql &= " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo)  AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode "
        strSql &= " Left Join  ( actPayVisa PV INNER JOIN actPay P ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo  AND PV.acmNo1=P.acmNo1 and PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo )  On PV.acmYear =IsNull(IsNull(V2.acmYear, V1.acmYear),V.acmYear) And PV.acmNo=IsNull(IsNull(V2.acmNo ,V1.acmNo),V.acmNo )  And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   And PV.acmNo1= IsNull(IsNull(V2.acmNo1,V1.acmNo1),0) And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   And PV.acmNo2=IsNull(V2.acmNo2,0)  And PV.acvNo2= IsNull(V2.acvNo2,0) "
        ''2014 插入acpPayYear=PVD.acmYear 便只找到第一筆的暫付
        strSql &= "      Where 1=1 "
        strSql &= " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "
        strSql &= " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        strSql &= " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "
        If parPlanCode <> "" Then
            strSql &= " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%'"
        End If
        If parWorkDep <> Nothing Then
            strSql &= " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'"
        End If
        If parOulCode <> "" Then
            strSql &= " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  '" & Replace(parOulCode, "'", "''") & "%' " & vbCrLf
        End If
        If parAcmWordNum <> Nothing Then
            strSql &= " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
        End If
        If parAcmBgtKind <> Nothing Then
            strSql &= " And IsNull(M.acmBgtKind,'')='1' "
        End If
        strSql &= " ) DS  "
        If parAcmBgtKind <> Nothing Then
            strSql &= " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            strSql &= " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If

        strSql &= " Where (TotalTempPayLeft >0 Or TotalMoneyUnPaid >0) "
        strSql &= " Order by DS.acmWordNum , DS.acmNo "

        Return strSql

    End Function


    Private Function GetReserveSqlV1(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing,
                           Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing,
                           Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing
                           ) As String
        Dim strSql As String
        strSql &= " Select DS.*, ED.acmReason From ( " & vbCrLf
        strSql &= " SELECT  " & vbCrLf
        strSql &= "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmyear " & vbCrLf
        strSql &= " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf
        strSql &= " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf
        strSql &= " , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf
        strSql &= " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf
        strSql &= " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf
        strSql &= " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf
        strSql &= " , M.acmWordNum, D.dptName  " & vbCrLf
        strSql &= " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf
        strSql &= " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf
        strSql &= " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf
        strSql &= " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf
        strSql &= " FROM actpayVisa PVD " & vbCrLf
        strSql &= " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf
        strSql &= " AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf
        strSql &= " AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSql &= " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf
        strSql &= " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSql &= "  ) AS TotalPaid " & vbCrLf
        strSql &= " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf
        strSql &= " , ( ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) -  " & vbCrLf
        strSql &= "   ( SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0)  " & vbCrLf
        strSql &= " FROM actpayVisa PVD  WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)  " & vbCrLf
        strSql &= " AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & vbCrLf
        strSql &= " AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & vbCrLf
        strSql &= " AND PVD.acmno2 = ISNULL(M2.acmNo2, 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSql &= " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSql &= " ) ) as TotalMoneyUnPaid  " & vbCrLf
        strSql &= ", (    SELECT COUNT(*) FROM actMain MD  " & vbCrLf
        strSql &= " WHERE  MD.acmYear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1  " & vbCrLf
        strSql &= " And MD.acmWordNum=M.acmWordNum  " & vbCrLf
        strSql &= ") AS DoneFlag  " & vbCrLf

        strSql &= ", (Select Count(PVD.acpPayNo) From    " & vbCrLf
        strSql &= " actPayVisa PVD   " & vbCrLf
        strSql &= " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf
        strSql &= " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf
        strSql &= " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSql &= " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSql &= " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSql &= " ) as PayCount "
        strSql &= " , M.acmBgtYear, M.acmBgtAcmNo " & vbCrLf
        strSql &= " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf
        strSql &= " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo   " & vbCrLf
        strSql &= " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear)  " & vbCrLf
        strSql &= " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo)  AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode " &
                " Where 1=1 "
        strSql &= " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "
        strSql &= " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        strSql &= " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "
        If parPlanCode <> "" Then
            strSql &= " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%'"
        End If
        If parOulYear > 0 Then
            strSql &= " And IsNull(IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) ,0)= " & parOulYear
        End If
        If parWorkDep <> Nothing Then
            strSql &= " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'"
        End If
        If parAcmBgtKind <> Nothing Then
            strSql &= " And IsNull(M.acmBgtKind,'')='1' "
        End If

        strSql &= " ) DS  "
        If parAcmBgtKind <> Nothing Then
            strSql &= " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            strSql &= " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If

        strSql &= " Where TotalMoneyUnPaid >0 "
        strSql &= " Order by DS.acmWordNum , DS.acmNo "

        Return strSql
    End Function


    Private Sub TBYear_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBYear.TextChanged

    End Sub

    ''' <summary>
    ''' Saves each checked DataGrid1 row inside one transaction: a checked CBDel removes the row's
    ''' kind-2 pay, while a checked and enabled CBdgSelect validates the two amount boxes, rewrites
    ''' the pay and reason in FunFlag '1' or '0', and calls the next-year carry outside FunFlag '1'.
    ''' Rows that fail validation or the carry are only reported; the others commit together.
    ''' </summary>
    Private Sub BtnCarryNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCarryNext.Click
        Dim ErrMsg As String
        Dim YYY, AcmNo, AcpPayYear, AcpPayNo, AcvSubNo, AcmNo1, AcmNo2, AcmNoPrv, AcvNo, AcvNo1, AcvNo2 As Integer
        Dim strPlanCode, strOutlayCode, strOutlayYear, strBgtSourceCode, strAccKind, strBizCode, strWorkUnitNo As String
        Dim intResPayNo As Integer
        Dim WebCon As SqlClient.SqlConnection
        Dim vCmd As SqlClient.SqlCommand
        Dim vTran As SqlClient.SqlTransaction

        ' Everything after this relies on the call leaving WebCon, vCmd and vTran usable; the pay
        ' helpers all receive these three, so their writes share the one transaction.
        MyDBTools.DBSQLTool.CheckConnection(vCmd, vTran, WebCon)
        If WebCon.State = ConnectionState.Closed Then
            WebCon.Open()
        End If
        Try
            '取得該年度所有會計主檔資料-找出資料，產生動支數入該筆資料後.開啟Main1資料。增加getNextActNum1()函數--get,save
            '增加中間撈出去年度暫付資料後連同暫付分類表資料一併帶入之動作(getActPayData,getCodPayVoucherData(),)
            '判斷是否有負數
            For i As Integer = 0 To DataGrid1.Items.Count - 1
                ' Rows are taken in grid order; those with neither box checked are passed over.
                Dim myDataGridItem As DataGridItem = DataGrid1.Items(i)
                Dim lb As Label
                Dim myCBDel As CheckBox = CType(myDataGridItem.FindControl("CBDel"), CheckBox)
                Dim myCBSelect As CheckBox = CType(myDataGridItem.FindControl("CBdgSelect"), CheckBox)
                ' CBDel takes priority: when both boxes are checked only the delete branch runs.
                If myCBDel.Checked OrElse (myCBSelect.Checked And myCBSelect.Enabled) Then  '要刪除的
                    lb = myDataGridItem.FindControl("LBdgAcmYear")
                    ' Empty grid cells can arrive as &nbsp;. After stripping that, Val gives 0 for
                    ' empty or non-numeric text.
                    If lb IsNot Nothing Then YYY = Val(Replace(lb.Text, "&nbsp;", "")) '取得年度 
                    lb = myDataGridItem.FindControl("LBdgAcmNo")
                    If lb IsNot Nothing Then AcmNo = Val(Replace(lb.Text, "&nbsp;", ""))
                    lb = myDataGridItem.FindControl("LBdgAcmNoPrv")
                    If lb IsNot Nothing Then AcmNoPrv = Val(Replace(lb.Text, "&nbsp;", ""))
                    lb = myDataGridItem.FindControl("LBdgAcvNo")
                    If lb IsNot Nothing Then AcvNo = Val(Replace(lb.Text, "&nbsp;", ""))
                    lb = myDataGridItem.FindControl("LBdgAcvNo1")
                    If lb IsNot Nothing Then AcvNo1 = Val(Replace(lb.Text, "&nbsp;", ""))
                    lb = myDataGridItem.FindControl("LBdgAcmNo1")
                    If lb IsNot Nothing Then AcmNo1 = Val(Replace(lb.Text, "&nbsp;", ""))
                    lb = myDataGridItem.FindControl("LBdgAcmNo2")
                    If lb IsNot Nothing Then AcmNo2 = Val(Replace(lb.Text, "&nbsp;", ""))
                    lb = myDataGridItem.FindControl("LBdgAcvNo2")
                    If lb IsNot Nothing Then AcvNo2 = Val(Replace(lb.Text, "&nbsp;", ""))
                    lb = myDataGridItem.FindControl("LBdgAcpPayYear")
                    If lb IsNot Nothing Then AcpPayYear = Val(Replace(lb.Text, "&nbsp;", ""))
                    lb = myDataGridItem.FindControl("LBdgAcpPayNo")
                    If lb IsNot Nothing Then AcpPayNo = Val(Replace(lb.Text, "&nbsp;", ""))
                    lb = myDataGridItem.FindControl("LBdgAcvSubNo")
                    If lb IsNot Nothing Then AcvSubNo = Val(Replace(lb.Text, "&nbsp;", ""))
                    ' Code fields keep their text with only the &nbsp; placeholder removed, so an
                    ' empty cell gives an empty string.
                    lb = myDataGridItem.FindControl("LBdgAcvPlanCode")
                    If lb IsNot Nothing Then strPlanCode = Replace(lb.Text, "&nbsp;", "")
                    lb = myDataGridItem.FindControl("LBdgAcvOutlayCode")
                    If lb IsNot Nothing Then strOutlayCode = Replace(lb.Text, "&nbsp;", "")
                    lb = myDataGridItem.FindControl("LBdgAcvOutlayYear")
                    If lb IsNot Nothing Then strOutlayYear = Replace(lb.Text, "&nbsp;", "")
                    lb = myDataGridItem.FindControl("LBdgAcvBgtSourceCode")
                    If lb IsNot Nothing Then strBgtSourceCode = Replace(lb.Text, "&nbsp;", "")
                    lb = myDataGridItem.FindControl("LBdgAcvAccKind")
                    If lb IsNot Nothing Then strAccKind = Replace(lb.Text, "&nbsp;", "")
                    lb = myDataGridItem.FindControl("LBdgAcvBizCode")
                    If lb IsNot Nothing Then strBizCode = Replace(lb.Text, "&nbsp;", "")
                    lb = myDataGridItem.FindControl("LBdgResPayNo")
                    ' intResPayNo is the row's ResPayNo. 0 means no kind-2 pay exists yet.
                    If lb IsNot Nothing Then intResPayNo = Val(lb.Text)
                    ' The budget-unit label is passed to InsertActPayData in the unit position,
                    ' under the name strWorkUnitNo.
                    lb = myDataGridItem.FindControl("LBdgBgtDepCode")
                    If lb IsNot Nothing Then strWorkUnitNo = Replace(lb.Text, "&nbsp;", "")

                    ' Deletion happens only when a kind-2 pay already exists; with ResPayNo 0
                    ' nothing is written for the row. The pay is addressed under pay year
                    ' intDefYear, the session year.
                    If myCBDel.Checked Then  'checkbox控制未保留結轉
                        If intResPayNo > 0 Then
                            DB.BaseSql.DAT.BasePayMDL.DeleteActPayData(YYY, AcmNo, intDefYear, intResPayNo, strLoginUserName, vCmd, vTran, WebCon)
                            DB.BaseSql.DAT.BasePayMDL.DeleteActPayVisaData(YYY, AcmNo, intDefYear, intResPayNo, AcmNo1, 0, 0, vCmd, vTran, WebCon)
                        End If
                    ElseIf myCBSelect.Checked And myCBSelect.Enabled Then '單筆明細控制未保留結轉
                        Dim NormalMoney As Double = 0
                        Dim ReserveMoney As Double = 0
                        ' The remaining amount shown in the row is the upper limit; commas are
                        ' removed first because Val stops at the first comma (Val('1,200') is 1).
                        Dim TXTStayMoney As Double = Val(Replace(CType(myDataGridItem.FindControl("LBdgTotalMoneyUnPaid"), Label).Text, ",", "")) '把總餘額換到N1
                        Dim TXTAcmBalance0 As Double = Val(Replace(CType(myDataGridItem.FindControl("TBdgMoney0"), TextBox).Text, ",", "")) '一般數
                        Dim TXTAcmBalance1 As Double = Val(Replace(CType(myDataGridItem.FindControl("TBdgMoney1"), TextBox).Text, ",", "")) '保留準備數
                        ' A negative entry, or two entries whose sum exceeds the remaining amount,
                        ' skips the row and adds a message: remaining 10,000 with 3,000 and 8,000
                        ' is refused, since 11,000 > 10,000. Later rows are still processed.
                        If TXTAcmBalance0 < 0 OrElse TXTAcmBalance1 < 0 OrElse ((TXTAcmBalance0 + TXTAcmBalance1) > TXTStayMoney) Then
                            If ErrMsg <> "" Then
                                ErrMsg &= vbCrLf
                            End If
                            ErrMsg &= "簽証編號：" & myDataGridItem.Cells(6).Text & " 保留金額大於剩餘金額，或是輸入負數，故未存檔成功。"
                        Else
                            ' NormalMoney is what is left after both entries: remaining 10,000
                            ' with TBdgMoney0 2,000 and TBdgMoney1 3,000 gives NormalMoney 5,000
                            ' and ReserveMoney 3,000.
                            NormalMoney = Val(Replace(CType(myDataGridItem.FindControl("LBdgTotalMoneyUnPaid"), Label).Text, ",", "")) - Val(Replace(CType(myDataGridItem.FindControl("TBdgMoney1"), TextBox).Text, ",", "")) - Val(Replace(CType(myDataGridItem.FindControl("TBdgMoney0"), TextBox).Text, ",", ""))
                            ReserveMoney = Val(Replace(CType(myDataGridItem.FindControl("TBdgMoney1"), TextBox).Text, ",", ""))
                            Dim strReason As String = ""
                            ' Pays are written only in FunFlag '1' and '0'; in '2' the amount
                            ' inputs are disabled, this block is skipped and strReason stays
                            ' empty.
                            If strFunFlag = "1" OrElse strFunFlag = "0" Then

                                ' When both amounts are 0 nothing is deleted or written, so any
                                ' earlier kind-2 pay and reason stay as they were.
                                If NormalMoney > 0 OrElse ReserveMoney > 0 Then
                                    ' Checked outlay values are joined with commas, 'A' and 'B'
                                    ' giving 'A,B'; this text goes to the next-year carry, not
                                    ' into the pay.
                                    For J As Integer = 0 To CBLOutlay.Items.Count - 1
                                        If CBLOutlay.Items(J).Selected Then
                                            If Strings.Len(Trim(strReason)) > 0 Then strReason &= ","
                                            strReason &= CBLOutlay.Items(J).Value
                                        End If
                                    Next
                                    '產生與更新新的
                                    Dim intPayNo As Integer = intResPayNo
                                    ' An existing kind-2 pay number is reused; a new number is
                                    ' requested under pay year intDefYear only when there is none.
                                    If intPayNo = 0 Then
                                        intPayNo = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(YYY, AcmNo, intDefYear, Nothing, Nothing, Nothing)
                                    End If
                                    '先刪除再新增。不能用update的原因是，acpKind可能會由2變成1，且新增的主檔資料是空白的，無法與原資料merge在一起
                                    DB.BaseSql.DAT.BasePayMDL.DeleteActPayData(YYY, AcmNo, intDefYear, intPayNo, strLoginUserName, vCmd, vTran, WebCon)
                                    ' The new header is dated the last day of year YYY (month 12,
                                    ' day 31, and YYY plus 1911 followed by /12/31), passes '2'
                                    ' and the row's budget unit, and is recorded under the login
                                    ' user and unit.
                                    DB.BaseSql.DAT.BasePayMDL.InsertActPayData(YYY, AcmNo, intDefYear, intPayNo, 12, 31, (YYY + 1911) & "/12/31", "2", strWorkUnitNo, (YYY + 1911) & "/12/31", strDefTeamNo, strLoginDepNo, Nothing, strLoginUserName, 0, "結轉保留", 0, 0, Nothing, Nothing, Now(), strLoginUserName, Nothing, Nothing, "1", Date.Today.Date, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, -1, vCmd, vTran, WebCon, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing)
                                    ' Old lines of this pay are cleared before insertion, so
                                    ' saving the same row twice leaves one set of lines, not two.
                                    DB.BaseSql.DAT.BasePayMDL.DeleteActPayVisaData(YYY, AcmNo, intDefYear, intPayNo, AcmNo1, 0, 0, vCmd, vTran, WebCon)
                                    '一般金額的結轉
                                    If NormalMoney > 0 Then
                                        ' The normal amount becomes its own line with memo
                                        ' 保留調整數結轉, passing 1 where the reserve line passes 2.
                                        DB.BaseSql.DAT.BasePayMDL.InsertActPayVisaData(YYY, AcmNo, intDefYear, intPayNo, AcvNo, AcmNo1, AcvNo1, AcmNo2, AcvNo2, 1, AcmNoPrv, strPlanCode, strOutlayYear, strOutlayCode, strBgtSourceCode, strAccKind, strBizCode, "0", 0, 0, Nothing, "保留調整數結轉", Nothing, Nothing, NormalMoney, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, vCmd, vTran, WebCon, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    End If
                                    '保留金額的結轉
                                    If ReserveMoney > 0 Then
                                        ' The reserve line passes ReserveMoney twice, once
                                        ' negated, with memo 保留數準備結轉; a zero amount writes no
                                        ' line.
                                        DB.BaseSql.DAT.BasePayMDL.InsertActPayVisaData(YYY, AcmNo, intDefYear, intPayNo, AcvNo, AcmNo1, AcvNo1, AcmNo2, AcvNo2, 2, AcmNoPrv, strPlanCode, strOutlayYear, strOutlayCode, strBgtSourceCode, strAccKind, strBizCode, "0", 0, ReserveMoney * (-1), Nothing, "保留數準備結轉", Nothing, Nothing, ReserveMoney, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, vCmd, vTran, WebCon, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    End If
                                    '更新轉入原因
                                    UpdateCarryOverReason(myDataGridItem.Cells(6).Text, YYY, AcmNo, AcmNo1, Trim(CType(myDataGridItem.FindControl("TBReason"), TextBox).Text), vTran)
                                End If
                            End If
                            ' Outside FunFlag '1' the row is carried even when both amounts were
                            ' 0. A negative result is only added to the message; this row's pay
                            ' writes stay in the transaction and commit with the rest.
                            If strFunFlag <> "1" Then
                                ' Cells(6) is passed as the word number and TBNextYear through
                                ' Val, so an empty box passes 0; the call runs on WebCon inside
                                ' vTran.
                                Dim result As Integer = DB.DbSum.DAT.BudgetDT.ActNoToNextYearRestV1(myDataGridItem.Cells(6).Text, YYY, -1, True, WebCon, strReason, Val(TBNextYear.Text), "1", vTran)
                                If result < 0 Then
                                    If ErrMsg <> "" Then
                                        ErrMsg &= vbCrLf
                                    End If
                                    ErrMsg &= "動支編號：" & myDataGridItem.Cells(6).Text & "更新失敗。(原因：" & result & ")"
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' One commit for all rows: an exception in any row reaches the Catch before this point
            ' and rolls back every row, while validation and carry failures do not.
            vTran.Commit()
            If ErrMsg = "" Then
                ErrMsg = "更新成功。"
            Else
                ErrMsg &= vbCrLf & "其他則資料更新成功。"
            End If
            ' Rebinding after the commit shows the new pays and carried rows; an error here comes
            ' after the commit and cannot undo it.
            LoadDataSet()
            LoadDataSetNextYear()
            ToolsFun.WebMsgFun.Show(ErrMsg)
        Catch ex As Exception
            ' After the commit (a failed reload) there is nothing left to roll back.
            If vTran.Connection IsNot Nothing Then vTran.Rollback()
            Throw ex
        Finally
            ' Close and dispose run on success and failure alike.
            WebCon.Close()
            vCmd.Dispose()
            vTran.Dispose()
            WebCon.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the stored reasons for a word number under its year and number on a separate
    ''' connection, outside any transaction. The WHERE clause has no acmNo1 term, so rows for every
    ''' acmNo1 of that year and number go.
    ''' </summary>
    Private Sub DeleteCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0)
        Dim strSql As String
        Dim vCmd As New SqlCommand
        Dim WebCon As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        ' Opened here and released by CloseConn in the Finally below, even when the delete fails.
        WebCon.Open()
        strSql = " Delete  From actExtraDtl" &
                " Where acmYear =@parAcmYear  And acmNo=@parAcmNo  " &
                  " And acmWordNum=@parAcmWordNum   "
        With vCmd
            .CommandText = strSql
            .Connection = WebCon
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
            End With
            Try
                .ExecuteNonQuery()
            Catch ex As Exception
                Throw ex
            Finally
                ToolsFun.MsDbFun.CloseConn(WebCon)
                vCmd.Dispose()
            End Try
        End With
    End Sub


    '更新結轉原因EXTRADTL
    Private Sub UpdateCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer,
                                                ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parReason As String, ByVal parTrans As SqlClient.SqlTransaction)
        ' Delete and insert run as one batch, keeping one reason row per year, number, acmNo1 and
        ' word number; a second call replaces the reason. Runs in the caller's transaction, so a
        ' rollback of the save takes the reason back too.
        Dim strSql As String
        Dim vCmd As New SqlCommand
        ' The command borrows the transaction's connection, so parTrans must still be live; the
        ' connection is left open for the caller to close.
        Dim WebCon As SqlClient.SqlConnection = parTrans.Connection
        strSql = " Delete  From actExtraDtl" &
                " Where acmYear =@parAcmYear  And acmNo=@parAcmNo  And AcmNo1=@parAcmNo1" &
                  " And acmWordNum=@parAcmWordNum   "
        ' An empty reason is stored as an empty string rather than skipped.
        strSql &= " ; Insert Into actExtraDtl (acmYear, acmNo, acmNo1 ,acmWordNum, acmReason ) " &
                    "Values ( @parAcmYear  , @parAcmNo, @parAcmNo1 , @parAcmWordNum   , @parReason  ) "
        With vCmd
            .CommandText = strSql
            .Connection = WebCon
            .Transaction = parTrans
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                .Add(New SqlParameter("@parReason", parReason))
            End With
            Try
                .ExecuteNonQuery()
            Catch ex As Exception
                Throw ex
            Finally
                vCmd.Dispose()
            End Try
        End With
    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Touches only data rows; header, footer and pager rows fall outside the type check.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or
            e.Item.ItemType = ListItemType.SelectedItem Or
             e.Item.ItemType = ListItemType.AlternatingItem Or
            e.Item.ItemType = ListItemType.EditItem Then

            'e,item.cells即整列資料的集合，而item.cells(3)，就是dg.columns(3)，但是要注意的是，有些column是隱藏的，此時實際顯示畫面時，dg.columns(3)是看不出來的
            e.Item.Cells(4).Text = BaseBiz.WDateToCDate(Server.HtmlEncode(e.Item.Cells(4).Text))
            ' A row already present next year gets both checkboxes disabled; for CBdgSelect,
            ' BtnCarryNext_Click also checks Enabled before saving.
            Dim myDoneFlag As Label = CType(e.Item.FindControl("LBdgDoneFlag"), Label)
            Dim myCBSelect As CheckBox = CType(e.Item.FindControl("CBdgSelect"), CheckBox)
            Dim myCBDel As CheckBox = CType(e.Item.FindControl("CBDel"), CheckBox)
            If myDoneFlag IsNot Nothing Then
                If Val(myDoneFlag.Text) > 0 Then
                    myCBSelect.Enabled = False
                    myCBDel.Enabled = False
                Else
                    myCBSelect.Enabled = True
                    myCBDel.Enabled = True
                End If
            End If
            ' FunFlag '2' locks the reason and both amount boxes, in line with BtnCarryNext_Click
            ' writing no pay in that mode.
            If strFunFlag = "2" Then
                CType(e.Item.FindControl("TBReason"), TextBox).Enabled = False
                CType(e.Item.FindControl("TBdgMoney1"), TextBox).Enabled = False
                CType(e.Item.FindControl("TBdgMoney0"), TextBox).Enabled = False
            Else
                CType(e.Item.FindControl("TBReason"), TextBox).Enabled = True
                CType(e.Item.FindControl("TBdgMoney1"), TextBox).Enabled = True
                CType(e.Item.FindControl("TBdgMoney0"), TextBox).Enabled = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Called from Page_PreRender after any handler has rebound the grid. Walks DataGrid1 in order
    ''' and shows the select box and reason box only on the first row of each run of equal Cells(6)
    ''' text, so W1, W1, W2 gives shown, hidden, shown. It depends on GetReserveSql's ORDER BY to
    ''' keep equal word numbers adjacent; CBDel stays visible on every row.
    ''' </summary>
    Private Sub HideCBdgSelect()
        Dim I As Integer
        Dim tmpAcmWordNum As String = ""
        With DataGrid1
            For I = 0 To .Items.Count - 1 Step 1
                If tmpAcmWordNum = .Items(I).Cells(6).Text Then
                    CType(.Items(I).FindControl("CBdgSelect"), CheckBox).Visible = False
                    CType(.Items(I).FindControl("TBReason"), TextBox).Visible = False
                Else
                    CType(.Items(I).FindControl("CBdgSelect"), CheckBox).Visible = True
                    CType(.Items(I).FindControl("TBReason"), TextBox).Visible = True
                    tmpAcmWordNum = .Items(I).Cells(6).Text
                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Deletes each checked and enabled DataGrid2 row through DelActNoData with no shared
    ''' transaction, so each row succeeds or fails on its own; failures are collected in ErrMsg and
    ''' both grids are rebound afterwards.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        Dim I As Integer
        Dim ErrMsg As String
        For I = 0 To DataGrid2.Items.Count - 1 Step 1
            Dim myDataGridItem As DataGridItem = DataGrid2.Items(I)
            Dim myCBSelect2 As CheckBox = CType(myDataGridItem.FindControl("CBdgSelect2"), CheckBox)
            If myCBSelect2.Checked And myCBSelect2.Enabled Then  '單筆明細刪除
                Dim strAcmWordNum As String
                Dim intAcmYear, intAcmNo As Integer
                strAcmWordNum = CType(myDataGridItem.FindControl("LBdgAcmWordNum"), Label).Text
                ' The year label and the ToolTip are converted to Integer implicitly, so both have
                ' to hold digits.
                intAcmYear = CType(myDataGridItem.FindControl("LBdgAcmYear"), Label).Text
                intAcmNo = CType(myDataGridItem.FindControl("LBdgAcmWordNum"), Label).ToolTip
                Dim intResult As Integer = DB.DbSum.DAT.BudgetDT.DelActNoData(strAcmWordNum, intAcmYear, -1, True, Nothing)
                ' The reason sits under the year the row was carried from, so the year is lowered
                ' by one (101 becomes 100). The number comes from the label's ToolTip. A row the
                ' delete refused (negative result) keeps its reason and is named in the message.
                If intResult < 0 Then
                    ErrMsg &= "動支編號：" & strAcmWordNum & "刪除失敗。(原因：" & intResult & ")" & vbCrLf
                Else
                    DeleteCarryOverReason(strAcmWordNum, intAcmYear - 1, intAcmNo, 0)
                End If
            End If
        Next
        ' Rebinding runs even when nothing was checked, and the message appears only if some
        ' delete failed.
        Call LoadDataSet()
        Call LoadDataSetNextYear()
        If ErrMsg <> "" Then ToolsFun.WebMsgFun.Show(ErrMsg)

    End Sub

    Private Sub DataGrid2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid2.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' For data rows only, passes Cells(2), HTML-encoded first, through BaseBiz.WDateToCDate, as
    ''' DataGrid1_ItemDataBound does for Cells(4).
    ''' </summary>
    Private Sub DataGrid2_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or
            e.Item.ItemType = ListItemType.SelectedItem Or
             e.Item.ItemType = ListItemType.AlternatingItem Or
            e.Item.ItemType = ListItemType.EditItem Then
            'e,item.cells即整列資料的集合，而item.cells(3)，就是dg.columns(3)，但是要注意的是，有些column是隱藏的，此時實際顯示畫面時，dg.columns(3)是看不出來的
            e.Item.Cells(2).Text = BaseBiz.WDateToCDate(Server.HtmlEncode(e.Item.Cells(2).Text))
        End If

    End Sub
    ''' <summary>
    ''' Same first-of-run rule as HideCBdgSelect, keyed on LBdgAcmWordNum: only the first row of
    ''' each word number shows CBdgSelect2. Any row with PayCnt above 0 is disabled, so with PayCnt
    ''' 2 the first row's box shows but cannot be used, and BtnDelete_Click skips it because it also
    ''' checks Enabled.
    ''' </summary>
    Private Sub HideCBdgSelect2()
        Dim I As Integer
        Dim tmpAcmWordNum As String = ""
        Dim myCtrl As Boolean = False
        Dim _val As Integer = -1

        With DataGrid2
            For I = 0 To .Items.Count - 1 Step 1
                Dim myAcmWordNum As Label = CType(.Items(I).FindControl("LBdgAcmWordNum"), Label)  '是看acmWordNum是否重複
                Dim myPayCnt As Label = CType(.Items(I).FindControl("LBdgPayCnt"), Label)
                If tmpAcmWordNum = myAcmWordNum.Text Then
                    CType(.Items(I).FindControl("CBdgSelect2"), CheckBox).Visible = False
                    If Val(myPayCnt.Text & "") > 0 Then '已產生暫付單，此筆結轉後不同，要先刪除
                        CType(.Items(I).FindControl("CBdgSelect2"), CheckBox).Enabled = False
                    End If
                Else
                    CType(.Items(I).FindControl("CBdgSelect2"), CheckBox).Visible = True
                    If Val(myPayCnt.Text & "") > 0 Then '已產生暫付單，此筆結轉後不同，要先刪除
                        CType(.Items(I).FindControl("CBdgSelect2"), CheckBox).Enabled = False
                    Else
                        CType(.Items(I).FindControl("CBdgSelect2"), CheckBox).Enabled = True
                    End If
                    tmpAcmWordNum = myAcmWordNum.Text
                End If
            Next
        End With

    End Sub
    ''' <summary>
    ''' Runs after the click handlers and data binding, so the hiding rules apply to whatever the
    ''' grids hold at the end of the request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Call HideCBdgSelect()
        Call HideCBdgSelect2()
    End Sub

    ''' <summary>
    ''' FunFlag '1' binds only DataGrid1; every other value binds both grids. The outlay checkboxes
    ''' are reloaded for the working year plus one on each click.
    ''' </summary>
    Private Sub BtnList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnList.Click
        If strFunFlag = "1" Then
            Call LoadDataSet()
        ElseIf strFunFlag = "2" Then
            Call LoadDataSet()
            Call LoadDataSetNextYear()
        Else
            Call LoadDataSet()
            Call LoadDataSetNextYear()
        End If

        Call LoadDDLData(Val(TBYear.Text) + 1)
    End Sub

    Private Function SetOtherCarryOver(ByVal parNextAcmYear As Integer, ByVal parAcmWordNum As String)

    End Function

End Class
