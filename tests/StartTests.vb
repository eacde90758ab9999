Public Class StartTests
    ' A page opened without a session goes to the sign-in stand-in, which sends the
    ' visitor back after signing in; the menu then lists the pages.
    <Fact>
    Public Sub SignInSendsBackAndListsMenu()
        Dim B As New Browser()
        B.Open("FrmCarryOver.aspx")
        Assert.EndsWith("/Login.aspx", B.Url.AbsolutePath)
        B.Fields("DDLUser") = "A001"
        B.Click("BtnLogin")
        Assert.EndsWith("/FrmCarryOver.aspx", B.Url.AbsolutePath)
        B.Open("Login.aspx")
        Assert.Contains("FrmBgtAdj.aspx?MenuID=", B.Html)
        Assert.Contains("FrmBudget.aspx?MenuID=", B.Html)
        Assert.Contains("frmCarryFun.aspx?MenuID=", B.Html)
    End Sub

    ' A menu entry that is not in the menu table shows the permission message and ends the page;
    ' the response declares utf-8, so the browser reads the message that comes before any markup.
    <Fact>
    Public Sub UnknownMenuShowsOnlyThePermissionMessage()
        Dim B As Browser = Browser.SignedIn()
        B.Open("FrmBudget.aspx?MenuID=NONE")
        Assert.Equal({"您沒有權限進入此單元。"}, B.Alerts)
        Assert.DoesNotContain("<form", B.Html)
        Assert.Equal("utf-8", B.CharSet)
    End Sub
End Class
