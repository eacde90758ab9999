Imports System.Text.RegularExpressions

' FrmBudget (budget lines and their month amounts) and its search dialog FrmSortBudget.
' Menu rows (db/seed.sql): BUDGET0-3 = showtype 0-3 in mod 1, BUDGETM2 = showtype 0 in mod 2 (accounting).
Public Class FrmBudgetTests

    ' The grid row (cells) whose bgtNo is the given number, or Nothing.
    Private Shared Function GridRow(B As Browser, bgtNo As String) As List(Of String)
        Return DataRows(B).FirstOrDefault(Function(r) r(1) = bgtNo)
    End Function

    Private Shared Function DataRows(B As Browser) As List(Of List(Of String))
        Return B.Rows("DataGrid1").Skip(1).Where(Function(r) r.Count > 12).ToList()
    End Function

    ' Names of the grid's selection boxes and of the month boxes, in page order.
    Private Shared Function Names(B As Browser, pattern As String) As List(Of String)
        Return Regex.Matches(B.Html, "name=""(" & pattern & ")""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ' Ticks the selection box of the row with the given bgtNo (a postback, as a click does).
    Private Shared Sub SelectRow(B As Browser, bgtNo As String)
        Dim i As Integer = DataRows(B).FindIndex(Function(r) r(1) = bgtNo)
        Dim Box As String = Names(B, "DataGrid1\$ctl\d+\$CBdgSelect")(i)
        B.Fields(Box) = "on"
        B.PostBack(Box)
    End Sub

    Private Shared Function Months(B As Browser) As List(Of String)
        Return Regex.Matches(B.Html, "value=""([^""]*)""[^>]*name=""DataList1\$ctl\d+\$TBMonthMoney""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Private Shared Function IsDisabled(B As Browser, name As String) As Boolean
        Return Regex.IsMatch(B.Html, "<(input|select)[^>]*name=""" & name & """[^>]*(disabled=""disabled""|aspNetDisabled)")
    End Function

    Private Shared Sub SetMonths(B As Browser, ParamArray amounts() As Integer)
        Dim Boxes = Names(B, "DataList1\$ctl\d+\$TBMonthMoney")
        For i As Integer = 0 To Boxes.Count - 1
            B.Fields(Boxes(i)) = amounts(Math.Min(i, amounts.Length - 1)).ToString()
        Next
    End Sub

    ' Starts a new line on the open page: plan, outlay, kind, amount; with the 12 months when months is given.
    Private Shared Sub StartLine(B As Browser, plan As String, outlay As String, accKind As String, budget As String, Optional months As Integer = -1)
        B.Click("BtnAdd")
        B.Fields("DDLPlan") = plan
        B.PostBack("DDLPlan")
        B.Fields("DDLOutlay") = outlay : B.Fields("DDLAccKind") = accKind : B.Fields("TBBudget") = budget
        B.Fields("DDLBiz") = B.Fields("DDLOulYear") & ":" & If(B.Fields("DDLDep") = "1000", "B1001", "B2101")
        If months >= 0 Then
            B.Click("BtnAddDetail")
            SetMonths(B, months)
        End If
    End Sub

    ' Adds and saves a line with 12 equal months; gives its bgtNo.
    Private Shared Function AddLine(B As Browser, plan As String, outlay As String, monthly As Integer) As String
        StartLine(B, plan, outlay, "1", (monthly * 12).ToString(), monthly)
        Dim No As String = B.Text("LBBgtNo")
        B.Click("BtnSave")
        Assert.Equal({"存檔成功!"}, B.Alerts)
        Return No
    End Function

    ' Each showtype lists its kinds and reports, only the own unit's lines (all units in mod 2),
    ' and the first row selected with its details and months.
    <Fact>
    Public Sub OpensInEachShowType()
        Dim B As Browser = Browser.SignedIn("U001")
        Dim Kinds As New Dictionary(Of String, String()) From {{"BUDGET0", {"0", "1", "4"}}, {"BUDGET1", {"1"}}, {"BUDGET2", {"2"}}, {"BUDGET3", {"3"}}}
        Dim Reports As New Dictionary(Of String, Integer) From {{"BUDGET0", 0}, {"BUDGET1", 0}, {"BUDGET2", 1}, {"BUDGET3", 2}}
        Dim MonthCount As New Dictionary(Of String, Integer) From {{"BUDGET0", 12}, {"BUDGET2", 3}}
        For Each Menu In Kinds.Keys
            B.Open("FrmBudget.aspx?MenuID=" & Menu)
            Dim DDLKind = Regex.Match(B.Html, "<select name=""DDLKind"".*?</select>", RegexOptions.Singleline).Value
            Assert.Equal(Kinds(Menu), Regex.Matches(DDLKind, "value=""(\w*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
            Assert.Equal(Reports(Menu), Regex.Matches(Regex.Match(B.Html, "<select name=""DDLRpt"".*?</select>|$", RegexOptions.Singleline).Value, "<option").Count)
            Dim Rows = DataRows(B)
            Assert.NotEmpty(Rows)
            Assert.All(Rows, Sub(r) Assert.Equal("2100", r(12)))
            Assert.Matches("name=""DataGrid1\$ctl02\$CBdgSelect"" checked=""checked""", B.Html)
            Assert.Equal(Rows(0)(1), B.Text("LBBgtNo"))
            If MonthCount.ContainsKey(Menu) Then Assert.Equal(MonthCount(Menu), Months(B).Count)
        Next
        Assert.Contains("FrmSortBudget.aspx?ShowType=3&mod=1", B.Html)
        B = Browser.SignedIn("A001")
        B.Open("FrmBudget.aspx?MenuID=BUDGETM2")
        Assert.True(DataRows(B).Select(Function(r) r(12)).Distinct().Count() > 1)
    End Sub

    ' Select by check box, page, sort by a header (▲ then ▼).
    <Fact>
    Public Sub SelectsPagesAndSorts()
        Dim B As Browser = Browser.SignedIn("A001")
        B.Open("FrmBudget.aspx?MenuID=BUDGETM2")
        Dim Third As List(Of String) = DataRows(B)(2)
        SelectRow(B, Third(1))
        Assert.Equal(Third(1), B.Text("LBBgtNo"))
        Assert.Contains("value=""" & Third(8) & """ size=""60"" name=""TBMemo""", B.Html)
        Dim Page2 As String = Regex.Match(B.Html, "__doPostBack\(&#39;(DataGrid1\$ctl\d+\$ctl\d+)&#39;,&#39;&#39;\)"">2</a>").Groups(1).Value
        Dim Page1 = DataRows(B).Select(Function(r) r(1)).ToList()
        B.PostBack(Page2)
        Assert.NotEmpty(DataRows(B))
        Assert.DoesNotContain(DataRows(B), Function(r) Page1.Contains(r(1)))
        Dim SortMoney As String = Regex.Match(B.Html, "__doPostBack\(&#39;(DataGrid1\$ctl01\$ctl\d+)&#39;,&#39;&#39;\)"">預算數").Groups(1).Value
        For Each Arrow In {"▲", "▼"}
            B.PostBack(SortMoney)
            Assert.Contains("預算數" & Arrow, B.Html)
            Dim Money = DataRows(B).Select(Function(r) Decimal.Parse(r(6).Replace(",", ""))).ToList()
            Assert.Equal(If(Arrow = "▲", Money.OrderBy(Function(m) m), Money.OrderByDescending(Function(m) m)).ToList(), Money)
        Next
    End Sub

    ' Add a line with the cascading lists and 12 months, saved.
    <Fact>
    Public Sub AddsALine()
        Dim B As Browser = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET0")
        B.Click("BtnAdd")
        Assert.Equal({"2100"}, Regex.Matches(Regex.Match(B.Html, "<select name=""DDLDep"".*?</select>", RegexOptions.Singleline).Value, "value=""(\w*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
        Assert.Contains("value=""115:B2101""", B.Html)
        Assert.Contains("value=""115:5103""", B.Html)
        Dim No As String = AddLine(B, "115:5103", "115:0202", 5000)
        Dim Row = GridRow(B, No)
        Assert.Equal({"推廣教育", "差旅費", "60,000", "5103", "115", "0202", "2100"}, {Row(4), Row(5), Row(6), Row(9), Row(10), Row(11), Row(12)})
        Assert.Equal(No, B.Text("LBBgtNo"))
        Assert.Equal(Enumerable.Repeat("5,000", 12), Months(B))
    End Sub

    ' Adding in the signed-in year: a line added while signed in for 114 is saved in 114, and the 115
    ' lines stay as they were.
    <Fact>
    Public Sub AddsInTheSignedInYear()
        Dim B As Browser = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET0")
        Dim Lines115 = DataRows(B).Where(Function(r) r(2) = "115").ToList(), Months115 = Months(B)
        B = Browser.SignedIn("U001", 114)
        B.Open("FrmBudget.aspx?MenuID=BUDGET1")
        Dim No As String = AddLine(B, "114:5103", "114:0202", 1000)
        Assert.Equal("114", GridRow(B, No)(2))
        B = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET0")
        Assert.Equal(Lines115, DataRows(B).Where(Function(r) r(2) = "115").ToList())
        Assert.Equal(Months115, Months(B))
    End Sub

    ' Edit a line's amount, months and memo and save it; the line keeps its other choices.
    <Fact>
    Public Sub EditsALine()
        Dim B As Browser = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET0")
        Dim No As String = AddLine(B, "115:5103", "115:0202", 5000)
        B.Click("BtnEdit")
        B.Fields("TBBudget") = "120000" : B.Fields("TBMemo") = "edited"
        SetMonths(B, 10000)
        B.Click("BtnSave")
        Assert.Equal({"存檔成功!"}, B.Alerts)
        Dim Row = GridRow(B, No)
        Assert.Equal({"120,000", "edited", "5103", "115", "0202"}, {Row(6), Row(8), Row(9), Row(10), Row(11)})
        Assert.Equal({"1", "115:B2101"}, {B.Fields("DDLAccKind"), B.Fields("DDLBiz")})
        Assert.Equal(Enumerable.Repeat("10,000", 12), Months(B))
    End Sub

    ' Delete the selected line.
    <Fact>
    Public Sub DeletesALine()
        Dim B As Browser = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET0")
        Dim No As String = AddLine(B, "115:5103", "115:0202", 5000)
        B.Click("BtnDelete")
        Assert.Null(GridRow(B, No))
    End Sub

    ' Allocation mode (funtype 0, showtype 3): a unit line without months gets its months;
    ' the line keeps its plan and outlay, and the first three months may not fall below the provisional amounts.
    <Fact>
    Public Sub AllocatesMonthsToAUnitLine()
        Dim B As Browser = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET3")
        SelectRow(B, "801")
        Assert.False(IsDisabled(B, "BtnAdd"))
        B.Click("BtnAdd")
        Assert.True(IsDisabled(B, "DDLPlan"))
        B.Click("BtnAddDetail")
        SetMonths(B, 200000, 0, 100000)
        B.Click("BtnSave")
        Assert.Equal({"2 月份的分配數比暫列數少，請重新分配。"}, B.Alerts)
        SetMonths(B, 100000)
        B.Click("BtnSave")
        Assert.Equal({"存檔成功!"}, B.Alerts)
        Dim Row = GridRow(B, "801")
        Assert.Equal({"5101", "115", "0202", "2100", "1,200,000"}, {Row(9), Row(10), Row(11), Row(12), Row(6)})
        Assert.True(IsDisabled(B, "BtnAdd"))
        Assert.Equal(Enumerable.Repeat("100,000", 12), Months(B))
    End Sub

    ' Approve and unapprove with CBAccount in mod 2; the box is locked in mod 1.
    <Fact>
    Public Sub ApprovesAndUnapprovesInAccountingMode()
        Dim B As Browser = Browser.SignedIn("A001")
        B.Open("FrmBudget.aspx?MenuID=BUDGETM2")
        SelectRow(B, "12")
        Assert.Equal("on", B.Fields("CBAccount"))
        B.Fields.Remove("CBAccount") : B.PostBack("CBAccount")
        B.Open("FrmBudget.aspx?MenuID=BUDGETM2")
        SelectRow(B, "12")
        Assert.False(B.Fields.ContainsKey("CBAccount"))
        B.Fields("CBAccount") = "on" : B.PostBack("CBAccount")
        B.Open("FrmBudget.aspx?MenuID=BUDGETM2")
        SelectRow(B, "12")
        Assert.Equal("on", B.Fields("CBAccount"))
        B.Open("FrmBudget.aspx?MenuID=BUDGET0")
        Assert.True(IsDisabled(B, "CBAccount"))
    End Sub

    ' The dialog's lists cascade and carry the plans of earlier code years, of the chosen unit only.
    <Fact>
    Public Sub DialogCascadesAndCarriesPlans()
        Dim D As Browser = Browser.SignedIn("A001")
        D.Open("FrmSortBudget.aspx?ShowType=0&mod=2")
        Assert.StartsWith("<option selected=""selected"" value="""">不區分", Regex.Match(D.Html, "<option[^>]*>[^<]*", RegexOptions.Singleline).Value)
        Assert.Contains("value=""114:5101"">5101 (114年度)教學研究", D.Html)
        D.Fields("DDLDep") = "2200" : D.PostBack("DDLDep")
        Dim Plans As String = Regex.Match(D.Html, "<select name=""DDLPlan"".*?</select>", RegexOptions.Singleline).Value
        Assert.Contains("value=""115:5201""", Plans)
        Assert.DoesNotContain("value=""115:5101""", Plans)
        Assert.DoesNotContain("value=""114:5101""", Plans)
        D.Fields("DDLPlan") = "114:5201" : D.PostBack("DDLPlan")
        Dim Outlays As String = Regex.Match(D.Html, "<select name=""DDLOutlay"".*?</select>", RegexOptions.Singleline).Value
        Assert.Contains("value=""114:0201""", Outlays)
        Assert.DoesNotContain("115:", Outlays)
        D.Open("FrmSortBudget.aspx?ShowType=2&mod=1")
        Assert.Contains("<tr style=""display:none""><td>用途別", D.Html)
    End Sub

    ' The dialog's choices (as Button1 hands them over) in TBFindSql list only the matching lines,
    ' and outside mod 2 only those of the own unit.
    <Fact>
    Public Sub SearchesThroughTheDialog()
        Dim B As Browser = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET0")
        B.Fields("TBFindSql") = "dep=2100&plan=115%3A5102&oul=&name=%E8%A8%93"
        B.Click("BtnSearch")
        Dim Rows = DataRows(B)
        Assert.Contains(Rows, Function(r) r(1) = "6")
        Assert.All(Rows, Sub(r) Assert.Equal("5102", r(9)))
        Assert.Equal(Rows(0)(1), B.Text("LBBgtNo"))
        B.Fields("TBFindSql") = "dep=2200&plan=&oul=&name="
        B.Click("BtnSearch")
        Assert.Empty(DataRows(B))
    End Sub

    ' Print and show-budget write their window.open script with the report's URL.
    <Fact>
    Public Sub PrintAndShowBudgetOpenTheReports()
        Dim B As Browser = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET3")
        SelectRow(B, "18")
        B.Fields("DDLRpt") = "3" : B.Fields("DDLPassKind") = "1"
        B.Click("BtnPrint")
        Assert.Contains("window.open('../Reports/OpenReport.aspx?_src=Tab_03_P.aspx&bkind=3&bPass=1&byear=115&bDep=2100&strPrintKindFlag=1','Print'", B.Html)
        B.Click("BtnShowBgt")
        Assert.Contains("window.open('../UI.ActSum.WEB/ShowBudget1.aspx?PlanCode=5101&OulYear=115&OutlayCode=0201&DepCode=2100&TeamCode=', ''", B.Html)
    End Sub

    ' Save rules: 01 transfers refused as inflow and limited to 20 % of the budget (kind 4); the amount must be
    ' a number; 03 needs 資本門; the months must equal the budget (showtype 2: not exceed it).
    <Fact>
    Public Sub SaveRulesRefuseWrongInput()
        Dim B As Browser = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET0")
        StartLine(B, "115:5101", "115:0101", "1", "100")
        B.Fields("DDLKind") = "4"
        Dim Expect As New Dictionary(Of String, String) From {
            {"100", "人事費不可流入。"}, {"-500000", "流出金額不得大於20%"""}, {"-400000", "分配數為 0 ，與預算數不符。"}}
        For Each Amount In Expect.Keys
            B.Fields("TBBudget") = Amount
            SetMonths(B, 0)
            If Amount = "-400000" Then B.Click("BtnAddDetail") : SetMonths(B, 0)
            B.Click("BtnSave")
            Assert.Equal({Expect(Amount)}, B.Alerts)
        Next
        ' Without a plan there is no budget that a personnel outflow could stay within.
        B.Fields("DDLPlan") = "" : B.PostBack("DDLPlan")
        B.Fields("DDLOutlay") = "115:0101" : B.Fields("TBBudget") = "-100"
        B.Click("BtnSave")
        Assert.Equal({"流出金額不得大於20%"""}, B.Alerts)
        B.Fields("DDLKind") = "0" : B.Fields("TBBudget") = "abc"
        B.Click("BtnSave")
        Assert.Equal({"預算數需為數字"}, B.Alerts)
        B.Fields("TBBudget") = "0" : B.Fields("DDLOutlay") = "115:0301"
        B.Click("BtnSave")
        Assert.Equal({"用途別選03設備及投資，則門別要選資本門。"}, B.Alerts)

        B.Open("FrmBudget.aspx?MenuID=BUDGET2")
        StartLine(B, "115:5101", "115:0201", "1", "1000", 400)
        Assert.Equal(3, Months(B).Count)
        B.Click("BtnSave")
        Assert.Equal({"暫列分配數合計 1,200 ，不得大於預算數。"}, B.Alerts)
    End Sub

    ' Approved lines can be neither edited nor deleted outside mod 2.
    <Fact>
    Public Sub ApprovedLinesAreLockedOutsideAccounting()
        Dim B As Browser = Browser.SignedIn("U001")
        B.Open("FrmBudget.aspx?MenuID=BUDGET0")
        SelectRow(B, "2")
        B.Click("BtnEdit")
        Assert.Equal({"此筆資料已由會計室審核，固無法修改"}, B.Alerts)
        B.Click("BtnDelete")
        Assert.Equal({"此筆資料已由會計室審核，固無法刪除"}, B.Alerts)
        Assert.NotNull(GridRow(B, "2"))
    End Sub
End Class
