' Stand-in for the system's sign-in, which is not part of this code: choose a user and the working
' year and month (no password); it fills the session keys the pages read, sends the visitor back to
' the page that asked for it, and lists the menu entries as links.
Partial Public Class Login
    Inherits System.Web.UI.Page

    Protected WithEvents DDLUser As DropDownList
    Protected WithEvents TBYear As TextBox
    Protected WithEvents TBMonth As TextBox
    Protected WithEvents BtnLogin As Button
    Protected WithEvents RptMenu As Repeater

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ToolsFun.WebDDListFun.SetItems(DDLUser, ToolsFun.MsDbFun.GetDbTable("Select U.usrNo As Code, U.usrNo + ' ' + U.usrName + ' (' + D.dptName + ')' As Name From sysUser U Join codDepartName D On D.dptCode = U.usrUnitNo Order By U.usrNo"))
            TBYear.Text = Date.Today.Year - 1911
            TBMonth.Text = Date.Today.Month
            ShowMenu()
        End If
    End Sub

    Private Sub BtnLogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnLogin.Click
        Dim Params As New List(Of SqlParameter)
        Params.Add(New SqlParameter("@UsrNo", DDLUser.SelectedValue))
        Dim Row As DataRow = ToolsFun.MsDbFun.GetDbTable("Select U.usrNo, U.usrName, U.usrLevel, D.dptCode, D.dptName, D.dptRankNo, D.dptTeamNo From sysUser U Join codDepartName D On D.dptCode = U.usrUnitNo Where U.usrNo = @UsrNo", Params).Rows(0)
        Session("Default_Year") = CStr(Val(TBYear.Text))
        Session("Default_Month") = CStr(Val(TBMonth.Text))
        For Each Prefix As String In New String() {"Default_", "Login_"}
            Session(Prefix & "UnitNo") = Row("dptCode") & ""
            Session(Prefix & "UnitName") = Row("dptName") & ""
            Session(Prefix & "UserNo") = Row("usrNo") & ""
            Session(Prefix & "UserName") = Row("usrName") & ""
        Next
        Session("Default_RankNo") = Row("dptRankNo") & ""
        Session("Default_TeamNo") = Row("dptTeamNo") & ""
        Session("default_Level") = Row("usrLevel") & ""
        If Request.QueryString("ReturnUrl") & "" <> "" Then
            Response.Redirect(Request.QueryString("ReturnUrl"))
        End If
        ShowMenu()
    End Sub

    Private Sub ShowMenu()
        RptMenu.Visible = Session("Default_UserName") & "" <> ""
        RptMenu.DataSource = ToolsFun.MsDbFun.GetDbTable("Select mnuName, mnuUrl + '?MenuID=' + PK_MnuNo As mnuLink From sysMenu Order By PK_MnuNo")
        RptMenu.DataBind()
    End Sub
End Class
