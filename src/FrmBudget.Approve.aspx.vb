' Handles approval and navigation on the budget page: ticking CBAccount writes the pass flag, pass
' time and current user onto the budget record of the selected grid row inside a transaction,
' while the report button opens a budget report for that row in a new window by writing a script
' into the response. Changing the year reloads the plan, business and expense lists in that order,
' and changing the plan reloads only the expense list. Each row-based handler reads values from
' fixed DataGrid1 cell positions, so reordering the grid columns changes what they read.
Imports MyDBTools.MsDbFunVb
Imports ToolsFun.WebMsgFun
Imports DB.Budget.DAT
Imports InformationSecurityDefenseFramework20.Defense_XSS_Net20
Partial Public Class FrmBudget
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A row must be selected; otherwise a message is shown and the handler leaves before any
    ''' connection is opened.
    ''' </summary>
    Private Sub CBAccount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBAccount.CheckedChanged

        '檢查有無選取資料列 ----------------------
        If (DataGrid1.Items.Count > 0) And (DataGrid1.SelectedIndex >= 0) And (DataGrid1.SelectedIndex < DataGrid1.Items.Count) Then
        Else
            '沒有選取資料列的話  那就跳離此程式
            ToolsFun.WebMsgFun.Show("請點選一筆資料")
            Exit Sub
        End If

        '----------------------------------------------------------
        Dim cnSql As System.Data.SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        cnSql.Open() '開啟連結
        Dim cmdSql As System.Data.SqlClient.SqlCommand = cnSql.CreateCommand '產生command

        cmdSql.CommandType = CommandType.Text

        Dim transaction As SqlClient.SqlTransaction = cnSql.BeginTransaction() 'Transaction start
        cmdSql.Connection = cnSql
        cmdSql.Transaction = transaction

        '新增修改作業--------------------------------------------------------
        Dim StrSql As String = ""

        StrSql = " Update bgtBudget Set  "
        ' The flag is stored as '1' when checked and '0' when unchecked, and the time is written
        ' as text to the minute, e.g. 2024/03/05 14:07.
        StrSql &= "  PassFlag = '" & Trim(IIf(CBAccount.Checked, 1, 0)) _
                        & "' , PassDTime = '" & Format(DateTime.Now, "yyyy/MM/dd HH:mm") & "'  , PassUser=@PassUser "
        ' The record key comes from the second cell of the selected row, HTML-encoded; Nothing
        ' becomes an empty string so the parameter always has a value.
        Dim tmpbgtNo As String = XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, 0) : If tmpbgtNo Is Nothing Then tmpbgtNo = ""

        StrSql &= " Where bgtNo =@tmpbgtNo"
        Try
            cmdSql.CommandText = StrSql
            cmdSql.Parameters.Clear()
            cmdSql.Parameters.AddWithValue("@PassUser", Convert.ToString(Session("login_UserName")))
            cmdSql.Parameters.AddWithValue("@tmpbgtNo", tmpbgtNo)
            cmdSql.ExecuteNonQuery() '更新資料
            transaction.Commit() 'Transaction commit
        Catch ex As Exception
            ' On any error the message is shown and the update is rolled back; the Finally block
            ' closes the connection in both cases.
            Show(ex.Message)
            transaction.Rollback() 'Transaction rollback
        Finally
            cnSql.Close() '關閉連結 
        End Try

    End Sub

    Private Sub DDLPlan_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        '支出
        LoadDDLOulData()
    End Sub

    Private Sub DataList1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataList1.SelectedIndexChanged

    End Sub

    Private Sub BtnShowBgt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnShowBgt.Click
        If (DataGrid1.SelectedIndex >= 0) And (DataGrid1.SelectedIndex < DataGrid1.Items.Count) Then
            ' Cells 9 to 12 supply the plan, year, expense and department codes, and TeamCode is
            ' always sent empty.
            OpenRptInWindows("../UI.ActSum.WEB/ShowBudget1.aspx?PlanCode=" & Trim(XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(9).Text, 0)) & "&OulYear=" & Trim(XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(10).Text, 0)) & "&OutlayCode=" & Trim(XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(11).Text, 0)) & "&DepCode=" & Trim(XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(12).Text, 0)) & "&TeamCode=")
        End If
    End Sub

    Function OpenRptInWindows(ByVal parPath As String, Optional ByVal parFrameName As String = Nothing)
        ' When no frame name is given, Nothing joins as an empty string, so window.open receives
        ' an empty window name.
        Dim HtmlScript = "<script>window.open('" + parPath + "', '" + parFrameName + _
            "','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=center');</script>"
        Response.Write(HtmlScript)
        Return Nothing
    End Function
    Private Sub DDLOulYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLOulYear.SelectedIndexChanged
        LoadDDLPlanData()
        ' The selected year plus 1911 forms the year, followed by today's month and day; e.g. 112
        ' on May 4 gives 2023/05/04.
        Dim strOulDate As String = DDLOulYear.SelectedValue + 1911 & "/" & Format(Date.Today.Date, "MM/dd")
        ' Refills the business list for the chosen year and department before the expense list is
        ' reloaded.
        ToolsFun.WebDDListFun.SetItems(DDLBiz, DB.LSBAct.DAT.BaseCodeDT.GetDepBizDT(Nothing, CInt(DDLOulYear.SelectedValue), Nothing, DDLDep.SelectedValue, strOulDate), "......", Nothing, False, True)
        LoadDDLOulData()
    End Sub
End Class
