' Edits and deletes budget records for the budget page. UpdateEditData rewrites the bgtBudget row
' picked in DataGrid1 from the form controls. It then hands the same command to UpdateDetail, so
' the monthly bgtMonth rows are replaced in the same transaction and committed together.
' UpdateDeleteData removes the budget row and its monthly rows in one transaction. Both report "Y"
' or "N", and both need a selected grid row, because the record key comes from cells 1 and 2 of
' that row. The grid handlers divide stored amounts by intUnitDol for display, which undoes the
' multiplication done on save.
Imports ToolsFun.StrFun
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Imports DB.Base.BIZ
Imports DB.LSBAct.BIZ
Imports DB.BiMis.BIZ
Imports DB.DbSum.BIZ
Imports ToolsFun
Imports InformationSecurityDefenseFramework20.InformationSecurityDefenseFramework20
Imports InformationSecurityDefenseFramework20.Defense_XSS_Net20
Partial Public Class FrmBudget
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Saves the edited budget header and its monthly split, returning "Y" on commit or "N" after
    ''' showing the error message.
    ''' </summary>
    Private Function UpdateEditData() As String

        Dim sqlCn As SqlConnection = MsDbFun.NewConn()
        sqlCn.Open()
        Dim sqlCm As SqlCommand = sqlCn.CreateCommand()  '建立Command物件
        sqlCm.CommandType = CommandType.Text             '指定查詢指令屬性
        Dim sqlTra As SqlTransaction = sqlCn.BeginTransaction() '建立Transaction物件
        sqlCm.Connection = sqlCn                         '告訴SQLCm物件用sqlCn連線
        ' UpdateDetail reuses this command, so carrying the transaction here makes the monthly
        ' rows part of the same unit of work.
        sqlCm.Transaction = sqlTra                       '交易元件
        Dim strSQL As String = ""                        'SQL字串
        Dim strOutYear As String
        Dim strPlanCode As String
        Dim strOutlayCode As String
        ' Dropdown values are expected as "year:code", so "Y1:C5" gives year "Y1" and code "C5". A
        ' value with no colon or with more than one leaves both blank, and blanks are stored as
        ' NULL.
        If UBound(DDLOutlay.SelectedValue.Split(":")) <> 1 Then
            strOutYear = ""
            strOutlayCode = ""
        Else
            strOutYear = DDLOutlay.SelectedValue.Split(":")(0)
            strOutlayCode = DDLOutlay.SelectedValue.Split(":")(1)  '項目
        End If

        If UBound(DDLPlan.SelectedValue.Split(":")) <> 1 Then
            strPlanCode = ""
        Else
            ' A well-formed plan selection replaces the year taken from the outlay selection, and
            ' a well-formed business selection below replaces it again, so the last valid dropdown
            ' decides bgtOutlayYear.
            strOutYear = XSSHtmlEncode_20(DDLPlan.SelectedValue.Split(":")(0))
            strPlanCode = XSSHtmlEncode_20(DDLPlan.SelectedValue.Split(":")(1))      '計劃編號
        End If

        Dim strBizCode As String
        If UBound(DDLBiz.SelectedValue.Split(":")) <> 1 Then
            strBizCode = ""
        Else
            strOutYear = XSSHtmlEncode_20(DDLBiz.SelectedValue.Split(":")(0))         '業務類別
            strBizCode = XSSHtmlEncode_20(DDLBiz.SelectedValue.Split(":")(1))
        End If

        Dim userSelect As Boolean = False
        ' The pass columns are written only when strShowType is "0" or the account box is ticked;
        ' otherwise the update sets them to NULL.
        If strShowType = "0" Or CBAccount.Checked Then
            userSelect = True
        End If

        ' TOP(1) limits the update to one row even if the bgtNo and bgtYear pair matched several.
        strSQL = "UPDATE TOP(1) [CYSATEC].[dbo].[bgtBudget] " & _
                "Set bgtTeaCode=@bgtTeaCode, " & _
                "bgtMarkUnitNo=@bgtMarkUnitNo, " & _
                "bgtMarkUserNo=@bgtMarkUserNo, " & _
                "bgtDepCode=@bgtDepCode,  " & _
                "bgtWorkUnitNo=@bgtWorkUnitNo, " & _
                "bgtOutlayYear=@bgtOutlayYear, " & _
                "bgtPlanCode=@bgtPlanCode, " & _
                "bgtOutlayCode=@bgtOutlayCode, " & _
                "bgtBgtSourceCode=@bgtBgtSourceCode,bgtAccKind=@bgtAccKind, " & _
                "bgtBizCode=@bgtBizCode, bgtKind=@bgtKind, bgtIndepFlag=@bgtIndepFlag," & _
                "bgtMoney=@bgtMoney, bgtDate=@bgtDate, bgtMemo=@bgtMemo, " & _
                "PassFlag=@PassFlag, PassDTime=@PassDTime, PassUser=@PassUser," & _
                "bgtKindSet=@bgtKindSet,bgtPlanCateCode=@bgtPlanCateCode, bgtBgtSourCnt=@bgtBgtSourCnt " & _
                ",ModifyDTime=@ModifyDTime ,ModifyUser=@ModifyUser where bgtNo =@bgtNo and bgtYear=@bgtYear"

        Try
            sqlCm.CommandText = strSQL
            With sqlCm
                .Parameters.Clear()
                ' Cell 2 of the selected grid row holds the year and cell 1 the budget number;
                ' together they are the key of the row to update.
                .Parameters.AddWithValue("@bgtYear", Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text))
                .Parameters.AddWithValue("@bgtNo", Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
                ' Appending "" turns a missing session entry into "", so both a missing and an
                ' empty team number store NULL.
                .Parameters.AddWithValue("@bgtTeaCode", IIf(Session("Default_TeamNo") & "" = "", DBNull.Value, Session("Default_TeamNo").ToString))
                .Parameters.AddWithValue("@bgtMarkUnitNo", Session("login_UnitNo"))
                .Parameters.AddWithValue("@bgtMarkUserNo", Session("login_UserNo"))
                .Parameters.AddWithValue("@bgtDepCode", IIf(XSSHtmlEncode_20(DDLDep.SelectedValue) <> "", Trim(XSSHtmlEncode_20(DDLDep.SelectedValue)), DBNull.Value))
                .Parameters.AddWithValue("@bgtWorkUnitNo", IIf(XSSHtmlEncode_20(DDLWorkDep.SelectedValue) = "", DBNull.Value, XSSHtmlEncode_20(DDLWorkDep.SelectedValue)))
                .Parameters.AddWithValue("@bgtOutlayYear", IIf(Trim(strOutYear) = "", DBNull.Value, Trim(strOutYear)))
                .Parameters.AddWithValue("@bgtPlanCode", IIf(Trim(strPlanCode) = "", DBNull.Value, Trim(strPlanCode)))
                .Parameters.AddWithValue("@bgtOutlayCode", IIf(Trim(strOutlayCode) = "", DBNull.Value, Trim(strOutlayCode)))
                .Parameters.AddWithValue("@bgtBgtSourceCode", IIf(XSSHtmlEncode_20(DDLBgtSource.SelectedValue) = "", DBNull.Value, XSSHtmlEncode_20(DDLBgtSource.SelectedValue)))
                .Parameters.AddWithValue("@bgtAccKind", IIf(XSSHtmlEncode_20(DDLAccKind.SelectedValue) = "", DBNull.Value, XSSHtmlEncode_20(DDLAccKind.SelectedValue)))
                .Parameters.AddWithValue("@bgtBizCode", IIf(strBizCode = "", DBNull.Value, strBizCode))
                .Parameters.AddWithValue("@bgtKind", IIf(XSSHtmlEncode_20(DDLKind.SelectedValue) = "", DBNull.Value, XSSHtmlEncode_20(DDLKind.SelectedValue)))
                .Parameters.AddWithValue("@bgtIndepFlag", "2")
                ' FormatNumber with GroupDigits False strips separators before scaling. If
                ' intUnitDol were 1000, an entry of "1,234" would be stored as 1234000.
                .Parameters.AddWithValue("@bgtMoney", FormatNumber(TBBudget.Text, 0, , , False) * intUnitDol)
                .Parameters.AddWithValue("@bgtDate", WebDateFun.StrToDate(TBDate.Text))
                .Parameters.AddWithValue("@bgtMemo", Trim(XSSHtmlEncode_20(TBMemo.Text, 1)))
                ' When userSelect holds, PassFlag becomes "1" if the account box is ticked and "0"
                ' otherwise, stamped with the current time and user name.
                .Parameters.AddWithValue("@PassFlag", IIf(userSelect, Trim(IIf(CBAccount.Checked, 1, 0)), DBNull.Value))
                .Parameters.AddWithValue("@PassDTime", IIf(userSelect, Format(Date.Now, "yyyy/MM/dd HH:mm"), DBNull.Value))
                .Parameters.AddWithValue("@PassUser", IIf(userSelect, Session("login_UserName"), DBNull.Value))
                .Parameters.AddWithValue("@bgtKindSet", IIf(XSSHtmlEncode_20(DDLBgtKindSet.SelectedValue) = "", DBNull.Value, XSSHtmlEncode_20(DDLBgtKindSet.SelectedValue)))
                .Parameters.AddWithValue("@bgtPlanCateCode", IIf(strPlanCateCode & "" = "", DBNull.Value, strPlanCateCode))
                ' Commas are removed before Val, so "1,500" stores 1500. Zero, blank or
                ' non-numeric text gives 0 and stores NULL.
                .Parameters.AddWithValue("@bgtBgtSourCnt", IIf(Val(Replace(TBBgtSourCnt.Text, ",", "")) = 0, DBNull.Value, Val(Replace(TBBgtSourCnt.Text, ",", ""))))
                .Parameters.AddWithValue("@ModifyDTime", Format(Date.Now, "yyyy/MM/dd HH:mm"))
                .Parameters.AddWithValue("@ModifyUser", Session("login_UserName"))
            End With
            sqlCm.ExecuteNonQuery()

            ' The monthly rows are rewritten before Commit, so an exception in UpdateDetail lands
            ' in the Catch and the commit is never reached.
            UpdateDetail(sqlCm)
            sqlTra.Commit()
            Return "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            ' Runs on both the success and the error path, releasing the connection opened above.
            sqlCn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the selected budget and its monthly rows in one transaction, returning "Y" on commit
    ''' or "N" after showing the error.
    ''' </summary>
    Private Function UpdateDeleteData() As String
        Dim sqlCn As SqlConnection = MsDbFun.NewConn()
        sqlCn.Open()
        Dim sqlCm As SqlCommand = sqlCn.CreateCommand()  '建立Command物件
        sqlCm.CommandType = CommandType.Text             '指定查詢指令屬性
        Dim sqlTra As SqlTransaction = sqlCn.BeginTransaction() '建立Transaction物件
        sqlCm.Connection = sqlCn                         '告訴SQLCm物件用sqlCn連線
        sqlCm.Transaction = sqlTra                       '交易元件
        With sqlCm
            Try
                Dim strYear As String = Trim(tb_year.Text)
                Dim strBgtNo As String = Trim(LBBgtNo.Text)

                ' The budget row is keyed by the selected grid row's cells, trimmed and encoded
                ' like the other inputs.
                .CommandText = " Delete From  bgtBudget   "
                .CommandText += " Where bgtNo =@bgtNo1 and bgtYear = @bgtYear1"
                .Parameters.AddWithValue("@bgtYear1", Trim(XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text)))
                .Parameters.AddWithValue("@bgtNo1", Trim(XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text)))
                .ExecuteNonQuery()

                ' The monthly rows are keyed by tb_year and LBBgtNo rather than the grid. The
                ' parameter list is cleared because these names differ from the ones used above.
                .CommandText = " Delete from bgtMonth where bgtYear =@bgtYear and bgtNo=@bgtNo "
                .Parameters.Clear()
                .Parameters.AddWithValue("@bgtYear", strYear)
                .Parameters.AddWithValue("@bgtNo", strBgtNo)
                .ExecuteNonQuery()

                sqlTra.Commit()
                Return "Y"
            Catch ex As Exception
                WebMsgFun.Show(ex.Message)
                Return "N"
            Finally
                sqlCn.Close()
            End Try
        End With
    End Function

    ''' <summary>
    ''' Replaces the monthly breakdown using the caller's command, so it runs inside the caller's
    ''' open transaction. It returns "" in every case.
    ''' </summary>
    Private Function UpdateDetail(ByVal parSqlCm As SqlCommand) As String

        Dim i As Integer
        Dim strSQL As String
        Dim dblTotal As Double

        For i = 0 To DataList1.Items.Count - 1
            dblTotal = dblTotal + FormatNumber(CType(DataList1.Items(i).FindControl("TBMonthMoney"), System.Web.UI.WebControls.TextBox).Text, 0, , , False)
        Next

        With parSqlCm
            ' All existing months for the budget are removed first, so the inserts below never
            ' meet leftover rows.
            .CommandText = " Delete from bgtMonth where bgtYear =@parbgtYear and bgtNo=@parbgtNo "
            .Parameters.Clear()
            .Parameters.AddWithValue("@parbgtYear", Trim(tb_year.Text))
            .Parameters.AddWithValue("@parbgtNo", Trim(LBBgtNo.Text))
            .ExecuteNonQuery()

            'Insert Detaitl
            For i = 0 To DataList1.Items.Count - 1
                ' Each month box is encoded and converted with atoi to an Integer amount, which is
                ' stored unscaled, unlike bgtMoney.
                Dim tempMoney As Integer = atoi(XSSHtmlEncode_20(CType(DataList1.Items(i).FindControl("TBMonthMoney"), System.Web.UI.WebControls.TextBox).Text))
                .CommandText = " ;insert into bgtMonth ( "
                .CommandText += " bgtYear, bgtNo , bgtmMonth , bgtmMoney "
                .CommandText += " ) Values ( "
                ' The month number is the item's position plus one, so the third DataList item is
                ' saved as month 3.
                .CommandText += " @parbgtYear , @parbgtNo , " & i + 1 & "  , @paraMoney )"
                Response.Write(strSQL)
                .Parameters.Clear()
                .Parameters.AddWithValue("@parbgtYear", Trim(tb_year.Text))
                .Parameters.AddWithValue("@parbgtNo", Trim(LBBgtNo.Text))
                .Parameters.AddWithValue("@paraMoney", tempMoney)
                .ExecuteNonQuery()
            Next

        End With

        Return ""
    End Function

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then     '設定分頁索引標籤向右合併的儲存格
            ' The pager row's first cell is widened to span nine columns so the page links stretch
            ' across the grid.
            CType(e.Item.Controls(0), System.Web.UI.WebControls.TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem Then
            ' Only data rows are reformatted, and header, footer and pager rows are left as they
            ' are. Cell 7's date text goes through BaseBiz.WDateToCDate for display.
            e.Item.Cells(7).Text = BaseBiz.WDateToCDate(XSSHtmlEncode_20(e.Item.Cells(7).Text))
            ' Reverses the scaling applied on save. With intUnitDol at 1000, a stored "1234000"
            ' shows as "1,234".
            e.Item.Cells(6).Text = Format(Val(Replace(e.Item.Cells(6).Text, ",", "")) / intUnitDol, "#,0")  '計畫金額
        End If
    End Sub

End Class
