Imports System.Text.RegularExpressions

' frmCarryFun (menu CARRY0 = FunFlag 0 save and carry, CARRY1 = 1 save only, CARRY2 = 2 carry
' read-only). Each test works on its own commitments of year 114 (db/seed.sql, section
' "-- == frmCarryFun ==", unit 2100 of user U001, 114CF020 of unit 0500 of U003), carried into 115.
Public Class FrmCarryFunTests

    ' Signed in as U001 (or user), the page of the menu entry listed for year 114, optionally one word number.
    Private Shared Function List(menu As String, Optional wordNum As String = "", Optional user As String = "U001") As Browser
        Dim B As Browser = Browser.SignedIn(user)
        B.Open("frmCarryFun.aspx?MenuID=" & menu)
        B.Fields("TBYear") = "114"
        B.Fields("TBNextYear") = "115"
        B.Fields("TBacmWordNum") = wordNum
        B.Click("BtnList")
        Return B
    End Function

    ' The <tr> of the grid holding the word number.
    Private Shared Function RowHtml(B As Browser, grid As String, wordNum As String) As String
        Dim Table As String = Regex.Match(B.Html, "<table\b[^>]*\sid=""" & grid & """[^>]*>(.*?)</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(Table, "<tr\b[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).
            Select(Function(m) m.Value).FirstOrDefault(Function(r) r.Contains(">" & wordNum & "<"))
    End Function

    ' The form name of control id in the grid row of the word number.
    Private Shared Function Name(B As Browser, grid As String, wordNum As String, id As String) As String
        Return Regex.Match(RowHtml(B, grid, wordNum), "name=""([^""]*\$" & id & ")""").Groups(1).Value
    End Function

    Private Shared Function IsDisabled(B As Browser, grid As String, wordNum As String, id As String) As Boolean
        Return Regex.IsMatch(RowHtml(B, grid, wordNum), "<input[^>]*name=""[^""]*\$" & id & """[^>]*disabled")
    End Function

    ' What the database (the stand-in's PostgreSQL) holds, where no page shows it.
    Private Shared Function Stored(sql As String) As String
        Using Conn As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Port=5433;Username=postgres;Database=postgres")
            Conn.Open()
            Return New Npgsql.NpgsqlCommand(sql, Conn).ExecuteScalar() & ""
        End Using
    End Function

    ' Saves amounts for the word numbers' rows: (word number, normal amount, reserve amount).
    Private Shared Sub Tick(B As Browser, wordNum As String, normal As String, reserve As String)
        B.Fields(Name(B, "DataGrid1", wordNum, "CBdgSelect")) = "on"
        B.Fields(Name(B, "DataGrid1", wordNum, "TBdgMoney0")) = normal
        B.Fields(Name(B, "DataGrid1", wordNum, "TBdgMoney1")) = reserve
    End Sub

    ' Every mode lists the open commitments; mode 1 hides the next-year grid and only saves,
    ' mode 0 and 2 list the carried rows of the next year, mode 2 keeps amounts read-only.
    <Fact>
    Public Sub ListsInEachMode()
        Dim B As Browser = List("CARRY1")
        Assert.Contains(">114CF011<", RowHtml(B, "DataGrid1", "114CF011"))
        Assert.Contains("114/10/02", RowHtml(B, "DataGrid1", "114CF011"))
        Assert.Contains("value=""保留資料存檔""", B.Html)
        Assert.Empty(B.Rows("DataGrid2"))
        For Each Menu As String In {"CARRY0", "CARRY2"}
            B = List(Menu)
            Assert.Contains("value=""結轉至下年度""", B.Html)
            Assert.NotNull(RowHtml(B, "DataGrid1", "114CF012"))
            Assert.Contains("115", RowHtml(B, "DataGrid2", "114CF014"))
            Assert.Equal(Menu = "CARRY2", IsDisabled(B, "DataGrid1", "114CF012", "TBdgMoney1"))
        Next
    End Sub

    ' Mode 1 saves a normal and a reserve amount as a kind-2 pay, read back in the grid; the
    ' rest of the open amount is the 保留調整數; the pay carries the commitment's unit. Mode 0 then
    ' carries the row into the next year.
    <Fact>
    Public Sub SavesReserveThenCarries()
        Dim B As Browser = List("CARRY1", "114CF011")
        Tick(B, "114CF011", "60000", "30000")
        B.Fields(Name(B, "DataGrid1", "114CF011", "TBReason")) = "工程延宕"
        B.Click("BtnCarryNext")
        Assert.Equal({"更新成功。"}, B.Alerts)
        Assert.Equal("60000", B.Fields(Name(B, "DataGrid1", "114CF011", "TBdgMoney0")))
        Assert.Equal("30000", B.Fields(Name(B, "DataGrid1", "114CF011", "TBdgMoney1")))
        Assert.Equal("工程延宕", B.Fields(Name(B, "DataGrid1", "114CF011", "TBReason")))
        Assert.Contains(">10,000<", RowHtml(B, "DataGrid1", "114CF011"))
        Assert.Contains(">100,000<", RowHtml(B, "DataGrid1", "114CF011"))
        Assert.Equal("2100", Stored("Select acpWorkUnitNo From actPay Where acmYear=114 And acmNo=11 And acpPayKind='2'"))

        B = List("CARRY0", "114CF011")
        B.Fields(Name(B, "DataGrid1", "114CF011", "CBdgSelect")) = "on"
        B.Click("BtnCarryNext")
        Assert.Equal({"更新成功。"}, B.Alerts)
        Assert.NotNull(RowHtml(B, "DataGrid2", "114CF011"))
        Assert.True(IsDisabled(B, "DataGrid1", "114CF011", "CBdgSelect"))
    End Sub

    ' The reserve pay keeps a unit code with a leading zero as it is.
    <Fact>
    Public Sub SavesReserveWithUnitCodeAsGiven()
        Dim B As Browser = List("CARRY1", "114CF020", "U003")
        Tick(B, "114CF020", "0", "5000")
        B.Click("BtnCarryNext")
        Assert.Equal({"更新成功。"}, B.Alerts)
        Assert.Equal("0500", Stored("Select acpWorkUnitNo From actPay Where acmYear=114 And acmNo=20 And acpPayKind='2'"))
    End Sub

    ' A row listed under its top word number is carried, and its carried row deleted.
    <Fact>
    Public Sub CarriesAndDeletesUnderTopWordNumber()
        Dim B As Browser = List("CARRY2", "CF-TOP")
        B.Fields(Name(B, "DataGrid1", "CF-TOP", "CBdgSelect")) = "on"
        B.Click("BtnCarryNext")
        Assert.Equal({"更新成功。"}, B.Alerts)
        Assert.NotNull(RowHtml(B, "DataGrid2", "CF-TOP"))
        B.Fields(Name(B, "DataGrid2", "CF-TOP", "CBdgSelect2")) = "on"
        B.Click("BtnDelete")
        Assert.Null(RowHtml(B, "DataGrid2", "CF-TOP"))
    End Sub

    ' CBDel removes a saved reserve; BtnDelete removes a carried row of the next year.
    <Fact>
    Public Sub ClearsReserveAndDeletesCarriedRow()
        Dim B As Browser = List("CARRY1", "114CF012")
        Tick(B, "114CF012", "0", "20000")
        B.Click("BtnCarryNext")
        Assert.Equal("20000", B.Fields(Name(B, "DataGrid1", "114CF012", "TBdgMoney1")))
        B.Fields(Name(B, "DataGrid1", "114CF012", "CBDel")) = "on"
        B.Click("BtnCarryNext")
        Assert.Equal({"更新成功。"}, B.Alerts)
        Assert.Equal("0", B.Fields(Name(B, "DataGrid1", "114CF012", "TBdgMoney1")))
        Assert.Contains(">50,000<", RowHtml(B, "DataGrid1", "114CF012"))

        B = List("CARRY0", "114CF013")
        Assert.True(IsDisabled(B, "DataGrid1", "114CF013", "CBdgSelect"))
        B.Fields(Name(B, "DataGrid2", "114CF013", "CBdgSelect2")) = "on"
        B.Click("BtnDelete")
        Assert.Null(RowHtml(B, "DataGrid2", "114CF013"))
        Assert.False(IsDisabled(B, "DataGrid1", "114CF013", "CBdgSelect"))
    End Sub

    ' Amounts above what is open, or negative, are refused with the 簽証編號 message while the
    ' other ticked rows save; a carried row is locked for saving and clearing, and a carried row
    ' with payments cannot be deleted, even when its box is posted.
    <Fact>
    Public Sub RefusesBadAmountsAndKeepsLockedRows()
        Dim B As Browser = List("CARRY1")
        Tick(B, "114CF015", "0", "30001")
        Tick(B, "114CF016", "-1", "0")
        Tick(B, "114CF017", "10000", "20000")
        B.Click("BtnCarryNext")
        Assert.Equal({"簽証編號：114CF015 保留金額大於剩餘金額，或是輸入負數，故未存檔成功。" & vbCrLf &
                      "簽証編號：114CF016 保留金額大於剩餘金額，或是輸入負數，故未存檔成功。" & vbCrLf &
                      "其他則資料更新成功。"}, B.Alerts)
        Assert.Equal("0", B.Fields(Name(B, "DataGrid1", "114CF015", "TBdgMoney1")))
        Assert.Equal("0", B.Fields(Name(B, "DataGrid1", "114CF016", "TBdgMoney1")))
        Assert.Equal("20000", B.Fields(Name(B, "DataGrid1", "114CF017", "TBdgMoney1")))

        B = List("CARRY0", "114CF014")
        Assert.True(IsDisabled(B, "DataGrid1", "114CF014", "CBdgSelect"))
        Assert.True(IsDisabled(B, "DataGrid1", "114CF014", "CBDel"))
        Assert.True(IsDisabled(B, "DataGrid2", "114CF014", "CBdgSelect2"))
        Tick(B, "114CF014", "0", "10000")
        B.Click("BtnCarryNext")
        Assert.Equal("0", B.Fields(Name(B, "DataGrid1", "114CF014", "TBdgMoney1")))
        B.Fields(Name(B, "DataGrid2", "114CF014", "CBdgSelect2")) = "on"
        B.Click("BtnDelete")
        Assert.NotNull(RowHtml(B, "DataGrid2", "114CF014"))
    End Sub
End Class
