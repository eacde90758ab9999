Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SqlClient
Imports System.Security
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Convert
Imports InformationSecurityDefenseFramework20
Imports ToolsFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDDListFun
Imports DB.SystemData.DAT.SysManagerDT
Imports DB.BasicData.DAT.CreateDropDownListDT
Imports DB.BasicData.DAT.BasicDataDT
Imports DB.Budget.DAT.BudgetDT
Imports DB.Budget.DAT.BudgetAdjustDT
Imports DB.Base.BIZ
Imports DB.Base.BIZ.BaseBiz

Partial Public Class FrmBgtAdj
    Inherits System.Web.UI.Page

#Region "子函數"
    ''' <summary>
    ''' Fills the header fields from one budget-set row. Each value is joined with "" so that a
    ''' DBNull column becomes an empty string rather than raising an error. The budget source list
    ''' is rebuilt to hold only this row's source, with orgName as the text and bgsBgtSourceCode as
    ''' the value.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        Dim LItem As New ListItem()
        LItem.Text = parRow("orgName") & ""
        LItem.Value = parRow("bgsBgtSourceCode") & ""
        With Me.DDLBgtSource
            .Items.Clear()
            .Items.Add(LItem)
        End With

        Me.LBBudgetNo.Text = parRow("bgsNo") & ""
        Me.DDLKind.SelectedIndex = WebDDListFun.FindIdx(Me.DDLKind.Items, Trim(parRow("bgsKind") & ""), False)
        Me.TBDate.Text = WDateToCDate(parRow("bgsDate") & "")
        ' The stored total is divided by intUnitDol and shown with thousands separators and no
        ' decimals. For example, a total of 1234567 with intUnitDol 1000 gives 1234.567, which
        ' displays as "1,235". An empty total goes through Val as 0.
        Me.TBBudget.Text = Format(Val(parRow("bgsTotal") & "") / intUnitDol, "#,0")
        Me.TBMemo.Text = parRow("bgsMemo") & ""

    End Sub
    ''' <summary>
    ''' Queries GetBudgetSetDT with every filter passed in and shows only the first row returned.
    ''' When nothing matches, TxtClear("0") is called instead, so the header never keeps values from
    ''' an earlier record.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parField As String = Nothing, _
            Optional ByVal parYear As Integer = 0, Optional ByVal parBgsNo As Integer = 0, Optional ByVal parOulYear As Integer = 0, _
            Optional ByVal parBudgetCode As String = Nothing, Optional ByVal parDate As String = Nothing, Optional ByVal parBgtKind As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim DT As New DataTable

        DT = GetBudgetSetDT(parField, parYear, parBgsNo, parOulYear, parBudgetCode, parDate, _
                    parBgtKind, parWhereTxt, parOrderTxt)
        With DT
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            Else
                TxtClear("0")
            End If
            ' The table is disposed once its first row has been copied into the controls.
            .Dispose()
        End With
    End Sub
    ''' <summary>
    ''' Locates one record inside the full list, so the grid can be paged to it. Only the kind,
    ''' where and order filters reach the query. parYear and parBgsNo are used only to match rows in
    ''' the loop, and the other parameters are ignored.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parField As String = Nothing, _
            Optional ByVal parYear As Integer = 0, Optional ByVal parBgsNo As Integer = 0, Optional ByVal parOulYear As Integer = 0, _
            Optional ByVal parBudgetCode As String = Nothing, Optional ByVal parDate As String = Nothing, Optional ByVal parBgtKind As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)

        Dim DT As New DataTable
        Dim Row As Integer

        DT = GetBudgetSetDT(parBgtKind:=parBgtKind, parWhereTxt:=parWhereTxt, parOrderTxt:=parOrderTxt)
        With DT
            If .Rows.Count > 0 Then
                For Row = 0 To .Rows.Count - 1
                    ' A row matches only when both bgsNo and bgsYear equal the requested values.
                    ' VB's And evaluates both comparisons.
                    If .Rows(Row)("bgsNo") = parBgsNo And .Rows(Row)("bgsYear") = parYear Then
                        ShowGridSelectData(.Rows(Row))

                        DataGrid1.DataSource = DT
                        ' The absolute row number is split into a page and a position on that
                        ' page. For example, row 23 with PageSize 10 gives page 2 and selected
                        ' index 3.
                        DataGrid1.SelectedIndex = Row Mod DataGrid1.PageSize
                        DataGrid1.CurrentPageIndex = Row \ DataGrid1.PageSize
                        DataGrid1.DataBind()
                        Exit For
                    ElseIf Row = .Rows.Count - 1 Then
                        ' The message appears only when the last row has been checked without a
                        ' match. An empty table skips the loop and shows nothing.
                        ToolsFun.WebMsgFun.Show("找不到該筆資料。")
                    End If
                Next
            End If
            .Dispose()
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Chooses how to redraw the page from the ViewState work status. "search" reloads the list
    ''' with the saved filter. Any status other than add or edit reloads the current record. Add or
    ''' edit only refreshes the detail grids.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If BindFlag = True Then
            DataGrid1.DataBind()
            BindFlag = False
        End If

        If Me.ViewState("strWorkStatus") = "search" Then
            LoadDataSet(Nothing, 0, 0, 0, Nothing, Nothing, Nothing, TBFindSql.Value, Nothing)
            ' SelectedIndex is kept within the rows of the current page, because paging or a new
            ' filter can leave it past the end or at -1.
            If Me.DataGrid1.Items.Count > 0 Then      'DataGrid有資料時
                If Me.DataGrid1.SelectedIndex > Me.DataGrid1.Items.Count - 1 Then
                    Me.DataGrid1.SelectedIndex = Me.DataGrid1.Items.Count - 1
                ElseIf Me.DataGrid1.SelectedIndex < 0 Then
                    Me.DataGrid1.SelectedIndex = 0
                End If

                '以目前所在的位置顯示資料
                Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(0).Text = "V"

                ' Year and number come from grid cells 1 and 2. "&nbsp;" is removed because that
                ' is how an empty cell renders.
                GetCurrentData(parYear:=Replace(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(1).Text, "&nbsp;", ""), parBgsNo:=Replace(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(2).Text, "&nbsp;", ""), parWhereTxt:=TBFindSql.Value)
                LoadDetailData2(parYear:=Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(1).Text, parBgsNo:=Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(2).Text)
                ' LBBudgetNo.Text was just set by GetCurrentData through ShowGridSelectData, so
                ' this call has to stay after it.
                LoadDetailData3(-1, True, Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(1).Text, Nothing, Me.LBBudgetNo.Text)
            Else                      'DataGrid無資料時   
                TxtClear("0")

                Me.DataGrid2.DataSource = ""
                Me.DataGrid2.DataBind()
            End If
            ' Clearing the status makes the search branch run on this render only. Later postbacks
            ' fall into the browse branch.
            Me.ViewState("strWorkStatus") = ""
        ElseIf (Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit") Then
            If Me.DataGrid1.Items.Count > 0 Then    'DataGrid有資料時
                If Me.DataGrid1.SelectedIndex > Me.DataGrid1.Items.Count - 1 Then
                    Me.DataGrid1.SelectedIndex = Me.DataGrid1.Items.Count - 1
                ElseIf Me.DataGrid1.SelectedIndex < 0 Then
                    Me.DataGrid1.SelectedIndex = 0
                End If

                '以目前所在的位置顯示資料
                If Me.strAddNo <> Nothing Then
                    ' When strAddNo is set, MoveToCurrentData pages the grid to the matching
                    ' record, with kind 4 passed as the filter. strAddNo is then cleared so this
                    ' happens once.
                    MoveToCurrentData(parYear:=Replace(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(1).Text, "&nbsp;", ""), parBgsNo:=Replace(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(2).Text, "&nbsp;", ""), parBgtKind:=4, parWhereTxt:=TBFindSql.Value)
                    Me.strAddNo = Nothing
                Else
                    GetCurrentData(parYear:=Replace(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(1).Text, "&nbsp;", ""), parBgsNo:=Replace(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(2).Text, "&nbsp;", ""), parWhereTxt:=TBFindSql.Value)
                End If

                Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(0).Text = "V"

                LoadDetailData2(parYear:=Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(1).Text, parBgsNo:=Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(2).Text)
                LoadDetailData3(-1, True, Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(1).Text, Nothing, Me.LBBudgetNo.Text)
            Else                        'DataGrid無資料時
                TxtClear("0")

                ' The cached detail table in ViewState is emptied, so the detail grid cannot show
                ' rows from a record that is no longer listed.
                Me.ViewState("BudgetDT").Clear()

                LoadDetailData2(parBgsNo:=-1)
                LoadDetailData3(-1, True, 0, Nothing, -1)
            End If
        Else                            'strWorkStatus = "add" or "edit"
            ' In add or edit mode the header fields are not reloaded. LoadDetailData2 skips its
            ' query in these modes, so the detail grid is rebuilt from the table already held in
            ' ViewState.
            If Me.DataGrid1.Items.Count > 0 Then
                '不保留最後所選到的index
                If Me.DataGrid1.SelectedIndex > Me.DataGrid1.Items.Count - 1 Then
                    Me.DataGrid1.SelectedIndex = Me.DataGrid1.Items.Count - 1
                ElseIf Me.DataGrid1.SelectedIndex < 0 Then
                    Me.DataGrid1.SelectedIndex = 0
                End If

                Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(0).Text = "V"

                LoadDetailData2(parYear:=Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(1).Text, parBgsNo:=Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(2).Text)
                LoadDetailData3(-1, True, Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(1).Text, Nothing, Me.LBBudgetNo.Text)
            Else
                Dim DT As DataTable

                ' With no master rows, DataGrid2 is bound directly to the ViewState table after it
                ' passes through XSSHtmlEncode_20_DT.
                DT = Defense_XSS_Net20.XSSHtmlEncode_20_DT(DirectCast(Me.ViewState("BudgetDT"), DataTable), 0)
                Me.DataGrid2.DataSource = DT
                Me.DataGrid2.DataBind()
                BindDataGrid2Data()

                LoadDetailData3(-1, True, 0, -1, Nothing)
            End If
        End If

        ' Button states are set last, after the work status and the selected record have been
        ' resolved.
        CheckBtnStatus()
    End Sub

    ''' <summary>
    ''' Saves the grid page and the selected row into ViewState so they are kept across postbacks.
    ''' </summary>
    Private Sub GetCurrentIndex()
        Me.ViewState("intPageNo") = Me.DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = Me.DataGrid1.SelectedIndex
    End Sub

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' The pager row is a single cell, so it is given a colspan of 6 to stretch across the
            ' grid.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 6)
        End If
    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Formats each data row as it is bound. Cell 3 is HTML-encoded and converted by WDateToCDate.
    ''' Cell 4 has its commas removed and is divided by intUnitDol. For example, "2,500,000" with
    ''' intUnitDol 1000 shows as "2,500".
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then


            e.Item.Cells(3).Text = WDateToCDate(Server.HtmlEncode(e.Item.Cells(3).Text))
            e.Item.Cells(4).Text = Format(Val(Replace(e.Item.Cells(4).Text, ",", "")) / intUnitDol, "#,0")

        End If
    End Sub

    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Paging is ignored while adding, editing or searching, so the selected record cannot
        ' change under an open edit.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            '設定初始要顯示的資料頁
            DataGrid1.CurrentPageIndex = e.NewPageIndex

            ' The list reloads for intDefYear with the saved filter text, and the new page index
            ' is already set.
            LoadDataSet(Nothing, intDefYear, 0, 0, Nothing, Nothing, Nothing, TBFindSql.Value, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Loads the detail rows for one budget set into DataGrid2. Outside add or edit mode, rows are
    ''' read with GetbgtBudgetDT and cached in ViewState as BudgetDT. In add or edit mode, the
    ''' cached table is reused without querying.
    ''' </summary>
    Private Sub LoadDetailData2(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing,
                        Optional ByVal parYear As Integer = 0, Optional ByVal parBgtNo As String = Nothing,
                        Optional ByVal parBgsNo As String = Nothing, Optional ByVal parDepCode As String = Nothing,
                        Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing,
                        Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing,
                        Optional ByVal parWhereTxt As Array = Nothing, Optional ByVal parOrderTxt As String = Nothing)

        '填入Detail資料
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            Dim DT As New DataTable
            DT = GetbgtBudgetDT(parSqlCm, parYear, parBgtNo, parBgsNo, parDepCode,
                                    parBgtDepCode, parPlanCode, parOulYear, parOulCode, parWhereTxt, parOrderTxt)
            ' Caching the table in ViewState lets later postbacks rebind DataGrid2 without another
            ' query.
            Me.ViewState("BudgetDT") = DT
        End If
        '將Dataset內的資料顯示在DataGrid2
        Me.DataGrid2.DataSource = Defense_XSS_Net20.XSSHtmlEncode_20_DT(DirectCast(Me.ViewState("BudgetDT"), DataTable), 0)
        Me.DataGrid2.DataBind()
        ' BindDataGrid2Data runs after DataBind, so it works on the grid items that were just
        ' created.
        BindDataGrid2Data()
    End Sub
    Private Sub DataGrid2_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemCreated
        ' Only item templates contain TBdgMemo. Header, footer and pager items return Nothing and
        ' are skipped.
        If CType(e.Item.FindControl("TBdgMemo"), TextBox) IsNot Nothing Then
            ' Double-clicking the memo box calls the client-side fnCallPhraseDialog with the box's
            ' client id.
            CType(e.Item.FindControl("TBdgMemo"), TextBox).Attributes.Add("ondblclick", "fnCallPhraseDialog(this.id);")
        End If
    End Sub
End Class
