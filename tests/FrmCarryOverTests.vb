Imports System.Text.RegularExpressions

' FrmCarryOver: its rows of db/seed.sql (section "carry-over commitments", word numbers 114CO0nn)
' are found through the word-number filter, so each test meets only its own rows.
Public Class FrmCarryOverTests

    ' A grid row: its cell texts, the checkbox's name (Nothing when not shown) and state, the reason box's name.
    Private Class GridRow
        Public Cells As List(Of String)
        Public Box As String
        Public BoxEnabled As Boolean
        Public ReasonBox As String
        Public ReadOnly Property WordNum As String
            Get
                Return Cells(4)
            End Get
        End Property
    End Class

    Private Shared Function Grid(B As Browser, id As String) As List(Of GridRow)
        Dim Table As String = Regex.Match(B.Html, "<table\b[^>]*\sid=""" & id & """[^>]*>(.*?)</table>", RegexOptions.Singleline).Groups(1).Value
        Dim Result As New List(Of GridRow)
        For Each Tr As Match In Regex.Matches(Table, "<tr\b[^>]*>(.*?)</tr>", RegexOptions.Singleline)
            Dim Cells = Regex.Matches(Tr.Groups(1).Value, "<td\b[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).Select(Function(c) Net.WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]+>", "")).Trim()).ToList()
            If Cells.Count < 5 OrElse Not Cells(4).StartsWith("114CO") Then Continue For
            Dim R As New GridRow With {.Cells = Cells}
            Dim Box As Match = Regex.Match(Tr.Value, "<input[^>]*type=""checkbox""[^>]*>")
            If Box.Success Then
                R.Box = Regex.Match(Box.Value, "name=""([^""]*)""").Groups(1).Value
                R.BoxEnabled = Not Box.Value.Contains("disabled")
            End If
            Dim Reason As Match = Regex.Match(Tr.Value, "<input[^>]*name=""([^""]*TBReason)""[^>]*>")
            If Reason.Success Then R.ReasonBox = Reason.Groups(1).Value
            Result.Add(R)
        Next
        Return Result
    End Function

    ' The page listing year 114 for a word number (or the acmTopWordNum of a group).
    Private Shared Function Listed(wordNum As String) As Browser
        Dim B As Browser = Browser.SignedIn()
        B.Open("FrmCarryOver.aspx")
        B.Fields("TBYear") = "114"
        B.Fields("TBacmWordNum") = wordNum
        B.Click("BtnList")
        Return B
    End Function

    Private Shared Function Words(rows As List(Of GridRow)) As String
        Return String.Join(",", rows.Select(Function(r) r.WordNum.Substring(5)))
    End Function

    ' The year's open commitments with each filter; totals leave out rows already carried.
    <Fact>
    Public Sub ListsOpenCommitmentsWithFilters()
        Dim B As Browser = Listed("CO-LIST")
        Dim G1 = Grid(B, "DataGrid1")
        Assert.Equal("021,022,023,024,024,025", Words(G1))
        Assert.Equal({"40,000", "15,000"}, {G1(2).Cells(10), G1(2).Cells(9)})  ' temporarily paid: open, not offset
        Assert.Null(G1(4).Box)                                                    ' second row of 114CO024
        Assert.False(G1(5).BoxEnabled)                                            ' 114CO025 already carried
        Assert.True(G1(0).BoxEnabled)
        Assert.Equal({"350,000", "300,000"}, {B.Text("LBVisaTotal"), B.Text("LBVisaLeftTotal")})
        Dim G2 = Grid(B, "DataGrid2")
        Assert.Equal("025", Words(G2))
        Assert.Equal({"活動跨年度舉辦", "115"}, {G2(0).Cells(1), G2(0).Cells(3)})
        Assert.Equal("70,000", B.Text("LBCarryTotal"))
        Assert.Contains(">51 教學研究及訓輔成本<", B.Html)                     ' CBLOutlay: level-1 plans of 115
        Assert.Contains(">52 管理及總務費用<", B.Html)

        B.Fields("DDLWorkDep") = "3100"
        B.Click("BtnList")
        Assert.Equal("022,023", Words(Grid(B, "DataGrid1")))
        Assert.Equal({"140,000", "90,000", "0"}, {B.Text("LBVisaTotal"), B.Text("LBVisaLeftTotal"), B.Text("LBCarryTotal")})

        B.Fields("DDLWorkDep") = "" : B.Fields("DDLPlan") = "115:5102"
        B.Click("BtnList")
        Assert.Equal("021,024,024,025", Words(Grid(B, "DataGrid1")))
        Assert.Equal({"210,000", "210,000"}, {B.Text("LBVisaTotal"), B.Text("LBVisaLeftTotal")})

        B.Fields("DDLPlan") = "" : B.Fields("DDLOul") = "114:0202"
        B.Click("BtnList")
        Assert.Equal("023", Words(Grid(B, "DataGrid1")))
        Assert.Equal({"60,000", "40,000"}, {B.Text("LBVisaTotal"), B.Text("LBVisaLeftTotal")})
    End Sub

    ' Two ticked rows are carried with their reasons, with what is still open on each line
    ' (and the "More" line of 114CO031).
    <Fact>
    Public Sub CarriesTickedRowsWithReason()
        Dim B As Browser = Listed("CO-CARRY")
        Assert.Equal({"155,000", "145,000", "0"}, {B.Text("LBVisaTotal"), B.Text("LBVisaLeftTotal"), B.Text("LBCarryTotal")})
        For Each R In Grid(B, "DataGrid1").Where(Function(x) x.Box IsNot Nothing)
            B.Fields(R.Box) = "on"
            B.Fields(R.ReasonBox) = "延後驗收" & R.WordNum
        Next
        B.Click("BtnCarryNext")
        Assert.Empty(B.Alerts)
        Assert.All(Grid(B, "DataGrid1").Where(Function(x) x.Box IsNot Nothing), Sub(r) Assert.False(r.BoxEnabled))
        Assert.Equal({"0", "0", "145,000"}, {B.Text("LBVisaTotal"), B.Text("LBVisaLeftTotal"), B.Text("LBCarryTotal")})
        Dim G2 = Grid(B, "DataGrid2")
        Assert.Equal("031,031,032", Words(G2))
        Assert.Equal("延後驗收114CO032", G2(2).Cells(1))
        Assert.Equal({"40,000", "115"}, {G2(2).Cells(7), G2(2).Cells(3)})
        Assert.Equal({"5,000", "100,000"}, G2.Take(2).Select(Function(r) r.Cells(7)).OrderBy(Function(s) s.Length))
        Assert.All(G2.Take(2), Sub(r) Assert.Equal("延後驗收114CO031", r.Cells(1)))
    End Sub

    ' A carried row without payments is deleted and its source can be carried again.
    <Fact>
    Public Sub DeletesCarriedRowAndCarriesAgain()
        Dim B As Browser = Listed("114CO041")
        Assert.False(Grid(B, "DataGrid1")(0).BoxEnabled)
        B.Fields(Grid(B, "DataGrid2").Single().Box) = "on"
        B.Click("BtnDelete")
        Assert.Empty(Grid(B, "DataGrid2"))
        Assert.Equal("0", B.Text("LBCarryTotal"))
        Dim Source = Grid(B, "DataGrid1").Single()
        Assert.True(Source.BoxEnabled)
        Assert.Equal("30,000", B.Text("LBVisaTotal"))

        B.Fields(Source.Box) = "on"
        B.Fields(Source.ReasonBox) = "再次結轉"
        B.Click("BtnCarryNext")
        Assert.Equal("再次結轉", Grid(B, "DataGrid2").Single().Cells(1))
    End Sub

    ' Rows sharing a word number (a visa line split into level-1 rows, and a second line) show one box
    ' and are carried once, into one record: posting the same form again is refused.
    <Fact>
    Public Sub RowsSharingWordNumberAreCarriedOnce()
        Dim B As Browser = Listed("114CO051")
        Dim G1 = Grid(B, "DataGrid1")
        Assert.Equal(3, G1.Count)
        Assert.Single(G1.Where(Function(r) r.Box IsNot Nothing))
        B.Fields(G1(0).Box) = "on"
        Dim Form As New Dictionary(Of String, String)(B.Fields)
        Dim Page As String = B.Html
        B.Click("BtnCarryNext")
        Assert.Empty(B.Alerts)
        Assert.Equal("25,000", B.Text("LBCarryTotal"))                 ' 15,000 - 5,000 paid, 5,000, 10,000

        ' The same form posted again (a second click on the old page).
        B.Html = Page
        B.Fields.Clear()
        For Each F In Form : B.Fields(F.Key) = F.Value : Next
        B.Click("BtnCarryNext")
        Assert.Single(B.Alerts)
        Dim G2 = Grid(B, "DataGrid2")
        Assert.Equal(3, G2.Count)
        Assert.Single(G2.Select(Function(r) r.Cells(12)).Distinct())
        Assert.Equal("25,000", B.Text("LBCarryTotal"))
    End Sub

    ' A carried row with payments cannot be deleted, even when its disabled box is posted.
    <Fact>
    Public Sub CarriedRowWithPaymentsIsNotDeleted()
        Dim B As Browser = Listed("114CO061")
        Dim Row = Grid(B, "DataGrid2").Single()
        Assert.Equal("1", Row.Cells(15))
        Assert.False(Row.BoxEnabled)
        B.Fields(Row.Box) = "on"
        B.Click("BtnDelete")
        Assert.Equal("061", Words(Grid(B, "DataGrid2")))
        Assert.Equal("40,000", B.Text("LBCarryTotal"))
    End Sub

    ' A carried row whose other line is paid (so its box is enabled) is refused by the delete: the
    ' refusal is shown and the row keeps its reason.
    <Fact>
    Public Sub RefusedDeleteIsShownAndKeepsReason()
        Dim B As Browser = Listed("114CO062")
        Dim Row = Grid(B, "DataGrid2").Single()
        Assert.True(Row.BoxEnabled)
        B.Fields(Row.Box) = "on"
        B.Click("BtnDelete")
        Assert.Contains("114CO062刪除失敗。(原因：-2)", B.Alerts.Single())
        Assert.Equal("分批驗收", Grid(B, "DataGrid2").Single().Cells(1))
    End Sub

    ' With plan 52 ticked: 114CO071 (plan 5102) has nothing to carry and 114CO072 fails on a reason
    ' too long to store; each rolls back alone and 114CO073 is carried.
    <Fact>
    Public Sub FailingRowRollsBackAlone()
        Dim B As Browser = Listed("CO-FAIL")
        Dim Plan52 As Match = Regex.Match(B.Html, "name=""([^""]*CBLOutlay[^""]*)"" value=""([^""]*)""[^>]*>\s*<label[^>]*>52 ")
        Assert.Equal("115:52", Plan52.Groups(2).Value)
        B.Fields(Plan52.Groups(1).Value) = Plan52.Groups(2).Value
        For Each R In Grid(B, "DataGrid1")
            B.Fields(R.Box) = "on"
            B.Fields(R.ReasonBox) = If(R.WordNum = "114CO072", New String("長"c, 300), "預算保留")
        Next
        B.Click("BtnCarryNext")
        Dim Lines As String() = B.Alerts.Single().Split(vbLf)                  ' -3: nothing under plan 52; then the reason's error
        Assert.Contains("(原因：-3)", Lines(0))
        Assert.True(Lines.Length >= 2)
        Assert.Equal("073", Words(Grid(B, "DataGrid2")))
        Dim G1 = Grid(B, "DataGrid1")
        Assert.Equal({True, True, False}, G1.Select(Function(r) r.BoxEnabled))
        Assert.Equal({"60,000", "15,000"}, {B.Text("LBVisaTotal"), B.Text("LBCarryTotal")})
    End Sub
End Class
