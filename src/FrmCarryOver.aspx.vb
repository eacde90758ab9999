' Lists a year's budget-use records that still have an unpaid amount or an unsettled prepayment,
' carries the rows the user selects into the next year with a reason, and lists or deletes the
' next-year records that carry-over produced. Page_Load fills the filter lists on the first
' request only. BtnList_Click, BtnCarryNext_Click and BtnDelete_Click rebuild both grids through
' LoadDataSet and LoadDataSetNextYear. Those call GetReserveDT, which builds its SQL from
' GetReserveSql and GetReserveBaseSql and binds each non-empty filter as a parameter. Each carried
' row runs its BudgetDT steps in one transaction and writes its reason to actExtraDtl, which the
' listing query joins back in. Page_PreRender then runs HideCBdgSelect and HideCBdgSelect2, which
' rely on the rows being ordered by word number.
Imports DB.LSBAct.DAT                             ' LSBAct 系統 DB access layer
Imports ToolsFun                                  ' 字串、資料庫處理模組
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT        ' 基本資料處理
Imports DB.DbSum.DAT
Imports System.Data.SqlClient   ' Sql 模組
Imports DB.BaseSql.DAT


''' <summary>
''' Grid rows are read back by fixed cell positions: Cells(3) year, Cells(4) word number, and
''' Cells(12), Cells(13) and Cells(19) as record numbers. The column order of DataGrid1 and
''' DataGrid2 in the markup is therefore a contract with the click handlers and the hide passes, and
''' moving a column breaks carry-over and delete.
''' </summary>
Public Class FrmCarryOver
    Inherits System.Web.UI.Page

    '*   +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '*   +    宣告變數和定數 
    '*   +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '   1. 本頁局部變數
    '   2. Session 變數
    Dim intDefYear As Integer
    ''' <summary>
    ''' Like intDefYear, these fields hold nothing between requests: a new page object serves each
    ''' request, and Page_Load refills them before any button handler runs.
    ''' </summary>
    Dim intDefMonth As Integer
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo As String
    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String

    '*   +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '*   +    設定程式參數 
    '*   +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '****** 設定及載入頁面上之控制項

        '****** 檢查　Session 
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("default_UserName"), 1)
        ' Copied on every request, postbacks included. A missing Session key converts to 0 for the
        ' Integer fields and leaves the String fields as Nothing.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("Default_TeamNo")
        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        '****** 各項 WebControl 內容初值設定
        If Not IsPostBack Then
            '****** 單位預算 TextBox 處理
            TBYear.Text = intDefYear
            '****** 計畫編號 DropDownList 處理
            Dim strToDay As String
            ' Adds 1911 to the default year and appends today's month and day. For example,
            ' default year 100 on a 5 March gives "2011/03/05", which is passed to GetDepPlanDT as
            ' the date argument.
            strToDay = (intDefYear + 1911) & "/" & Format(Date.Today.Date, "MM/dd")
            ' Filled only on the first request; afterwards the selection comes back with the
            ' posted form. LoadDataSet and LoadDataSetNextYear split the selected value on ':' and
            ' read both parts, so the values must keep that two-part form.
            WebDDListFun.SetItems(DDLPlan, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, 0, Nothing, Nothing, strToDay, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)
            '****** 請購單位 DropDownList 處理
            WebDDListFun.SetItems(DDLWorkDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)

            ' Like the other lists, the outlay list is not rebuilt on postback, so the user's
            ' choice survives clicks on List, Carry and Delete.
            LoadOulData()
        End If
    End Sub

    '*   +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '*   +    程式功能副程式
    '*   +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        ' Each value is "version:outlaycode" and each text is the code, three spaces, then the
        ' name. LTRIM(STR(...)) turns version 3 into "3", so outlay A01 gets the value "3:A01".
        ' DISTINCT keeps one entry per version and code pair. GetReserveDT later drops the part
        ' before ':' so that only the code filters the query.
        WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", 0, Nothing, Nothing, Nothing, Nothing, Nothing, ":", True, Nothing, Nothing, Nothing), "......", Nothing, False, False)
    End Sub

    ''' <summary>
    ''' Fills the CBLOutlay checkbox list with the plan-code rows that GetPlanCodeDT returns for the
    ''' given year. Only BtnList_Click calls it, passing the entered year plus one, so the list
    ''' stays empty until List is pressed. BtnCarryNext_Click joins the values of the checked items.
    ''' </summary>
    Private Sub LoadDDLData(ByVal parOulYear As Integer)
        Dim dtPlanCode As New DataTable

        '載入一級用途使用與結轉
        dtPlanCode = DB.DbSum.DAT.codPlanOutlayDT.GetPlanCodeDT("=1", Nothing, parOulYear, Nothing, Nothing, Nothing, 0, False, "", Nothing)
        ' The Name column is what the user sees; the Code column is the item value that
        ' BtnCarryNext_Click sends to ActNoToNextYearRest.
        CBLOutlay.DataTextField = "Name"
        CBLOutlay.DataValueField = "Code"
        CBLOutlay.DataSource = dtPlanCode
        CBLOutlay.DataBind()
    End Sub

    '   2. 系統副程式 : LoadDataSet
    '      -- 將所選擇欄位資料由資料庫中取出
    '      -- 顯示資料在 DataGrid 中
    Private Sub LoadDataSet()
        Dim dtbResult As DataTable

        ' Without a plan selection, both parts stay Nothing. The Integer parOulYear then receives
        ' 0, and GetReserveDT adds no plan filter.
        Dim parPlanCode, strFirstPlanCode, strSecondPlanCode As String

        '設定計畫資料
        If DDLPlan.SelectedValue <> "" Then
            ' HtmlEncode runs before the split. It leaves ':' alone, so the split point does not
            ' move, but characters such as '&' reach the query in encoded form. The first part
            ' goes to the Integer parOulYear and the second becomes the plan code.
            strFirstPlanCode = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(0)
            strSecondPlanCode = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(1)
        End If


        ' TBYear.Text must be numeric, because it converts implicitly to the Integer parYear and
        ' the conversion throws otherwise. The outlay value still carries its "version:" prefix
        ' here; GetReserveDT strips it. An empty word-number box adds no word-number filter.
        dtbResult = GetReserveDT(TBYear.Text, parOulYear:=strFirstPlanCode, parPlanCode:=strSecondPlanCode, parWorkDep:=Server.HtmlEncode(DDLWorkDep.SelectedValue), parOulCode:=Server.HtmlEncode(DDLOul.SelectedValue), parAcmWordNum:=Server.HtmlEncode(TBacmWordNum.Text))
        '****** DataGrid 資料處理
        DataGrid1.DataSource = dtbResult
        ' DataBind raises DataGrid1_ItemDataBound for each row. That handler converts the date
        ' cell and enables or disables each checkbox before the totals are computed.
        DataGrid1.DataBind()


        Dim dblAcvMoney, dblTotalMoneyUnPaid As Double
        dblAcvMoney = 0
        dblTotalMoneyUnPaid = 0

        '計算總計
        Dim intRow As Integer
        ' An empty result skips the loop and leaves both totals at 0, which displays as "0".
        For intRow = 0 To dtbResult.Rows.Count - 1
            ' DoneFlag counts actMain rows of the following year with the same word number. Rows
            ' already carried stay listed but drop out of the totals. Example: rows (1000, unpaid
            ' 400, DoneFlag 0) and (2000, unpaid 2000, DoneFlag 1) give totals 1,000 and 400.
            If dtbResult.Rows(intRow)("DoneFlag") = 0 Then '0表示下一年度尚未作此預算編號
                dblAcvMoney = dblAcvMoney + dtbResult.Rows(intRow)("acvMoney")
                dblTotalMoneyUnPaid = dblTotalMoneyUnPaid + dtbResult.Rows(intRow)("TotalMoneyUnPaid")
            End If
        Next

        ' "#,##0" rounds to a whole number and adds thousands separators, so 1234567.6 is shown as
        ' "1,234,568".
        LBVisaTotal.Text = Format(dblAcvMoney, "#,##0")  '顯示計算結果到畫面
        LBVisaLeftTotal.Text = Format(dblTotalMoneyUnPaid, "#,##0") '顯示計算結果到畫面
    End Sub

    '   2. 系統副程式 : LoadDataSetNextYear
    '      -- 將所選擇欄位資料由資料庫中取出
    '      -- 顯示資料在 DataGrid 中
    Private Sub LoadDataSetNextYear()
        Dim dtbResult As DataTable

        Dim parPlanCode, strFirstPlanCode, strSecondPlanCode As String

        '設定計畫資料
        If DDLPlan.SelectedValue <> "" Then
            strFirstPlanCode = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(0)
            strSecondPlanCode = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(1)
        End If

        ' With loose typing, TBYear.Text + 1 is numeric addition, so "100" gives 101. A non-empty
        ' parAcmBgtKind puts GetReserveSql in next-year mode. Rows must then have acmBgtKind '1',
        ' and each row's reason is joined through acmBgtYear and acmBgtAcmNo back to the record it
        ' came from.
        dtbResult = GetReserveDT(parYear:=TBYear.Text + 1, parAcmBgtKind:="1", parOulYear:=strFirstPlanCode, parPlanCode:=strSecondPlanCode, parWorkDep:=Server.HtmlEncode(DDLWorkDep.SelectedValue), parOulCode:=Server.HtmlEncode(DDLOul.SelectedValue), parAcmWordNum:=Server.HtmlEncode(TBacmWordNum.Text))

        '****** DataGrid2 資料處理
        DataGrid2.DataSource = dtbResult
        DataGrid2.DataBind()

        Dim dblAcvMoney, dblTotalMoneyUnPaid As Double
        dblAcvMoney = 0
        dblTotalMoneyUnPaid = 0

        '計算總計
        Dim intRow As Integer
        ' This loop has no DoneFlag test, so every row listed in DataGrid2 counts toward
        ' LBCarryTotal.
        For intRow = 0 To dtbResult.Rows.Count - 1
            dblAcvMoney = dblAcvMoney + dtbResult.Rows(intRow)("acvMoney")
            dblTotalMoneyUnPaid = dblTotalMoneyUnPaid + dtbResult.Rows(intRow)("TotalMoneyUnPaid")
        Next

        LBCarryTotal.Text = Format(dblAcvMoney, "#,##0")  '顯示計算結果到畫面
    End Sub

    '用途最主要工作關鍵：抓出一些用途想要的欄位資料
    Private Function GetReserveDT(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As DataTable
        ' A ':' counts only after the first character, and the text after it becomes the code:
        ' "3:A01" gives "A01", while "A01" stays as it is. Nothing or "" leaves strPlanCode
        ' Nothing, which GetReserveBaseSql and the parameter block both read as "no filter".
        Dim strPlanCode As String
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                strPlanCode = parPlanCode.Split(":")(1)
            Else
                strPlanCode = parPlanCode
            End If
        End If
        Dim strOulCode As String
        ' DDLOul values always carry a version prefix, so this branch is what turns a selected
        ' outlay into the bare code used in the LIKE filter.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                strOulCode = parOulCode.Split(":")(1)
            Else
                strOulCode = parOulCode
            End If
        End If

        ' Passes the stripped codes. The placeholders written by GetReserveBaseSql must match the
        ' parameters added below.
        Dim strSql As String = GetReserveSql(parYear, parAcmBgtKind, parOulYear, strPlanCode, parWorkDep, parFieldTxt, strOulCode, parAcmWordNum)

        Dim dtbResult As New DataTable
        Dim conn As SqlConnection = MsDbFun.NewConn()
        Dim cmd As New SqlCommand(strSql, conn)
        cmd.CommandType = CommandType.Text
        With cmd.Parameters
            ' Each parameter is added under the same test that made GetReserveBaseSql write its
            ' placeholder. In VB, '<> ""' and '<> Nothing' both treat Nothing and "" alike. The
            ' placeholder appears in both halves of the UNION, and one parameter serves both. If
            ' the two tests drift apart, SQL Server rejects the undeclared variable.
            If strPlanCode <> "" Then .Add(New SqlParameter("@parPlanCode", strPlanCode))
            If parWorkDep <> "" Then .Add(New SqlParameter("@parWorkDep", parWorkDep))
            If strOulCode <> "" Then .Add(New SqlParameter("@parOulCode", strOulCode))
            If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
        End With
        Try
            Dim da As New SqlDataAdapter(cmd)
            ' Fill opens the connection itself when it is closed. The Finally block closes it
            ' through MsDbFun.CloseConn and disposes the command even when Fill throws, and the
            ' exception still reaches the caller.
            da.Fill(dtbResult)
        Finally
            MsDbFun.CloseConn(conn)
            cmd.Dispose()
        End Try
        Return dtbResult
    End Function

    ' 取回資料的 SQL 字串
    Private Function GetReserveSql(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As String
        Dim strSelect As String
        ' Selects from a derived table so that the outer WHERE can test computed columns such as
        ' TotalMoneyUnPaid, which the inner SELECT cannot reference by alias.
        strSelect += " Select Distinct DS.*, ED.acmReason From ( " & vbCrLf
        ' The first half reads actVisa, actVisa1 and actVisa2. The second passes "More" and so
        ' reads actVisaMore, actVisa1More and actVisa2More with the same columns and filters.
        strSelect += GetReserveBaseSql(parYear, parAcmBgtKind, parOulYear, parPlanCode, parWorkDep, parFieldTxt, parOulCode, parAcmWordNum) & vbCrLf
        ' UNION drops rows duplicated within or across the halves. The PV join in each half can
        ' give one row per payment of a visa line, and rows that are equal in every column
        ' collapse to one.
        strSelect += " Union " & vbCrLf
        strSelect += GetReserveBaseSql(parYear, parAcmBgtKind, parOulYear, parPlanCode, parWorkDep, parFieldTxt, parOulCode, parAcmWordNum, "More") & vbCrLf
        strSelect += " ) DS  "
        ' In next-year mode, the reason comes from the actExtraDtl row of the source record named
        ' by acmBgtYear and acmBgtAcmNo. Otherwise it comes from the row's own year, number and
        ' sub number, the key that UpdateCarryOverReason writes. A null sub number is compared as
        ' 0 on both sides.
        If parAcmBgtKind <> Nothing Then
            strSelect += " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            strSelect += " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If
        ' A row is kept while either an unpaid balance or an unsettled prepayment is above zero. A
        ' line that is fully paid with no prepayment left does not appear.
        strSelect += " Where (TotalTempPayLeft >0 Or TotalMoneyUnPaid >0) "
        ' The hide passes in Page_PreRender compare each row's word-number cell with the previous
        ' row's. This order puts equal word numbers next to each other, so each group is one run.
        strSelect += " Order by DS.acmWordNum , DS.acmNo "
        Return strSelect
    End Function

    ' 取回資料的 SQL 字串
    Private Function GetReserveBaseSql(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parActVisaMoreFlag As String = "") As String
        ' Each key takes the deepest level present: level 2 (M2/V2) over level 1 (M1/V1) over main
        ' (M/V), with missing sub numbers as 0. A line with a level-1 record of acmNo1 5 and no
        ' level 2 gives acmNo1 5 and acmNo2 0. The payment subqueries below match on these same
        ' resolved keys.
        Dim strSelect As String = ""
        strSelect += " SELECT  " & vbCrLf & _
            "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmyear " & vbCrLf & _
            " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf & _
            " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf & _
            " , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf & _
            " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf & _
            " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf & _
            " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf & _
            " , M.acmWordNum, D.dptName  " & vbCrLf & _
            " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf & _
            " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
            " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf
        ' TotalTruePaid sums money plus adjustment over payments whose prepay flag is '0' or null.
        ' TotalTempPaid sums the same over payments flagged '1'. TotalOffSetPaid sums actpayVisa1
        ' rows tied to the one payment joined as PV, matched by its keys, pay year, pay number and
        ' sub number.
        strSelect += " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
            " FROM actPayVisa PVD  " & vbCrLf & _
            " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
            "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
            "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
            "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)   " & vbCrLf & _
            "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf & _
            "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
            "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf & _
            " ) AS TotalTruePaid  " & vbCrLf & _
            " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)   " & vbCrLf & _
            " FROM actpayVisa PVD   " & vbCrLf & _
            " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
            "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)   " & vbCrLf & _
            "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)   " & vbCrLf & _
            "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)    " & vbCrLf & _
            "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)    " & vbCrLf & _
            "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
            "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1'   " & vbCrLf & _
            "  ) AS TotalTempPaid   " & vbCrLf & _
            " , (   SELECT IsNull(SUM(IsNull(PVD1.acvMoney,0)+ IsNull(PVD1.acvAdjustmoney,0) ) ,0)   " & vbCrLf & _
            " FROM actpayVisa1 PVD1  " & vbCrLf & _
            "  WHERE PVD1.acmyear = IsNull(PV.acmYear, 0)  " & vbCrLf & _
            "    AND PVD1.acmno = IsNull(PV.acmNo,0)  " & vbCrLf & _
            "    AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0)    " & vbCrLf & _
            "    AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0)   " & vbCrLf & _
            "    AND PVD1.acvNo =  ISNULL(PV.acvNo,0)    " & vbCrLf & _
            "    AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)   " & vbCrLf & _
            "    AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)   " & vbCrLf & _
            "    And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf & _
            "    And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf & _
            "    And PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf & _
            "    ) AS TotalOffSetPaid  "
        ' For the memo, each level prefers its visa memo over its main memo, and the deepest level
        ' with either wins.
        strSelect += " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf
        ' TotalMoneyUnPaid subtracts every payment, whatever its prepay flag, from the line
        ' amount. Example: 10000 with payments 3000+0 and 2000+(-500) gives 10000 - 4500 = 5500.
        ' TotalTempPayLeft applies only when the joined payment PV is flagged '1'. It is that
        ' payment's amount minus its offsets, for example 4000 - 2500 = 1500; in any other case it
        ' is 0.
        strSelect += " , ( " & vbCrLf & _
            "            ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) -  " & vbCrLf & _
            "               ( SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0)  " & vbCrLf & _
            "                       FROM actpayVisa PVD  WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)  " & vbCrLf & _
            "                                   AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & vbCrLf & _
            "                                   AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & vbCrLf & _
            "                                   AND PVD.acmno2 = ISNULL(M2.acmNo2, 0)   " & vbCrLf & _
            "                                   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
            "                                   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)   " & vbCrLf & _
            "                                   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)   " & vbCrLf & _
            "                )  " & vbCrLf & _
            "     ) as TotalMoneyUnPaid     " & vbCrLf & _
            " , Case When IsNull(PV.acvPrePayFlag,0)='1' Then " & vbCrLf & _
            "           (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
            "                       FROM actpayVisa PVD " & vbCrLf & _
            "                       WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
            "                         AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
            "                         AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
            "                         AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
            "                         AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf & _
            "                         AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf & _
            "                         AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf & _
            "                           And PVD.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf & _
            "                           And PVD.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf & _
            "                           and PVD.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf & _
            "            )   " & vbCrLf & _
            "        -         " & vbCrLf & _
            "            (   SELECT IsNull(SUM(IsNull(PVD1.acvMoney,0)+ IsNull(PVD1.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
            "                         FROM actpayVisa1 PVD1  " & vbCrLf & _
            "                         WHERE PVD1.acmyear = IsNull(PV.acmYear, 0) " & vbCrLf & _
            "                           AND PVD1.acmno = IsNull(PV.acmNo,0) " & vbCrLf & _
            "                           AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0) " & vbCrLf & _
            "                           AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0) " & vbCrLf & _
            "                           AND PVD1.acvNo =  ISNULL(PV.acvNo,0)  " & vbCrLf & _
            "                           AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)  " & vbCrLf & _
            "                           AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)  " & vbCrLf & _
            "                           And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf & _
            "                           And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf & _
            "                           and PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf & _
            "             )    " & vbCrLf & _
            " Else                          " & vbCrLf & _
            "           0 " & vbCrLf & _
            " End As TotalTempPayLeft  " & vbCrLf
        ' DoneFlag counts actMain rows of the next year with the same word number, and callers
        ' test it against 0. PayCount counts payments of this line whose pay year equals their acm
        ' year.
        strSelect += ", (    SELECT COUNT(*) FROM actMain MD  " & vbCrLf & _
                " WHERE  MD.acmYear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1  " & vbCrLf & _
                " And MD.acmWordNum=M.acmWordNum  " & vbCrLf & _
                ") AS DoneFlag  " & vbCrLf & _
                ", (Select Count(PVD.acpPayNo) From    " & vbCrLf & _
                " actPayVisa PVD   " & vbCrLf & _
                " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
                " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
                " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
                " And PVD.acpPayYear=PVD.acmYear " & vbCrLf & _
                " ) as PayCount "
        ' These two columns feed the next-year reason join in GetReserveSql. They must stay in the
        ' inner SELECT for DS to expose them.
        strSelect += " , M.acmBgtYear, M.acmBgtAcmNo " & vbCrLf
        ' The suffix in parActVisaMoreFlag picks the table set. V1 attaches to V by year, number
        ' and acvNo, and V2 attaches to V1, or to V when V1 is missing. The department comes from
        ' the level-1 work unit, else the main one.
        strSelect += " FROM  (actMain M Join actVisa" & parActVisaMoreFlag & " V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf & _
                " LEFT OUTER JOIN (actMain1 M1 Join actVisa1" & parActVisaMoreFlag & " V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo AND V1.acvNo = V.acvNo  " & vbCrLf & _
                " LEFT OUTER JOIN (actMain2 M2 Join actVisa2" & parActVisaMoreFlag & " V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear)  " & vbCrLf & _
                " AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  AND V2.acvNo = ISNULL(V1.acvNo, V.acvNo)  AND V2.acmNo1 = ISNULL(V1.acmNo1, 0)  AND V2.acvNo1 = ISNULL(V1.acvNo1, 0)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode "
        ' The PV join gives one output row per payment of a visa line, each with its actPay
        ' header. A line without payments still appears with PV null, and then its offset subquery
        ' looks for keys of 0 and its TotalTempPayLeft is 0.
        strSelect += " Left Join  ( actPayVisa PV INNER JOIN actPay P ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo  AND PV.acmNo1=P.acmNo1 and PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo ) " & _
                " On PV.acmYear =IsNull(IsNull(V2.acmYear, V1.acmYear),V.acmYear) And PV.acmNo=IsNull(IsNull(V2.acmNo ,V1.acmNo),V.acmNo )  " & _
                "And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   " & _
                "And PV.acmNo1= IsNull(IsNull(V2.acmNo1,V1.acmNo1),0) " & _
                "And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   " & _
                "And PV.acmNo2=IsNull(V2.acmNo2,0)  " & _
                "And PV.acvNo2= IsNull(V2.acvNo2,0) "

        ' The constant true condition lets every later filter begin with "And".
        strSelect += "      Where 1=1 "

        ' parYear is an Integer and goes into the text as digits. It is compared with the
        ' deepest-level year.
        strSelect += " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "
        ' The level-1 value overrides the main one for both flags. A null final kind counts as
        ' '0'; a null pass flag counts as '' and so fails.
        strSelect += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        strSelect += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "

        ' Prefix match: the SQL adds '%' to the parameter, so the code "12" also matches "123". A
        ' '_' or '%' inside the value still acts as a wildcard.
        If parPlanCode <> "" Then
            strSelect += " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  @parPlanCode + '%'"
        End If

        ''10/20拮取自GetDistinct 
        If parWorkDep <> "" = True Then
            ' This parses as (parWorkDep <> "") = True, which is the same as a plain non-empty
            ' test. The filter is an exact match on the level-1 or main work unit.
            strSelect += " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= @parWorkDep "
        End If

        If parOulCode <> "" Then
            ' Same prefix rule as the plan code, applied to the deepest-level outlay code.
            strSelect += " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  @parOulCode + '%' " & vbCrLf
        End If

        If parAcmWordNum <> Nothing Then
            ' A record matches when its top word number equals the input. Without a top word
            ' number its source word number is compared, and without both its own word number is
            ' compared.
            strSelect += " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= @parAcmWordNum " & vbCrLf
        End If

        If parAcmBgtKind <> Nothing Then
            ' Any non-empty parAcmBgtKind adds the fixed test acmBgtKind = '1'; the value passed
            ' in is not written into the SQL.
            strSelect += " And IsNull(M.acmBgtKind,'')='" & "1" & "' "
        End If

        Return strSelect
    End Function

    '取得被追加之預算明細資料
    Private Function GetActMoreReserveSql(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As String
        ' Builds one query over actVisaMore with paid, temp-paid and offset totals fixed at 0, so
        ' TotalMoneyUnPaid is the whole line amount. Filters go into the text as quoted literals,
        ' so nothing has to be bound on the command. The output columns match GetReserveBaseSql.
        Dim strSelect As String
        strSelect += " SELECT  " & vbCrLf & _
            "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmyear " & vbCrLf & _
            " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf & _
            " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf & _
            " , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf & _
            " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf & _
            " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf & _
            " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf & _
            " , M.acmWordNum, D.dptName  " & vbCrLf & _
            " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf & _
            " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
            " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf
        strSelect += " , 0 AS TotalTruePaid  " & vbCrLf & _
            " , 0 AS TotalTempPaid   " & vbCrLf & _
            " , 0 AS TotalOffSetPaid  "
        strSelect += " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf
        strSelect += " , ( " & vbCrLf & _
            "            ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney)  " & vbCrLf & _
            "     ) as TotalMoneyUnPaid     " & vbCrLf & _
            " , 0 As TotalTempPayLeft  " & vbCrLf

        strSelect += ", ( SELECT COUNT(*) FROM actMain MD  " & vbCrLf & _
                " WHERE  MD.acmYear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1  " & vbCrLf & _
                " And MD.acmWordNum=M.acmWordNum  " & vbCrLf & _
                ") AS DoneFlag  " & vbCrLf & _
                ", (Select Count(PVD.acpPayNo) From    " & vbCrLf & _
                " actPayVisa PVD   " & vbCrLf & _
                " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
                " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
                " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
                " And PVD.acpPayYear=PVD.acmYear " & vbCrLf & _
                " ) as PayCount "
        strSelect += " , M.acmBgtYear, M.acmBgtAcmNo " & vbCrLf
        ' M1 is joined on the main year and number only, so every level-1 record with that number
        ' attaches. In the M2 join, a missing M1 makes the acmNo1 test compare M2.acmNo1 with
        ' itself, which is true for any non-null value.
        strSelect += " FROM  (actMain M Join actVisaMore V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf & _
                " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo   " & vbCrLf & _
                " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear)  " & vbCrLf & _
                " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo)  AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode "
        strSelect += " Left Join  ( actPayVisa PV INNER JOIN actPay P ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo  AND PV.acmNo1=P.acmNo1 and PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo ) " & _
                " On PV.acmYear =IsNull(IsNull(V2.acmYear, V1.acmYear),V.acmYear) And PV.acmNo=IsNull(IsNull(V2.acmNo ,V1.acmNo),V.acmNo )  " & _
                "And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   " & _
                "And PV.acmNo1= IsNull(IsNull(V2.acmNo1,V1.acmNo1),0) " & _
                "And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   " & _
                "And PV.acmNo2=IsNull(V2.acmNo2,0)  " & _
                "And PV.acvNo2= IsNull(V2.acvNo2,0) "

        strSelect += "      Where 1=1 "

        strSelect += " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "
        strSelect += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        strSelect += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "

        If parPlanCode <> "" Then
            ' The prefix is written between quotes with '%' appended in the text, rather than
            ' bound as @parPlanCode.
            strSelect += " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & parPlanCode & "%'"
        End If

        ''10/20拮取自GetDistinct 
        If parWorkDep <> "" = True Then
            strSelect += " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & parWorkDep & "'"
        End If

        If parOulCode <> "" Then
            strSelect += " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  '" & parOulCode & "%' " & vbCrLf
        End If

        If parAcmWordNum <> Nothing Then
            strSelect += " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & parAcmWordNum & "' " & vbCrLf
        End If

        If parAcmBgtKind <> Nothing Then
            strSelect += " And IsNull(M.acmBgtKind,'')='" & "1" & "' "
        End If

        Return strSelect
    End Function

    '   1. 取出組合所選之 SQL script
    Private Function GetReserveSqlV2(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As String
        ' Gives in a single string the result shape of GetReserveSql, but over the plain tables
        ' only, with no "More" half. It uses quoted literal filters and the main-keyed M1/M2 joins
        ' described for GetActMoreReserveSql.
        Dim strSelect As String
        strSelect += " Select Distinct DS.*, ED.acmReason From ( " & vbCrLf
        strSelect += " SELECT  " & vbCrLf & _
            "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmyear " & vbCrLf & _
            " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf & _
            " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf & _
            " , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf & _
            " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf & _
            " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf & _
            " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf & _
            " , M.acmWordNum, D.dptName  " & vbCrLf & _
            " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf & _
            " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
            " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf
        strSelect += " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
            " FROM actpayVisa PVD  " & vbCrLf & _
            " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
            "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
            "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
            "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)   " & vbCrLf & _
            "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf & _
            "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
            "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf & _
            " ) AS TotalTruePaid  " & vbCrLf & _
            " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)   " & vbCrLf & _
            " FROM actpayVisa PVD   " & vbCrLf & _
            " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
            "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)   " & vbCrLf & _
            "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)   " & vbCrLf & _
            "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)    " & vbCrLf & _
            "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)    " & vbCrLf & _
            "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
            "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1'   " & vbCrLf & _
            "  ) AS TotalTempPaid   " & vbCrLf & _
            " , (   SELECT IsNull(SUM(IsNull(PVD1.acvMoney,0)+ IsNull(PVD1.acvAdjustmoney,0) ) ,0)   " & vbCrLf & _
            " FROM actpayVisa1 PVD1  " & vbCrLf & _
            "  WHERE PVD1.acmyear = IsNull(PV.acmYear, 0)  " & vbCrLf & _
            "    AND PVD1.acmno = IsNull(PV.acmNo,0)  " & vbCrLf & _
            "    AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0)    " & vbCrLf & _
            "    AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0)   " & vbCrLf & _
            "    AND PVD1.acvNo =  ISNULL(PV.acvNo,0)    " & vbCrLf & _
            "    AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)   " & vbCrLf & _
            "    AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)   " & vbCrLf & _
            "    And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf & _
            "    And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf & _
            "    And PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf & _
            "    ) AS TotalOffSetPaid  "
        strSelect += " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf
        strSelect += " , ( " & vbCrLf & _
            "            ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) -  " & vbCrLf & _
            "               ( SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0)  " & vbCrLf & _
            "                       FROM actpayVisa PVD  WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)  " & vbCrLf & _
            "                                   AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & vbCrLf & _
            "                                   AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & vbCrLf & _
            "                                   AND PVD.acmno2 = ISNULL(M2.acmNo2, 0)   " & vbCrLf & _
            "                                   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
            "                                   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)   " & vbCrLf & _
            "                                   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)   " & vbCrLf & _
            "                )  " & vbCrLf & _
            "     ) as TotalMoneyUnPaid     " & vbCrLf & _
            " , Case When IsNull(PV.acvPrePayFlag,0)='1' Then " & vbCrLf & _
            "           (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
            "                       FROM actpayVisa PVD " & vbCrLf & _
            "                       WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
            "                         AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
            "                         AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
            "                         AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
            "                         AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf & _
            "                         AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf & _
            "                         AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf & _
            "                           And PVD.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf & _
            "                           And PVD.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf & _
            "                           and PVD.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf & _
            "            )   " & vbCrLf & _
            "        -         " & vbCrLf & _
            "            (   SELECT IsNull(SUM(IsNull(PVD1.acvMoney,0)+ IsNull(PVD1.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
            "                         FROM actpayVisa1 PVD1  " & vbCrLf & _
            "                         WHERE PVD1.acmyear = IsNull(PV.acmYear, 0) " & vbCrLf & _
            "                           AND PVD1.acmno = IsNull(PV.acmNo,0) " & vbCrLf & _
            "                           AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0) " & vbCrLf & _
            "                           AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0) " & vbCrLf & _
            "                           AND PVD1.acvNo =  ISNULL(PV.acvNo,0)  " & vbCrLf & _
            "                           AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)  " & vbCrLf & _
            "                           AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)  " & vbCrLf & _
            "                           And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf & _
            "                           And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf & _
            "                           and PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf & _
            "             )    " & vbCrLf & _
            " Else                          " & vbCrLf & _
            "           0 " & vbCrLf & _
            " End As TotalTempPayLeft  " & vbCrLf
        strSelect += ", (    SELECT COUNT(*) FROM actMain MD  " & vbCrLf & _
                " WHERE  MD.acmYear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1  " & vbCrLf & _
                " And MD.acmWordNum=M.acmWordNum  " & vbCrLf & _
                ") AS DoneFlag  " & vbCrLf & _
                ", (Select Count(PVD.acpPayNo) From    " & vbCrLf & _
                " actPayVisa PVD   " & vbCrLf & _
                " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
                " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
                " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
                " And PVD.acpPayYear=PVD.acmYear " & vbCrLf & _
                " ) as PayCount "
        strSelect += " , M.acmBgtYear, M.acmBgtAcmNo " & vbCrLf
        ' M1 is matched by main year and number rather than by visa keys, unlike
        ' GetReserveBaseSql. A main record with several level-1 records therefore yields a row for
        ' each.
        strSelect += " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf & _
                " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo   " & vbCrLf & _
                " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear)  " & vbCrLf & _
                " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo)  AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode "
        strSelect += " Left Join  ( actPayVisa PV INNER JOIN actPay P ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo  AND PV.acmNo1=P.acmNo1 and PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo ) " & _
                " On PV.acmYear =IsNull(IsNull(V2.acmYear, V1.acmYear),V.acmYear) And PV.acmNo=IsNull(IsNull(V2.acmNo ,V1.acmNo),V.acmNo )  " & _
                "And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   " & _
                "And PV.acmNo1= IsNull(IsNull(V2.acmNo1,V1.acmNo1),0) " & _
                "And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   " & _
                "And PV.acmNo2=IsNull(V2.acmNo2,0)  " & _
                "And PV.acvNo2= IsNull(V2.acvNo2,0) "

        strSelect += "      Where 1=1 "

        strSelect += " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "
        strSelect += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        strSelect += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "

        If parPlanCode <> "" Then
            strSelect += " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & parPlanCode & "%'"
        End If

        ''10/20拮取自GetDistinct 
        If parWorkDep <> "" = True Then
            strSelect += " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & parWorkDep & "'"
        End If

        If parOulCode <> "" Then
            strSelect += " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  '" & parOulCode & "%' " & vbCrLf
        End If

        If parAcmWordNum <> Nothing Then
            strSelect += " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & parAcmWordNum & "' " & vbCrLf
        End If

        If parAcmBgtKind <> Nothing Then
            strSelect += " And IsNull(M.acmBgtKind,'')='" & "1" & "' "
        End If
        ' From here on, the text matches the outer wrapper in GetReserveSql: the reason join
        ' chosen by parAcmBgtKind, the unpaid-or-prepaid filter and the word-number order.
        strSelect += " ) DS  "
        If parAcmBgtKind <> Nothing Then
            strSelect += " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            strSelect += " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If
        strSelect += " Where (TotalTempPayLeft >0 Or TotalMoneyUnPaid >0) "
        strSelect += " Order by DS.acmWordNum , DS.acmNo "
        Return strSelect
    End Function


    '   1. 取出組合所選之 SQL script
    Private Function GetReserveSqlV1(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing) As String
        ' Differs from GetReserveSqlV2: one TotalPaid over all payments with no prepay split, no
        ' PV join, no offset columns, an optional outlay-year filter, no DISTINCT, and an outer
        ' filter on TotalMoneyUnPaid alone.
        Dim strSelect As String
        strSelect += " Select DS.*, ED.acmReason From ( " & vbCrLf
        strSelect += " SELECT  " & vbCrLf & _
            "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmyear " & vbCrLf & _
            " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf & _
            " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf & _
            " , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf & _
            " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf & _
            " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf & _
            " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf & _
            " , M.acmWordNum, D.dptName  " & vbCrLf & _
            " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf & _
            " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
            " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf & _
            " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
            " FROM actpayVisa PVD " & vbCrLf & _
            " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
            " AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
            " AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
            " AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
            " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
            " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf & _
            " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
            "  ) AS TotalPaid " & vbCrLf & _
            " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf & _
            " , ( ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) -  " & vbCrLf & _
            "   ( SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0)  " & vbCrLf & _
            " FROM actpayVisa PVD  WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)  " & vbCrLf & _
            " AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & vbCrLf & _
            " AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & vbCrLf & _
            " AND PVD.acmno2 = ISNULL(M2.acmNo2, 0)  " & vbCrLf & _
            " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
            " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
            " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
            " ) ) as TotalMoneyUnPaid  " & vbCrLf & _
            ", (    SELECT COUNT(*) FROM actMain MD  " & vbCrLf & _
            " WHERE  MD.acmYear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1  " & vbCrLf & _
            " And MD.acmWordNum=M.acmWordNum  " & vbCrLf & _
            ") AS DoneFlag  " & vbCrLf & _
            ", (Select Count(PVD.acpPayNo) From    " & vbCrLf & _
            " actPayVisa PVD   " & vbCrLf & _
            " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
            " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
            " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
            " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
            " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
            " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
            " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
            " ) as PayCount "
        strSelect += " , M.acmBgtYear, M.acmBgtAcmNo " & vbCrLf
        strSelect += " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf & _
                " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo   " & vbCrLf & _
                " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear)  " & vbCrLf & _
                " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo)  AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode " & _
                " Where 1=1 "
        '年度可為分岐
        strSelect += " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "
        strSelect += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        strSelect += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "

        If parPlanCode <> "" Then
            strSelect += " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & parPlanCode & "%'"
        End If

        ' parOulYear defaults to Nothing, which is 0 for an Integer, so the outlay-year filter is
        ' added only for a positive year.
        If parOulYear > 0 Then
            strSelect += " And IsNull(IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) ,0)= " & parOulYear
        End If

        ''10/20拮取自GetDistinct 
        If parWorkDep <> "" = True Then
            strSelect += " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & parWorkDep & "'"
        End If

        '載入新方式
        If parAcmBgtKind <> Nothing Then
            strSelect += " And IsNull(M.acmBgtKind,'')='" & "1" & "' "
        End If

        strSelect += " ) DS  "
        If parAcmBgtKind <> Nothing Then
            strSelect += " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            strSelect += " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If
        ' Only the unpaid balance decides which rows stay, because this query computes no
        ' prepayment columns.
        strSelect += " Where TotalMoneyUnPaid >0 "
        strSelect += " Order by DS.acmWordNum , DS.acmNo "
        Return strSelect
    End Function

    '*   +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '*   +    異動副程式 : TBYear_TextChanged
    '*   +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Sub TBYear_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBYear.TextChanged

    End Sub

    ''' <summary>
    ''' Each checked row goes through its own transaction. A failure rolls back that row only, and
    ''' the loop goes on to the next row. Afterwards, the errors are shown together and both grids
    ''' are reloaded.
    ''' </summary>
    Private Sub BtnCarryNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCarryNext.Click
        Dim i As Integer
        Dim dgi As DataGridItem
        Dim strErrMsg As String
        ' Only rows whose checkbox is checked and still enabled are carried.
        ' DataGrid1_ItemDataBound disables the checkbox when Cells(11) is above 0, and
        ' HideCBdgSelect hides it on repeated word numbers.
        For i = 0 To DataGrid1.Items.Count - 1
            dgi = DataGrid1.Items(i)
            '勾選是否要做收回
            If (CType(dgi.FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox).Checked) And (CType(dgi.FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox).Enabled) Then

                Dim intNewNo As Integer
                Dim conn As SqlConnection
                Dim cmd As SqlCommand
                Dim trans As SqlTransaction

                Dim strOulCodeVer As String


                Dim j As Integer

                ' Joins the values of the checked CBLOutlay items with commas: checked values X
                ' and Y give "X,Y", and no checked item gives an empty string.
                For j = 0 To CBLOutlay.Items.Count - 1

                    If CBLOutlay.Items(j).Selected Then
                        If Len(Trim(strOulCodeVer)) > 0 Then strOulCodeVer &= ","
                        strOulCodeVer &= CBLOutlay.Items(j).Value
                    End If
                Next

                ' The connection is opened here because the transaction needs an open connection.
                ' cmd, conn and trans are passed together so that every BudgetDT step below runs
                ' in the same transaction.
                conn = MsDbFun.NewConn()
                conn.Open()
                cmd = conn.CreateCommand
                cmd.CommandType = CommandType.Text
                trans = conn.BeginTransaction
                cmd.Connection = conn
                cmd.Transaction = trans

                Try

                    ' Creates the next-year record from the word number in Cells(4) and the year
                    ' in Cells(3), using the chosen outlay codes and the value of TBNextYear (Val
                    ' gives 0 for empty text). The returned number keys the following steps.
                    intNewNo = DB.DbSum.DAT.BudgetDT.ActNoToNextYearRest(dgi.Cells(4).Text, dgi.Cells(3).Text, -1, True, conn, strOulCodeVer, Val(TBNextYear.Text), "1", cmd, trans)
                    ' The next-year key is the Cells(3) year plus 1 with the number just returned.
                    ' The two steps below use the same key.
                    DB.DbSum.DAT.BudgetDT.UpdateNexYearActData(Val(dgi.Cells(3).Text) + 1, intNewNo, Nothing, conn, trans)
                    ' Moves the "More" visa rows of the source record, keyed by the Cells(3) year
                    ' and the Cells(12) number, under the new next-year key.
                    DB.DbSum.DAT.BudgetDT.ActVisaMoreToNexYear((Val(dgi.Cells(3).Text)), (Val(dgi.Cells(12).Text)), (Val(dgi.Cells(3).Text) + 1), intNewNo, Nothing, conn, trans)
                    DB.DbSum.DAT.BudgetDT.UpdateCarrayOverBgtData(Val(dgi.Cells(3).Text) + 1, intNewNo, "0", cmd, conn, trans)

                    ' Cells(3), Cells(4), Cells(12) and Cells(13) are the year, word number,
                    ' number and sub number. UpdateCarryOverReason opens its own connection
                    ' outside trans, so a later Rollback does not undo its write.
                    UpdateCarryOverReason(dgi.Cells(4).Text, dgi.Cells(3).Text, Val(dgi.Cells(12).Text), Val(dgi.Cells(13).Text), Trim(CType(dgi.FindControl("TBReason"), System.Web.UI.WebControls.TextBox).Text))

                    ' The commit is reached only when every step above returned without an
                    ' exception.
                    trans.Commit()
                Catch ex As Exception
                    ' Messages are separated by line breaks, so every failed row is reported in
                    ' one message.
                    If strErrMsg <> "" Then strErrMsg &= vbCrLf
                    strErrMsg &= ex.Message
                    trans.Rollback()
                Finally
                    ' Runs for success and failure alike, releasing the command, transaction and
                    ' connection before the next row opens new ones.
                    cmd.Dispose()
                    trans.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try
            End If
        Next

        ' Shown only when at least one row failed; rows that committed stay carried.
        If strErrMsg <> "" Then
            WebMsgFun.Show(strErrMsg)
        End If

        ' Both grids are rebuilt so that carried rows disappear from DataGrid1 totals, via
        ' DoneFlag, and show up in DataGrid2.
        LoadDataSet()

        '載入下一年度原始預算分類帳碼結轉資料
        LoadDataSetNextYear()
    End Sub


    ''' <summary>
    ''' Deletes the actExtraDtl rows for a year, number and word number. The WHERE clause has no
    ''' acmNo1 term, so rows for every sub number of that record are removed. Errors are rethrown
    ''' after the connection is closed.
    ''' </summary>
    Private Sub DeleteCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0)
        Dim strSQLStatement As String
        Dim intRowAffected As Integer
        Dim cmd As New SqlCommand
        Dim conn As SqlConnection = MsDbFun.NewConn()
        conn.Open()

        strSQLStatement = " Delete  From actExtraDtl Where acmYear =@parAcmYear " & _
                            " And acmNo=@parAcmNo  " & _
                            " And acmWordNum=@parAcmWordNum  " & _
                            " "

        With cmd
            .CommandText = strSQLStatement  '設定指令字串
            .Connection = conn              '設定連接字串
            .CommandType = CommandType.Text ' 設定指令型態
            '設定引數集合
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
            End With
            Try
                intRowAffected = .ExecuteNonQuery() ' 執行更新
            Catch ex As Exception
                Throw ex
            Finally
                MsDbFun.CloseConn(conn)          ' 關閉資料庫連線
                cmd.Dispose()                    ' 釋放資料庫連結資源
            End Try
        End With

    End Sub

    ''' <summary>
    ''' Sends the delete and the insert as one batch on one command, so the reason row for that
    ''' year, number, sub number and word number is replaced. Saving "A" and then "B" leaves only
    ''' "B", and an empty reason is still stored as a row.
    ''' </summary>
    Private Sub UpdateCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parReason As String)
        Dim strSQLStatement As String
        Dim intRowAffected As Integer
        Dim cmd As New SqlCommand
        Dim conn As SqlConnection = MsDbFun.NewConn()
        conn.Open()

        strSQLStatement = " Delete  From actExtraDtl Where acmYear =@parAcmYear " & _
                            " And acmNo=@parAcmNo " & _
                            " And AcmNo1=@parAcmNo1" & _
                            " And acmWordNum=@parAcmWordNum  " & _
                            " "

        ' The insert uses the same parameters as the delete, so the new row has exactly the key
        ' that was just cleared.
        strSQLStatement += " ; Insert Into actExtraDtl (acmYear, acmNo, acmNo1 ,acmWordNum, acmReason ) " & _
                            "Values ( @parAcmYear  , @parAcmNo, @parAcmNo1 , @parAcmWordNum   , @parReason  ) "
        With cmd
            .CommandText = strSQLStatement  '設定指令字串
            .Connection = conn              '設定連接字串
            .CommandType = CommandType.Text ' 設定指令型態
            '設定引數集合
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                .Add(New SqlParameter("@parReason", parReason))
            End With
            Try
                intRowAffected = .ExecuteNonQuery() ' 執行更新
            Catch ex As Exception
                Throw ex
            Finally
                MsDbFun.CloseConn(conn)          ' 關閉資料庫連線
                cmd.Dispose()                    ' 釋放資料庫連結資源
            End Try
        End With

    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Header, footer and pager rows have no data cells or checkbox, so the type test skips them.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then
            '西元轉民國
            e.Item.Cells(2).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(Server.HtmlEncode(e.Item.Cells(2).Text))
            ' The FindControl check keeps rows built without the checkbox column from failing.
            If Not CType(e.Item.FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox) Is Nothing Then
                ' The cell text is compared with 0 as a number under loose typing. "0" leaves the
                ' row selectable, and any positive value disables it, which BtnCarryNext_Click
                ' then skips.
                If e.Item.Cells(11).Text > 0 Then
                    CType(e.Item.FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox).Enabled = False
                Else
                    CType(e.Item.FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox).Enabled = True

                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Shows the checkbox and reason box only on the first row of each run of equal word numbers.
    ''' Word numbers A, A, B leave rows 0 and 2 visible and hide row 1. This works only when the
    ''' rows arrive ordered by word number.
    ''' </summary>
    Private Sub HideCBdgSelect()
        Dim i As Integer
        Dim strAcmWordNum As String = ""


        With DataGrid1
            For i = 0 To .Items.Count - 1
                ' The first row compares its word number with "", so a row is hidden only after a
                ' previous row with the same text.
                If strAcmWordNum = .Items(i).Cells(4).Text Then

                    CType(.Items(i).FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox).Visible = False
                    CType(.Items(i).FindControl("TBReason"), System.Web.UI.WebControls.TextBox).Visible = False
                Else
                    CType(.Items(i).FindControl("CBdgSelect"), System.Web.UI.WebControls.CheckBox).Visible = True
                    CType(.Items(i).FindControl("TBReason"), System.Web.UI.WebControls.TextBox).Visible = True
                    strAcmWordNum = .Items(i).Cells(4).Text
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Deletes the checked and enabled next-year rows through DelActNoData, removes their stored
    ''' reasons, then reloads both grids.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        Dim i As Integer
        Dim dgi As DataGridItem
        Dim strErrMsg As String
        For i = 0 To DataGrid2.Items.Count - 1
            dgi = DataGrid2.Items(i)
            '勾選是否要做收回
            If (CType(dgi.FindControl("CBdgSelect2"), System.Web.UI.WebControls.CheckBox).Checked) And (CType(dgi.FindControl("CBdgSelect2"), System.Web.UI.WebControls.CheckBox).Enabled) Then
                Dim intResult As Integer
                ' DelActNoData takes the word number from Cells(4) and the year from Cells(3). A
                ' negative result is appended to strErrMsg, shown once the loop ends, and the row,
                ' still there, keeps its reason.
                intResult = DB.DbSum.DAT.BudgetDT.DelActNoData(dgi.Cells(4).Text, dgi.Cells(3).Text, -1, True, Nothing)
                If intResult < 0 Then
                    strErrMsg &= "動支編號：" & dgi.Cells(4).Text & "刪除失敗。(原因：" & intResult & ")" & vbCrLf
                Else
                    ' The year in DataGrid2 is the next year, and UpdateCarryOverReason stored the
                    ' reason under the source year, so 1 is subtracted. Cells(19) gives the
                    ' number. No sub number is passed, but DeleteCarryOverReason does not filter
                    ' on it.
                    DeleteCarryOverReason(dgi.Cells(4).Text, (Val(dgi.Cells(3).Text) - 1), Val(dgi.Cells(19).Text))
                End If
            End If
        Next

        If strErrMsg <> "" Then
            WebMsgFun.Show(strErrMsg)
        End If
        LoadDataSet()

        '載入下一年度原始預算分類帳碼結轉資料
        LoadDataSetNextYear()
    End Sub

    Private Sub DataGrid2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid2.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Only the date cell is converted here. Checkbox enabling for DataGrid2 is decided later by
    ''' HideCBdgSelect2, which sees the whole group at once.
    ''' </summary>
    Private Sub DataGrid2_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then
            e.Item.Cells(2).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(Server.HtmlEncode(e.Item.Cells(2).Text))
        End If
    End Sub

    ''' <summary>
    ''' For each run of equal word numbers, shows the checkbox on the first row only. It disables
    ''' that checkbox when any row of the run has a Cells(15) value above 0. Rows A(0), A(3), B(0)
    ''' leave row 0 visible but disabled, row 1 hidden, and row 2 visible and enabled.
    ''' </summary>
    Private Sub HideCBdgSelect2()
        Dim i As Integer
        Dim strAcmWordNum As String = ""
        Dim blnOrignalDataCount As Boolean = False
        ' Stays -1 until the first row opens a run. Row 0 always takes the Else branch, so the
        ' index is set before any same-run row reads it.
        Dim intFirstRow As Integer = -1
        With DataGrid2
            For i = 0 To .Items.Count - 1

                If strAcmWordNum = .Items(i).Cells(4).Text Then
                    CType(.Items(i).FindControl("CBdgSelect2"), System.Web.UI.WebControls.CheckBox).Visible = False
                    ' intFirstRow still points at the first row of the current run, so the
                    ' disable is applied there, not to this row.
                    If .Items(i).Cells(15).Text > 0 Then blnOrignalDataCount = True
                    If blnOrignalDataCount = True Then
                        CType(.Items(intFirstRow).FindControl("CBdgSelect2"), System.Web.UI.WebControls.CheckBox).Enabled = False
                        blnOrignalDataCount = False
                    End If
                Else
                    CType(.Items(i).FindControl("CBdgSelect2"), System.Web.UI.WebControls.CheckBox).Visible = True
                    intFirstRow = i
                    strAcmWordNum = .Items(i).Cells(4).Text
                    ' The first row of a run can disable its own checkbox here; later rows in the
                    ' run reach the same first-row checkbox through intFirstRow.
                    If .Items(i).Cells(15).Text > 0 Then blnOrignalDataCount = True
                    If blnOrignalDataCount = True Then
                        CType(.Items(intFirstRow).FindControl("CBdgSelect2"), System.Web.UI.WebControls.CheckBox).Enabled = False
                        blnOrignalDataCount = False
                    End If
                End If

            Next
        End With
    End Sub

    ''' <summary>
    ''' PreRender runs after every click handler has rebound the grids, so both hide passes see the
    ''' final rows of this request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        HideCBdgSelect()

        Call HideCBdgSelect2()
    End Sub


    ''' <summary>
    ''' Rebuilds both grids from the current filters and reloads the outlay checkbox list for the
    ''' following year. This is the only place that list is filled, so pressing List comes before
    ''' carrying.
    ''' </summary>
    Private Sub BtnList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnList.Click

        '載入原始預算分類帳碼結轉資料
        LoadDataSet()

        '載入下一年度原始預算分類帳碼結轉資料
        LoadDataSetNextYear()

        ' Val gives 0 for non-numeric text, so a bad year loads the list for year 1 instead of
        ' throwing.
        LoadDDLData(Val(TBYear.Text) + 1)
    End Sub

End Class
