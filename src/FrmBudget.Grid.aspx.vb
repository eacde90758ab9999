' Code-behind for a budget page: a grid of budget records, a detail form for the selected record,
' and a list of monthly allocation amounts. Picking a row, whether by its checkbox, a page change,
' a sort or the automatic first-row pick in PreRender, always ends in
' DataGrid1_SelectedIndexChanged. That method clears the form, finds the record and fills the form
' and the list. ViewState carries the shared state between postbacks: the work status ("add",
' "edit", "search"), a pending key, the page number and a deferred-bind flag. TBOrderTxt keeps the
' last ORDER BY clause so that the next sort can reverse it.
Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun
Imports DB.Base.BIZ
Imports DB.LSBAct
Imports DB.LSBAct.DAT
Imports DB.SystemData
Imports DB.SystemData.DAT
Imports DB.DbSum
Imports DB.DbSum.DAT
Imports DB.BasicData
Imports DB.BasicData.DAT
Imports DB.Budget
Imports DB.Budget.DAT
Imports DB.BaseSql
Imports DB.BaseSql.DAT

Partial Public Class FrmBudget
    Inherits System.Web.UI.Page

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        Dim dt As DataTable = New DataTable
        ' Fetches the full budget table with the current data kind and search parameters, then
        ' narrows it with a DefaultView row filter rather than a second query.
        dt = DB.LSBAct.DAT.BudgetDAT.GetBudgetDT(1, Nothing, Nothing, Nothing, GetDataKind(), Nothing, FindParams)
        '顯示詳細資料時不更新DataGrid,當刪除時再更新DataGrid
        '顯示詳細資料時要顯示被點選的該筆資料
        '改採清除表單輸入欄的資料
        TextBoxClear()
        ' A key stored in ViewState("PKNO") takes precedence over the grid selection. It is
        ' cleared right after use, so it drives only one refresh.
        If Me.ViewState("PKNO") <> Nothing Then '直接執行明細細項的功能
            dt.DefaultView.RowFilter = "bgtNo='" & ViewState("PKNO") & "'"
            Me.ViewState("PKNO") = Nothing
        Else
            If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                ' The grid's second cell holds bgtNo. The bounds check above keeps a SelectedIndex
                ' of -1 or a stale index from throwing.
                dt.DefaultView.RowFilter = "bgtNo='" & DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text & "'"
            End If
        End If

        ' When no row matches, the form stays cleared and only the report path is reset to its
        ' parameterless form.
        If dt.DefaultView.Count > 0 Then
            With dt.DefaultView(0)

                LBBgtNo.Text = .Item("bgtNo")
                tb_year.Text = .Item("bgtYear")
                TBDate.Text = BaseBiz.WDateToCDate(.Item("bgtDate") & "")

                DDLBgtKindSet.SelectedIndex = WebDDListFun.FindIdx(DDLBgtKindSet.Items, .Item("bgtKindSet") & "", False)
                'change 來源  ,主要是為了處理單位的變更問題,必須在承辦單位前處理
                DDLDep.Items.Clear()
                ' Each lookup drop-down is rebuilt with a single item holding the stored text and
                ' value. The form then shows and posts back exactly the record's codes without
                ' loading the full lists. The funding unit is set before the handling unit.
                Dim mli As ListItem = New ListItem
                mli.Text = .Item("depName") & ""
                mli.Value = .Item("bgtDepCode") & ""
                DDLDep.Items.Add(mli)


                '承辦單位
                If (.Item("bgtDepCode") & "") = (.Item("bgtWorkUnitNo") & "") Or (.Item("bgtWorkUnitNo") & "") = "" Then
                    ' The handling unit shows "同經費單位" with an empty value when it equals the
                    ' funding unit or is blank. Otherwise it shows its own name and code.
                    DDLWorkDep.Items.Clear()
                    mli = New ListItem
                    mli.Text = "同經費單位"
                    mli.Value = ""
                    DDLWorkDep.Items.Add(mli)
                Else
                    DDLWorkDep.Items.Clear()
                    mli = New ListItem
                    mli.Text = .Item("WorkDepName") & ""
                    mli.Value = .Item("bgtWorkUnitNo")
                    DDLWorkDep.Items.Add(mli)
                End If

                '來源機關,主要是要加上bgtBgtSourceCode的關聯碼
                DDLBgtSource.Items.Clear()
                mli = New ListItem
                mli.Text = .Item("orgName") & ""
                mli.Value = .Item("bgtBgtSourceCode") & ""
                DDLBgtSource.Items.Add(mli)

                '轉入流用數
                TBBgtSourCnt.Text = .Item("bgtBgtSourCnt").ToString


                DDLAccKind.Items.Clear()
                mli = New ListItem
                mli.Text = .Item("accKindName") & ""
                mli.Value = .Item("bgtAccKind") & ""
                DDLAccKind.Items.Add(mli)

                DDLBiz.Items.Clear()
                mli = New ListItem
                mli.Text = .Item("BizName") & ""
                ' Business, plan and outlay values use the "year:code" form, matching the ":"
                ' separator passed to the list loaders below. For example, year 112 and code A1
                ' give "112:A1".
                mli.Value = .Item("bgtOutlayYear") & ":" & .Item("bgtBizCode")
                DDLBiz.Items.Add(mli)

                DDLOulYear.Items.Clear()
                mli = New ListItem
                mli.Text = .Item("bgtOutlayYear") & ""
                mli.Value = .Item("bgtOutlayYear") & ""
                DDLOulYear.Items.Add(mli)

                DDLPlan.Items.Clear()
                mli = New ListItem
                mli.Text = Trim(.Item("bgtPlanCode") & "") & " " & Trim(.Item("PlanName") & "")
                mli.Value = .Item("bgtOutlayYear") & ":" & .Item("bgtPlanCode")
                DDLPlan.Items.Add(mli)

                DDLOutlay.Items.Clear()
                mli = New ListItem
                mli.Text = .Item("bgtOutlayCode") & " " & .Item("oulName") & ""
                mli.Value = .Item("bgtOutlayYear") & ":" & .Item("bgtOutlayCode")
                DDLOutlay.Items.Add(mli)

                ' Money is scaled down by intUnitDol and shown with no decimals and with digit
                ' grouping. With bgtMoney 1500000 and intUnitDol 1000, the box shows "1,500".
                TBBudget.Text = FormatNumber(Val(.Item("bgtMoney") & "") / intUnitDol, 0, , , True)

                TBMemo.Text = .Item("bgtMemo") & ""
                ' A blank bgtKind selects value 0. CBUP takes the stored flag directly, and
                ' CBAccount is ticked for any nonzero PassFlag.
                DDLKind.SelectedValue = IIf(Trim(.Item("bgtKind") & "") = "", 0, .Item("bgtKind") & "")
                CBUP.Checked = .Item("bgtIndepFlag")
                CBAccount.Checked = Not (Val(.Item("PassFlag") & "") = 0)

                Dim urlParameter As String
                urlParameter = ""
                ' The report query string repeats the record's codes, including the same
                ' "year:code" values used by the drop-downs.
                urlParameter &= "myAccKind=" & .Item("bgtAccKind") & "&mybgtSource=" & .Item("bgtBgtSourceCode") & _
                    "&myBiz=" & .Item("bgtOutlayYear") & ":" & .Item("bgtBizCode") & _
                    "&myPlan=" & .Item("bgtOutlayYear") & ":" & .Item("bgtPlanCode") & _
                    "&myOul=" & .Item("bgtOutlayYear") & ":" & .Item("bgtOutlayCode") & _
                    "&myWorkDep=" & .Item("bgtWorkUnitNo") & "&myBgtDep=" & .Item("bgtDepCode") & "&menuid=Y1"
                strShowPath = "../UI.ActSum.WEB/ShowBudget1.aspx?" & urlParameter
            End With

            If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                ' The checkbox of the selected row is re-ticked, because the form was cleared and
                ' other handlers may have unticked it.
                CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("CBdgSelect"), CheckBox).Checked = True
            End If


            ' Monthly details are loaded while the row filter is still active. The filter is
            ' removed afterwards.
            LoadDataSetDetail()
            dt.DefaultView.RowFilter = ""
        Else
            strShowPath = "../UI.ActSum.WEB/ShowBudget1.aspx"
        End If

    End Sub

    ''' <summary>
    ''' The grid runs in single-select mode. Each checkbox's CssClass is read as its row's item
    ''' index. During add or edit, a new tick is undone so the record being edited cannot change.
    ''' </summary>
    Public Sub CBdgSelect_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If sender.Checked = True Then
            If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Then
                '在編輯或新增的情況
                CType(DataGrid1.Items(sender.cssclass).FindControl("CBdgSelect"), CheckBox).Checked = False
                Exit Sub
            End If
            '單選,清除其他選項
            Dim i As Integer
            For i = 0 To DataGrid1.Items.Count - 1
                CType(DataGrid1.Items(i).FindControl("CBdgSelect"), CheckBox).Checked = False
            Next
            DataGrid1.SelectedIndex = sender.cssclass
            CType(DataGrid1.Items(sender.cssclass).FindControl("CBdgSelect"), CheckBox).Checked = True

            ' Calling the selection handler directly fills the form for the newly chosen row.
            DataGrid1_SelectedIndexChanged(DataGrid1, Nothing)

        End If
    End Sub

    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' During add or edit, the grid stays on the saved page number and nothing is reloaded. The
        ' form is refreshed in both cases.
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Then
            Me.DataGrid1.CurrentPageIndex = Me.ViewState("intPageNo")
        Else
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            LoadDataSet()
        End If
        DataGrid1_SelectedIndexChanged(DataGrid1, Nothing)
    End Sub


    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim i As Integer
        Dim mySortStr As String = " Order By "

        mySortStr = " Order By " & e.SortExpression
        Dim strSortArrow As String
        ' TBOrderTxt holds the previous clause, which always starts with " Order By ", so a
        ' matching column name is never at index 0. Sorting the same column again flips the
        ' direction: " Order By bgtYear ASC" followed by a bgtYear click gives DESC ▼. A different
        ' column always starts ASC ▲.
        If TBOrderTxt.Value = "" Then
            mySortStr = " Order By " & e.SortExpression & " ASC"
            strSortArrow = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) > 0 Then
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    mySortStr = " Order By " & e.SortExpression & " DESC"
                    strSortArrow = "▼"
                Else
                    mySortStr = " Order By " & e.SortExpression & " ASC"
                    strSortArrow = "▲"
                End If
            Else
                mySortStr = " Order By " & e.SortExpression & " ASC"
                strSortArrow = "▲"
            End If
        End If

        ' Arrows are removed from every header first, so only the sorted column carries one.
        For i = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▼", "")
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▲", "")
        Next
        ' Only these eight sort expressions map to columns 1 to 8. Any other expression sorts the
        ' data but shows no arrow.
        If e.SortExpression = "bgtNo" Then
            DataGrid1.Columns(1).HeaderText += strSortArrow
        ElseIf e.SortExpression = "bgtYear" Then
            DataGrid1.Columns(2).HeaderText += strSortArrow
        ElseIf e.SortExpression = "DepName" Then
            DataGrid1.Columns(3).HeaderText += strSortArrow
        ElseIf e.SortExpression = "PlanName" Then
            DataGrid1.Columns(4).HeaderText += strSortArrow
        ElseIf e.SortExpression = "OulName" Then
            DataGrid1.Columns(5).HeaderText += strSortArrow
        ElseIf e.SortExpression = "bgtMoney" Then
            DataGrid1.Columns(6).HeaderText += strSortArrow
        ElseIf e.SortExpression = "bgtDate" Then
            DataGrid1.Columns(7).HeaderText += strSortArrow
        ElseIf e.SortExpression = "bgtMemo" Then
            DataGrid1.Columns(8).HeaderText += strSortArrow
        End If
        ' The new clause is saved before reloading, so the next click can compare against it.
        TBOrderTxt.Value = mySortStr
        LoadDataSet()


    End Sub


    Private Sub LoadDDLOulData()
        '目前套用版次的預算科目
        Dim nowDate As String
        nowDate = (DDLOulYear.SelectedValue + 1911) & "/" & Format(Date.Today().Date, "MM/dd")
        Dim sqlWhere As String = ""
        If strPlanCateCode <> Nothing Then
            ' A plan category limits the outlay list. Single quotes are doubled before the value
            ' goes into the SQL text.
            sqlWhere = " A.oulCategory='" & Replace(strPlanCateCode, "'", "''") & "'"
        End If
        ' Outlay items are read for the chosen funding unit, team and plan. Each value is
        ' "version:code", the text is code plus name, and the level comes from
        ' strShowOulLevelFlag.
        WebDDListFun.SetItems(DDLOutlay, DB.DbSum.DAT.codPlanOutlayDT.GetAccOutlayCodeDT(DDLDep.SelectedValue, Session("Default_TeamNo"), DDLPlan.SelectedValue, Nothing, Nothing, 0, Nothing, " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", sqlWhere, CInt(strShowOulLevelFlag), False, ":", Nothing, Nothing, Nothing), "......", Nothing, False, False)

    End Sub

    Private Sub LoadDDLPlanData()
        '目前套用版次的愈算計畫


        Dim sqlWhere As String
        sqlWhere = ""
        If strPlanCateCode <> Nothing Then
            sqlWhere = " A.plnCategory='" & Replace(strPlanCateCode, "'", "''") & "'"
        End If
        ' Plan items are limited to the funding unit and the selected year, with the same category
        ' filter as the outlays.
        WebDDListFun.SetItems(DDLPlan, DB.DbSum.DAT.codPlanOutlayDT.GetAccPlanCodeDT(DDLDep.SelectedValue, Nothing, Nothing, Nothing, Nothing, CInt(DDLOulYear.SelectedValue), Nothing, Nothing, sqlWhere, 1, False, ":", Nothing), "......", Nothing, False, False)


    End Sub

    Private Sub DDLDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLDep.SelectedIndexChanged
        ' Plans are reloaded before outlays, because the outlay query reads DDLPlan.SelectedValue.
        LoadDDLPlanData()
        LoadDDLOulData()

        Dim mydate As String
        ' The date adds 1911 to the selected year and appends today's month and day. For example,
        ' 112 becomes "2023/MM/dd", which scopes the unit's business list.
        mydate = (DDLOulYear.SelectedValue + 1911) & "/" & Format(Date.Today().Date, "MM/dd")
        WebDDListFun.SetItems(DDLBiz, DB.LSBAct.DAT.BaseCodeDT.GetDepBizDT(Nothing, CInt(DDLOulYear.SelectedValue), Nothing, DDLDep.SelectedValue, mydate), "......", Nothing, False, True)
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Binding is deferred to PreRender and runs once per request for each set flag. When
        ' nothing is selected after binding, the first row is picked through the checkbox handler.
        If Me.ViewState("BindData") = True Then
            Me.DataGrid1.DataBind()
            Me.ViewState("BindData") = False
            If Me.ViewState("strWorkStatus") = "search" Then
                DataGrid1_SelectedIndexChanged(DataGrid1, Nothing)
            End If
            If DataGrid1.Items.Count > 0 And DataGrid1.SelectedIndex = -1 Then
                DataGrid1.SelectedIndex = 0
                CType(DataGrid1.Items(0).FindControl("CBdgSelect"), CheckBox).Checked = True
                CBdgSelect_CheckedChanged(DataGrid1.Items(0).FindControl("CBdgSelect"), e)
            End If
        End If

        If strShowType = "0" Then '經費單位/計畫方式
        Else
            If strShowType = "1" Then '計畫方式
            Else
                If strShowType = "2" Then '經費單位方式
                    If strFunType = "0" Then '審核時
                    Else '更正時
                    End If
                ElseIf strShowType = "3" Then '承辦單位方式
                    If strFunType = "0" Then '審核時
                    Else '更正時
                    End If


                    ' When RptName is "0", the allocation and period-report buttons are hidden.
                    If Request.QueryString("RptName") = "0" Then '當查詢時不用顯示樣張
                        BtnAddDetail.Visible = False
                        BtnHalfYear.Visible = False
                        BtnMonthTotalUp.Visible = False
                        BtnWholeYear.Visible = False
                        BtnSeason.Visible = False
                        BtnMonth.Visible = False
                    End If
                End If

            End If
        End If

        If strFunType = "0" And strShowType = "3" Then


            If Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "add" Then
                '編輯或新增時不變更按鈕狀態
            Else
                ' In review mode with showType "3", and outside add or edit, an existing
                ' allocation list allows Edit but not Add, and no list allows only Add. Delete is
                ' disabled in both cases.
                If DataList1.Items.Count > 0 Then
                    BtnAdd.Enabled = False
                    BtnEdit.Enabled = True
                Else
                    BtnEdit.Enabled = False
                    BtnAdd.Enabled = True
                End If
                BtnDelete.Enabled = False
            End If
        End If

        If DataList1.Items.Count > 0 Then
            ' The button caption follows whether allocation rows are present, and
            ' BtnAddDetail_Click reads this caption as its state.
            BtnAddDetail.Text = "不分配預算"
        Else
            BtnAddDetail.Text = "預算分配"
        End If

        If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
            CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("CBdgSelect"), CheckBox).Checked = True
        End If
    End Sub

    Private Sub DataList1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs) Handles DataList1.ItemDataBound
        ' Monthly amount boxes can be edited only during add or edit.
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Then
            If CType(e.Item.FindControl("TBMonthMoney"), TextBox) Is Nothing = False Then
                CType(e.Item.FindControl("TBMonthMoney"), TextBox).Enabled = True
            End If
        Else
            If CType(e.Item.FindControl("TBMonthMoney"), TextBox) Is Nothing = False Then
                CType(e.Item.FindControl("TBMonthMoney"), TextBox).Enabled = False
            End If
        End If
        If CType(e.Item.FindControl("TBMonthMoney"), TextBox) Is Nothing = False Then
            ' The text is stripped of grouping, divided by intUnitDol and reformatted with no
            ' decimals. With intUnitDol 1000, "25,000" becomes "25".
            CType(e.Item.FindControl("TBMonthMoney"), TextBox).Text = FormatNumber(Val(FormatNumber(CType(e.Item.FindControl("TBMonthMoney"), TextBox).Text, 0, , , False)) / intUnitDol, 0)
        End If
    End Sub

    Private Sub BtnAddDetail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAddDetail.Click
        ' The caption decides the action. "預算分配" loads the details and a temporary budget;
        ' otherwise the list is emptied. Either way the caption then flips.
        If BtnAddDetail.Text = "預算分配" Then
            LoadDataSetDetail()
            BtnAddDetail.Text = "不分配預算"
            LoadTmpBudget()
        Else
            DataList1.DataSource = ""
            DataList1.DataBind()
            BtnAddDetail.Text = "預算分配"
        End If
    End Sub

End Class
