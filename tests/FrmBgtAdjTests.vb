Imports System.Text.RegularExpressions

' FrmBgtAdj (budget adjustment sets) and its search dialog FrmSearchBudget.
' Seed: sets 115/1 and 115/2 with two lines each, sets 115/3 to 115/6 without lines; the list shows 5 a page.
Public Class FrmBgtAdjTests

    Private Shared Function Page(Optional menuId As String = "BGTADJ1") As Browser
        Dim B As Browser = Browser.SignedIn("A001")
        B.Open("FrmBgtAdj.aspx?MenuID=" & menuId)
        Return B
    End Function

    ' Field-name prefixes of the DataGrid2 items ("DataGrid2$ctlNN$"), in order.
    Private Shared Function Lines(B As Browser) As List(Of String)
        Return Regex.Matches(B.Html, "name=""(DataGrid2\$ctl\d+\$)TBdgMoney""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ' The numbers of the DataGrid2 lines (each line label's tooltip), in order.
    Private Shared Function LineNumbers(B As Browser) As List(Of String)
        Return Regex.Matches(B.Html, "LBdgAcvNo[^""]*"" title=""(\d+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ' The values of the inputs named id or ending with $id, disabled ones included.
    Private Shared Function Values(B As Browser, id As String) As List(Of String)
        Return Regex.Matches(B.Html, "<input\b[^>]*name=""(?:[^""]*\$)?" & id & """[^>]*>").Cast(Of Match).Select(Function(m) Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value).ToList()
    End Function

    ' The set rows of DataGrid1 (header and pager left out).
    Private Shared Function Sets(B As Browser) As List(Of List(Of String))
        Return B.Rows("DataGrid1").Where(Function(r) r.Count = 6).Skip(1).ToList()
    End Function

    Private Shared Function SetNo(B As Browser) As String
        Return B.Text("LBBudgetNo")
    End Function

    Private Shared Sub FillLine(B As Browser, line As String, plan As String, oul As String, kind As String, money As String, Optional dep As String = "2100")
        B.Fields(line & "DDLdgBgtDepName") = dep : B.Fields(line & "DDLdgPlanName") = "115:" & plan
        B.Fields(line & "DDLdgOulName") = "115:" & oul : B.Fields(line & "DDLdgKind") = kind : B.Fields(line & "TBdgMoney") = money
    End Sub

    ' Adds a set of two lines (5101 0201 -money, 5101 0202 +money), with the date when given, and gives its number.
    Private Shared Function AddSet(B As Browser, memo As String, money As Integer, Optional dateText As String = Nothing) As String
        B.Click("BtnAdd")
        Dim No As String = SetNo(B), L As List(Of String) = Lines(B)
        FillLine(B, L(0), "5101", "0201", "1", (-money).ToString())
        FillLine(B, L(1), "5101", "0202", "1", money.ToString())
        B.Fields("TBBudget") = "0" : B.Fields("TBMemo") = memo
        If dateText IsNot Nothing Then B.Fields("TBDate") = dateText
        B.Click("BtnSave")
        Assert.Empty(B.Alerts)
        Return No
    End Function

    ' Lists only the given set (the search the dialog hands over), so it is the selected one.
    Private Shared Sub Find(B As Browser, whereTxt As String)
        B.Fields("TBFindSql") = whereTxt
        B.Click("BtnSearch")
    End Sub

    ' Permission, unit label, kind-4 sets with the first marked V, its lines and months read-only.
    <Fact>
    Public Sub OpenShowsSetsLinesAndMonths()
        Dim B As Browser = Page("NONE")
        Assert.Equal({"您沒有權限進入此單元。"}, B.Alerts)
        Assert.DoesNotContain("<form", B.Html)
        B.Open("FrmBgtAdj.aspx")
        Assert.Equal({"您沒有權限進入此單元。"}, B.Alerts)
        B.Open("FrmBgtAdj.aspx?MenuID=BGTADJ2")
        Assert.Equal("(單位：千元)", B.Text("LBUnitName"))
        B = Page()
        Assert.Equal("(單位：元)", B.Text("LBUnitName"))
        Assert.Equal({"V", "115", "1", "115/03/10", "0", "教學研究辦公費流用至差旅費"}, Sets(B)(0))
        Assert.Equal({"", "115", "2"}, Sets(B)(1).Take(3))
        Assert.Equal("1", SetNo(B))
        Assert.Equal({"115/03/10"}, Values(B, "TBDate"))
        Assert.Equal({"-60,000", "60,000"}, Values(B, "TBdgMoney"))
        Assert.Contains("<option selected=""selected"" value=""115:0202"">0202 差旅費</option>", B.Html)
        Dim Months As List(Of String) = Values(B, "TBMonthMoney")
        Assert.Equal(24, Months.Count)
        Assert.Equal("-60000", Months(2))
        Assert.Equal("60000", Months(14))
        Assert.Matches("name=""[^""]*TBMonthMoney""[^>]*disabled=""disabled""", B.Html)
        Assert.Matches("name=""[^""]*TBdgMoney""[^>]*disabled=""disabled""", B.Html)
        Assert.False(B.Fields.ContainsKey("TBMemo"))
    End Sub

    ' The pager shows the next sets; selecting one shows its header and lines.
    <Fact>
    Public Sub PagesAndSelects()
        Dim B As Browser = Page()
        Dim Pager As String = Regex.Match(B.Html, "__doPostBack\(&#39;(DataGrid1\$[^&]*)&#39;,&#39;&#39;\)"">2<").Groups(1).Value
        B.PostBack(Pager)
        Assert.Equal("6", Sets(B)(0)(2))
        B.Open("FrmBgtAdj.aspx?MenuID=BGTADJ1")
        Dim Link As String = Regex.Match(B.Html, "__doPostBack\(&#39;(DataGrid1\$[^&]*)&#39;,&#39;&#39;\)"">學生訓輔").Groups(1).Value
        B.PostBack(Link)
        Assert.Equal("2", SetNo(B))
        Assert.Equal({"115/04/15"}, Values(B, "TBDate"))
        Assert.Equal({"-30,000", "30,000"}, Values(B, "TBdgMoney"))
    End Sub

    ' A new set with two lines, a third line added, the department list narrowing its line's plans,
    ' months allocated on the first line; one save writes the set, its lines and the months.
    <Fact>
    Public Sub AddsSetWithLinesAndMonths()
        Dim B As Browser = Page()
        B.Click("BtnAdd")
        Dim No As String = SetNo(B), L As List(Of String) = Lines(B)
        Assert.Equal(2, L.Count)
        Assert.Contains("value=""115:5201""", B.Html)
        B.Fields(L(0) & "DDLdgBgtDepName") = "2100"
        B.PostBack(L(0) & "DDLdgBgtDepName")
        Dim PlanList As String = Regex.Match(B.Html, "name=""" & Regex.Escape(L(0)) & "DDLdgPlanName"".*?</select>", RegexOptions.Singleline).Value
        Assert.Contains("115:5103", PlanList)
        Assert.DoesNotContain("115:5201", PlanList)
        FillLine(B, L(0), "5101", "0201", "1", "-5000")
        B.Fields(L(0) & "DDLdgWorkUnitName") = "115:B2101"
        FillLine(B, L(1), "5101", "0202", "1", "3000")
        B.Click("BtnAddDetail")
        L = Lines(B)
        Assert.Equal(3, L.Count)
        FillLine(B, L(2), "5101", "0202", "1", "2000")
        B.Click(L(0) & "BtnMonthly")
        Assert.Equal(12, Values(B, "TBMonthMoney").Count)
        B.Fields(L(0) & "DataList1$ctl00$TBMonthMoney") = "-2000"
        B.Fields(L(0) & "DataList1$ctl05$TBMonthMoney") = "-3000"
        B.Fields("TBBudget") = "0" : B.Fields("TBMemo") = "new set"
        B.Click("BtnSave")
        Assert.Empty(B.Alerts)
        Find(B, " And S.bgsNo=" & No)
        Assert.Equal(No, SetNo(B))
        Assert.Equal("new set", Sets(B)(0)(5))
        Assert.Equal({"-5,000", "3,000", "2,000"}, Values(B, "TBdgMoney"))
        Dim Months As List(Of String) = Values(B, "TBMonthMoney")
        Assert.Equal(12, Months.Count)
        Assert.Equal({"-2000", "0", "0", "0", "0", "-3000"}, Months.Take(6))
        ' Each line has a number of its own.
        Assert.Equal(3, LineNumbers(B).Distinct().Count())
    End Sub

    ' Adding in thousands (BGTADJ2): line and month amounts are typed in thousands and stored in yuan,
    ' and an edit of the memo alone then saves; the set is confirmed, and one added in BGTADJ1 is not.
    <Fact>
    Public Sub ThousandsAreStoredInYuan()
        Dim B As Browser = Page("BGTADJ2")
        B.Click("BtnAdd")
        Dim No As String = SetNo(B), L As List(Of String) = Lines(B)
        FillLine(B, L(0), "5101", "0201", "1", "-12")
        FillLine(B, L(1), "5101", "0202", "1", "12")
        B.Click(L(0) & "BtnMonthly")
        Assert.Equal({"-12", "12"}, Values(B, "TBdgMoney"))
        B.Fields(L(0) & "DataList1$ctl00$TBMonthMoney") = "-12"
        B.Fields("TBBudget") = "0" : B.Fields("TBMemo") = "thousands"
        B.Click("BtnSave")
        Assert.Empty(B.Alerts)
        Find(B, " And S.bgsNo=" & No)
        B.Click("BtnEdit")
        B.Fields("TBMemo") = "thousands edited"
        B.Click("BtnSave")
        Assert.Empty(B.Alerts)
        B = Page()
        Find(B, " And S.bgsNo=" & No)
        Assert.Equal("thousands edited", Sets(B)(0)(5))
        Assert.Equal({"-12,000", "12,000"}, Values(B, "TBdgMoney"))
        Assert.Equal("-12000", Values(B, "TBMonthMoney")(0))
        ' In BGTADJ1 a set added while that confirmed set is shown starts unconfirmed.
        Const Confirmed As String = " And Exists (Select * From bgtBudget B Where B.bgtYear=115 And B.bgsNo=S.bgsNo And B.PassFlag='1') And S.bgsNo="
        Find(B, Confirmed & No)
        Assert.Equal(No, Assert.Single(Sets(B))(2))
        Dim Added As String = AddSet(B, "unconfirmed", 100)
        Find(B, Confirmed & Added)
        Assert.Empty(Sets(B))
    End Sub

    ' The first new line ticked 刪除 goes at the next postback, and the line after it keeps its amount.
    <Fact>
    Public Sub TickedNewLineGoesAndTheNextKeepsItsData()
        Dim B As Browser = Page()
        B.Click("BtnAdd")
        Dim No As String = SetNo(B), L As List(Of String) = Lines(B)
        B.Fields(L(0) & "CBdgDel") = "on" : B.Fields(L(1) & "TBdgMoney") = "-800"
        B.Click("BtnAddDetail")
        Assert.Equal({"-800", "0"}, Values(B, "TBdgMoney"))
        L = Lines(B)
        FillLine(B, L(0), "5101", "0201", "1", "-800")
        FillLine(B, L(1), "5101", "0202", "1", "800")
        B.Fields("TBBudget") = "0"
        B.Click("BtnSave")
        Assert.Empty(B.Alerts)
        Find(B, " And S.bgsNo=" & No)
        Assert.Equal({"-800", "800"}, Values(B, "TBdgMoney"))
    End Sub

    ' After a new set is saved, the header, the V row and the lines are those of the selected set,
    ' and 刪除 removes exactly that set.
    <Fact>
    Public Sub AfterAddTheSelectedSetIsShownAndDeleted()
        Dim B As Browser = Page()
        Dim Kept As String = AddSet(B, "kept", 300)
        Find(B, " And S.bgsNo=" & Kept)
        Dim Added As String = AddSet(B, "added", 400)
        Assert.Equal({"V", "115", Kept}, Sets(B)(0).Take(3))
        Assert.Equal(Kept, SetNo(B))
        Assert.Equal({"-300", "300"}, Values(B, "TBdgMoney"))
        B.Click("BtnDelete")
        Find(B, " And S.bgsNo=" & Kept)
        Assert.Empty(Sets(B))
        Find(B, " And S.bgsNo=" & Added)
        Assert.Equal(Added, SetNo(B))
        Assert.Equal({"-400", "400"}, Values(B, "TBdgMoney"))
    End Sub

    ' Edit a set's lines, months and memo and save; then add a line and remove one.
    <Fact>
    Public Sub EditsAndSaves()
        Dim B As Browser = Page()
        Dim No As String = AddSet(B, "edit", 1000)
        Find(B, " And S.bgsNo=" & No)
        B.Click("BtnEdit")
        Dim L As List(Of String) = Lines(B)
        B.Fields(L(0) & "TBdgMoney") = "-1,500" : B.Fields(L(1) & "TBdgMoney") = "1,500"
        B.Click(L(1) & "BtnMonthly")
        B.Fields(L(1) & "DataList1$ctl11$TBMonthMoney") = "1500"
        B.Fields("TBMemo") = "edited"
        B.Click("BtnSave")
        Assert.Empty(B.Alerts)
        Find(B, " And S.bgsNo=" & No)
        Assert.Equal("edited", Sets(B)(0)(5))
        Assert.Equal({"-1,500", "1,500"}, Values(B, "TBdgMoney"))
        Assert.Equal("1500", Values(B, "TBMonthMoney").Last())
        ' A line added in 修改 is stored with its months; a line ticked 刪除 goes with its months.
        B.Click("BtnEdit")
        B.Click("BtnAddDetail")
        L = Lines(B)
        FillLine(B, L(2), "5101", "0202", "1", "1500")
        B.Click(L(2) & "BtnMonthly")
        B.Fields(L(2) & "DataList1$ctl11$TBMonthMoney") = "1500"
        B.Fields(L(1) & "CBdgDel") = "on"
        Dim Numbers As List(Of String) = LineNumbers(B)
        B.Click("BtnSave")
        Assert.Empty(B.Alerts)
        For Each T As String In {"bgtBudget", "bgtMonth"}
            Find(B, " And S.bgsNo=" & No & " And Exists (Select * From " & T & " X Where X.bgtYear=115 And X.bgtNo=" & Numbers(2) & ")")
            Assert.Equal(No, Assert.Single(Sets(B))(2))
            Find(B, " And S.bgsNo=" & No & " And Exists (Select * From " & T & " X Where X.bgtYear=115 And X.bgtNo=" & Numbers(1) & ")")
            Assert.Empty(Sets(B))
        Next
        Find(B, " And S.bgsNo=" & No)
        Assert.Equal({"-1,500", "1,500"}, Values(B, "TBdgMoney"))
        Assert.Equal("1500", Values(B, "TBMonthMoney").Last())
    End Sub

    ' An edit stores the date typed, or none when the box is cleared; a set is added without a date.
    <Fact>
    Public Sub SaveTheDateOrNone()
        Dim B As Browser = Page()
        Dim No As String = AddSet(B, "date", 200)
        For Each D As String In {"115/05/20", ""}
            Find(B, " And S.bgsNo=" & No)
            B.Click("BtnEdit")
            B.Fields("TBDate") = D
            B.Click("BtnSave")
            Assert.Empty(B.Alerts)
            Find(B, " And S.bgsNo=" & No)
            Assert.Equal({D}, Values(B, "TBDate"))
        Next
        Find(B, " And S.bgsNo=" & AddSet(B, "no date", 200, ""))
        Assert.Equal({""}, Values(B, "TBDate"))
    End Sub

    ' Delete the selected set with its lines.
    <Fact>
    Public Sub DeletesASet()
        Dim B As Browser = Page()
        Dim No As String = AddSet(B, "delete", 700)
        Find(B, " And S.bgsNo=" & No)
        Assert.Equal(No, SetNo(B))
        B.Click("BtnDelete")
        Assert.Empty(B.Alerts)
        Find(B, " And S.bgsNo=" & No)
        Assert.Empty(Sets(B))
        Find(B, " And Exists (Select * From bgtBudget B Where B.bgtYear=115 And B.bgsNo=" & No & ")")
        Assert.Empty(Sets(B))
    End Sub

    ' Cancel leaves add mode without saving.
    <Fact>
    Public Sub CancelsAdd()
        Dim B As Browser = Page()
        B.Click("BtnAdd")
        Dim No As String = SetNo(B)
        Assert.True(B.Fields.ContainsKey("TBMemo"))
        B.Fields("TBMemo") = "cancel"
        B.Click("BtnCancel")
        Assert.Empty(B.Alerts)
        Assert.False(B.Fields.ContainsKey("TBMemo"))
        Assert.Matches("name=""BtnSave""[^>]*disabled=""disabled""", B.Html)
        Assert.DoesNotMatch("name=""BtnAdd""[^>]*disabled=""disabled""", B.Html)
        Find(B, " And S.bgsNo=" & No)
        Assert.Empty(Sets(B))
    End Sub

    ' The dialog fills its lists, reloads the outlays when the plan changes (the chosen
    ' one stays chosen), and its OK hands the opener a where fragment (the one fnOK builds), which lists
    ' only matching sets.
    <Fact>
    Public Sub SearchesThroughTheDialog()
        Dim B As Browser = Page()
        Assert.Contains("window.open('FrmSearchBudget.aspx'", B.Html)
        Dim D As Browser = Browser.SignedIn("A001")
        D.Open("FrmSearchBudget.aspx")
        Assert.Contains("<option value=""1"">經常門</option>", D.Html)
        Assert.Contains("<option value=""10"">自籌收入</option>", D.Html)
        Assert.Contains("<option value=""115:B2101"">教學業務</option>", D.Html)
        Assert.Contains("<option value=""115:5101"">5101 教學研究</option>", D.Html)
        Assert.Contains("<option value=""2100"">教務處</option>", D.Html)
        Assert.Contains("<option value=""115:0401"">0401 獎助學金</option>", D.Html)
        Assert.Contains("window.opener.fnSearchBudgetOK(s)", D.Html)
        D.Fields("DDLOul") = "115:0401" : D.Fields("DDLPlan") = "115:5102"
        D.PostBack("DDLPlan")
        Assert.Equal("115:5102", D.Fields("DDLPlan"))
        Assert.Equal("115:0401", D.Fields("DDLOul"))
        Assert.Contains("value=""115:0401"">0401 獎助學金</option>", D.Html)
        Find(B, " And Exists (Select * From bgtBudget B Where B.bgtYear=S.bgsYear And B.bgsNo=S.bgsNo And B.bgtOutlayCode='0401')")
        Assert.Equal({"2"}, Sets(B).Select(Function(r) r(2)))
        Assert.Equal("2", SetNo(B))
        Find(B, " And S.bgsBgtSourceCode='10' And S.bgsMemo Like '%流用%'")
        Assert.Equal({"V", "115", "6"}, Assert.Single(Sets(B)).Take(3))
    End Sub

    ' Print posts back and shows the list again; import says 匯入完成.
    <Fact>
    Public Sub PrintAndImport()
        Dim B As Browser = Page()
        Dim Before = Sets(B)
        B.Click("BtnPrint")
        Assert.Empty(B.Alerts)
        Assert.Equal(Before, Sets(B))
        B.Click("BtnImportGBA")
        Assert.Equal({"匯入完成"}, B.Alerts)
    End Sub

    ' Tries to save a new set of two lines (plan, outlay, kind, money each) and gives the messages shown.
    ' A third line, when given, is ticked 刪除.
    Private Shared Function TrySave(line1 As String(), line2 As String(), Optional budget As String = "0", Optional dateText As String = Nothing, Optional months As Boolean = False, Optional deleted As String() = Nothing) As String
        Dim B As Browser = Page()
        B.Click("BtnAdd")
        If deleted IsNot Nothing Then B.Click("BtnAddDetail")
        Dim L As List(Of String) = Lines(B)
        FillLine(B, L(0), line1(0), line1(1), line1(2), line1(3))
        FillLine(B, L(1), line2(0), line2(1), line2(2), line2(3))
        If deleted IsNot Nothing Then FillLine(B, L(2), deleted(0), deleted(1), deleted(2), deleted(3)) : B.Fields(L(2) & "CBdgDel") = "on"
        If months Then B.Click(L(0) & "BtnMonthly")
        B.Fields("TBBudget") = budget
        If dateText IsNot Nothing Then B.Fields("TBDate") = dateText
        B.Click("BtnSave")
        Assert.True(B.Fields.ContainsKey("TBMemo"), "the page stays in add mode")
        Return String.Join("|", B.Alerts)
    End Function

    ' The line rules: 人事費, equipment outflow, capital to current, work plans.
    <Fact>
    Public Sub Rules_RefuseLinesThatMayNotMove()
        Assert.Contains("人事費不得流用。", TrySave({"5101", "0101", "1", "-1000"}, {"5101", "0201", "1", "1000"}))
        Dim Msg As String = TrySave({"5101", "0301", "2", "-1000"}, {"5101", "0201", "1", "1000"})
        Assert.Contains("設備費不得流出。", Msg)
        Assert.Contains("資本門不得流出到經常門。", Msg)
        Assert.Contains("設備費不得流出。", TrySave({"5101", "0402", "1", "1000"}, {"5101", "0302", "2", "-1000"}))
        Assert.DoesNotContain("設備費不得流出。", TrySave({"5101", "0302", "2", "-1000"}, {"5101", "0401", "2", "1000"}, "1"))
        Assert.Equal("資本門不得流出到經常門。" & vbCrLf, TrySave({"5101", "0201", "2", "-1000"}, {"5101", "0202", "1", "1000"}))
        Assert.Equal("不同工作計畫間不得流用。" & vbCrLf, TrySave({"5101", "0201", "1", "-1000"}, {"5102", "0202", "1", "1000"}))
    End Sub

    ' The totals, month and date rules; an empty total is refused as a bad total; a line ticked 刪除 does
    ' not count in the total.
    <Fact>
    Public Sub Rules_RefuseBadTotalsMonthsAndDates()
        Const Total As String = " 明細金額總數需為零，或是明細金額總數與總預算金額不符合。"
        Assert.Equal(Total, TrySave({"5101", "0201", "1", "-1000"}, {"5101", "0202", "1", "2000"}))
        Assert.Equal(Total, TrySave({"5101", "0201", "1", "-1000"}, {"5101", "0202", "1", "500"}))
        Assert.Equal(Total, TrySave({"5101", "0201", "1", "-1000"}, {"5101", "0202", "1", "1000"}, "-5"))
        Assert.Equal(" 序號第 1 號，月分配數總數為 0" & vbCrLf & "與金額不符合。", TrySave({"5101", "0201", "1", "-1000"}, {"5101", "0202", "1", "1000"}, months:=True))
        Assert.Equal("核定日期格式錯誤。", TrySave({"5101", "0201", "1", "-1000"}, {"5101", "0202", "1", "1000"}, dateText:="115/02/30"))
        Assert.Equal("預算總額格式錯誤。", TrySave({"5101", "0201", "1", "-1000"}, {"5101", "0202", "1", "1000"}, ""))
        Assert.Equal(Total, TrySave({"5101", "0201", "1", "-5000"}, {"5101", "0202", "1", "3000"}, deleted:={"5101", "0202", "1", "2000"}))
    End Sub

    ' CheckOverBudgetAfterSave: a net inflow above 20 % of the original budget (plan 5101 has none for
    ' outlay 04) rolls the whole save back.
    <Fact>
    Public Sub Rules_NetFlowAbove20PercentRollsBack()
        Dim B As Browser = Page()
        B.Click("BtnAdd")
        Dim No As String = SetNo(B), L As List(Of String) = Lines(B)
        FillLine(B, L(0), "5101", "0201", "1", "-1000")
        FillLine(B, L(1), "5101", "0401", "1", "1000")
        B.Fields("TBBudget") = "0"
        B.Click("BtnSave")
        Assert.Equal({"計畫代碼：5101用途別：04：淨流入總金額($1,000)已超過原預算的20%($0)" & vbCrLf & vbCrLf}, B.Alerts)
        B = Page()
        Find(B, " And S.bgsNo=" & No)
        Assert.Empty(Sets(B))
        Find(B, " And Exists (Select * From bgtBudget B Where B.bgtYear=115 And B.bgsNo=" & No & ")")
        Assert.Empty(Sets(B))
    End Sub
End Class
