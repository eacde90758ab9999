Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DB.Base.BIZ.BaseBiz
Imports DB.Budget.DAT.BudgetDT
Imports ToolsFun.MsDbFun

Partial Class FrmBgtAdj
    Inherits System.Web.UI.Page

    '員工身份別

#Region "自訂函數"
    '新增預算編列資料項目
    Private Sub AddDataGrid2Row(Optional ByVal parQty As Integer = 1)

        ' SaveGrid2Data runs before any row is appended, so whatever it writes from grid two is
        ' already in ViewState("BudgetDT") when the table grows and is later rebound.
        SaveGrid2Data()

        ' The default parQty of 1 adds one row, and TxtClear passes 2 to start a new set with two
        ' blank lines. Zero or a negative count adds nothing because the loop body never runs.
        For i As Integer = 1 To parQty
            Dim newdataRow As DataRow
            newdataRow = ViewState("BudgetDT").NewRow()
            With newdataRow
                .Item("bgtYear") = intDefYear
                .Item("bgtYear") = intDefYear
                ' GetbgtBudget_bgtNo is called once per iteration, so each new row asks for its
                ' own number rather than sharing one.
                .Item("bgtNo") = GetbgtBudget_bgtNo()
                .Item("bgtTeaCode") = strDefTeamNo
                .Item("bgtMarkUnitNo") = strLoginDepNo
                .Item("bgtMarkUserNo") = strLoginUserNo
                .Item("bgtIndepFlag") = strIndepFlag
                .Item("CreateDTime") = Date.Now
                .Item("CreateUser") = strLoginUserName
                ' Val takes the leading numeric part of the label text, so "12" gives 12 and text
                ' with no leading digits gives 0. The label must already hold the set number,
                ' which BtnAdd_Click sets before TxtClear runs.
                .Item("bgsNo") = Val(LBBudgetNo.Text)

                ' The row goes into the DataTable kept in ViewState, so it survives postbacks with
                ' the rest of the page state.
                ViewState("BudgetDT").Rows.add(newdataRow)

            End With
        Next

    End Sub

    '分配或者取消分配
    Public Sub BtnMonthly_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The grid row index travels in the button's CssClass. Both save routines run first so
        ' typed amounts are stored before MonthDT gains or loses rows and the lists are rebound.
        Dim newdataRow As DataRow
        SaveGrid2Data() '儲存表格二內容
        SaveDataListData()
        ' The caption is the toggle state: "月分配" means the item has no monthly split yet, so
        ' twelve rows are created and the caption flips to "不分配". Any other caption removes the
        ' split.
        If (sender.Text = "月分配") Then
            sender.Text = "不分配"
            '產生月份資料
            For intJ As Integer = 0 To 11
                newdataRow = ViewState("MonthDT").NewRow()
                With newdataRow
                    ' Cells 1 and 2 of the grid row hold the year and budget number. These two
                    ' keys tie month rows to a budget item and are what every RowFilter in this
                    ' class matches on.
                    .Item("bgtYear") = DataGrid2.Items(sender.CssClass).Cells(1).Text
                    .Item("bgtNo") = DataGrid2.Items(sender.cssclass).Cells(2).Text

                    ' Months are numbered 1 to 12 and start at 0. SaveDataListData later pairs
                    ' list position k with bgtmMonth k+1.
                    .Item("bgtmMonth") = intJ + 1
                    .Item("bgtmMoney") = 0

                    ViewState("MonthDT").Rows.Add(newdataRow)
                End With
            Next


            ' Passing the row index makes LoadDetailData3 rebind only this grid row, in editable
            ' mode.
            LoadDetailData3(sender.cssclass, True)  '載入月分配資料

        Else
            sender.Text = "月分配"

            ' The filter is built from raw cell text. Cells "3" and "15" give " bgtYear = 3  And
            ' bgtNo =15  ", so the cells must hold plain numbers for the expression to parse.
            ViewState("MonthDT").DefaultView.RowFilter = " bgtYear = " & DataGrid2.Items(sender.CssClass).Cells(1).Text & "  And bgtNo =" & DataGrid2.Items(sender.CssClass).Cells(2).Text & "  "
            ' Each Delete drops the row from the filtered view and shifts later indexes down.
            ' Walking from the last index to 0 keeps the remaining indexes valid.
            For intj As Integer = ViewState("MonthDT").DefaultView.Count - 1 To 0 Step -1
                ViewState("MonthDT").DefaultView.Item(intj).Delete()
            Next

            ' AcceptChanges commits the deletions, so deleted rows leave the table instead of
            ' staying in Deleted state inside view state.
            ViewState("MonthDT").AcceptChanges()

            LoadDetailData3(sender.cssclass, False)  '載入月分配資料的刪除動作

        End If
    End Sub

    ''' <summary>
    ''' There are three modes. In add or edit with parShowFlag True, each item's matching month rows
    ''' are bound editable. In add or edit with parShowFlag False, each list is emptied. Any other
    ''' status reloads MonthDT from GetbgtMonthDT for parBgsNo and binds it read-only. A
    ''' parItemIndex of -1 means every grid row.
    ''' </summary>
    Private Sub LoadDetailData3(Optional ByVal parItemIndex As Integer = -1, Optional ByVal parShowFlag As Boolean = True, Optional ByVal parYear As Integer = 0, Optional ByVal parNo As String = Nothing, Optional ByVal parBgsNo As String = Nothing)
        '載入金額分配資料
        '建構月資料的DataTable
        Dim dtMonth As DataTable

        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Then


            If parShowFlag = True Then

                For intI As Integer = 0 To DataGrid2.Items.Count - 1
                    ' On the first pass the loop variable jumps to parItemIndex, and the Exit For
                    ' below ends the loop after that pass. With parItemIndex 3 and ten items, only
                    ' item 3 is handled.
                    If parItemIndex <> -1 Then intI = parItemIndex


                    With DataGrid2
                        ViewState("MonthDT").DefaultView.RowFilter = " bgtYear = " & .Items(intI).Cells(1).Text & "  And bgtNo =" & .Items(intI).Cells(2).Text & "  "

                        CType(.Items(intI).FindControl("DataList1"), DataList).DataSource = ViewState("MonthDT").DefaultView
                        CType(.Items(intI).FindControl("DataList1"), DataList).DataBind()
                        CType(.Items(intI).FindControl("DataList1"), DataList).Enabled = True

                        ' The caption is derived from whether any month rows match. This keeps it
                        ' consistent with the caption test in BtnMonthly_Click.
                        If ViewState("MonthDT").DefaultView.Count > 0 Then
                            CType(.Items(intI).FindControl("BtnMonthly"), Button).Text = "不分配"
                        Else
                            CType(.Items(intI).FindControl("BtnMonthly"), Button).Text = "月分配"
                        End If

                    End With

                    If parItemIndex <> -1 Then Exit For

                Next
            Else
                For intI As Integer = 0 To DataGrid2.Items.Count - 1
                    If parItemIndex <> -1 Then intI = parItemIndex


                    With DataGrid2
                        ' An empty string enumerates no items, so binding it renders the list
                        ' empty without touching MonthDT.
                        CType(.Items(intI).FindControl("DataList1"), DataList).DataSource = ""
                        CType(.Items(intI).FindControl("DataList1"), DataList).DataBind()
                        CType(.Items(intI).FindControl("DataList1"), DataList).Enabled = True


                        CType(.Items(intI).FindControl("BtnMonthly"), Button).Text = "月分配"

                    End With

                    If parItemIndex <> -1 Then Exit For

                Next
            End If
        Else

            '建構月資料的DataTable 查詢時需要用到　
            dtMonth = GetbgtMonthDT(Nothing, 0, Nothing, parBgsNo)
            ' Outside add or edit, MonthDT is replaced by a fresh query result, so any in-memory
            ' month rows are discarded.
            ViewState("MonthDT") = dtMonth

            For intI As Integer = 0 To DataGrid2.Items.Count - 1

                If parItemIndex <> -1 Then intI = parItemIndex
                '依照查詢出來的月份資料 將表格中的分攤金額文字填入
                With DataGrid2


                    ViewState("MonthDT").DefaultView.RowFilter = " bgtYear = " & .Items(intI).Cells(1).Text & "  And bgtNo =" & .Items(intI).Cells(2).Text & "  "

                    CType(.Items(intI).FindControl("DataList1"), DataList).DataSource = ViewState("MonthDT").DefaultView
                    CType(.Items(intI).FindControl("DataList1"), DataList).DataBind()
                    '不給修改
                    CType(.Items(intI).FindControl("DataList1"), DataList).Enabled = False

                    If ViewState("MonthDT").DefaultView.Count > 0 Then
                        CType(.Items(intI).FindControl("BtnMonthly"), Button).Text = "不分配"
                    Else
                        CType(.Items(intI).FindControl("BtnMonthly"), Button).Text = "月分配"
                    End If

                End With

                If parItemIndex <> -1 Then Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each grid row, the month rows are filtered by year and number and sorted by month. Each
    ''' list item's TBMonthMoney value is then written to the row whose bgtmMonth equals the item
    ''' position plus one. Rows with no split are skipped.
    ''' </summary>
    Private Sub SaveDataListData()
        '儲存金額分配資料

        For intI As Integer = 0 To DataGrid2.Items.Count - 1


            With DataGrid2
                ViewState("MonthDT").DefaultView.RowFilter = " bgtYear = " & .Items(intI).Cells(1).Text & "  And bgtNo =" & .Items(intI).Cells(2).Text & "  "
                ViewState("MonthDT").DefaultView.Sort = " bgtmMonth "
                If ViewState("MonthDT").DefaultView.Count > 0 Then '表示有分配資料
                    Dim intItemIdx As Integer
                    Dim intRowIdx As Integer
                    For intItemIdx = 0 To CType(.Items(intI).FindControl("DataList1"), DataList).Items.Count - 1
                        For intRowIdx = 0 To ViewState("MonthDT").DefaultView.Count - 1
                            ' When the grid row's CBdgDel box is checked, amounts are not saved.
                            ' Instead the first row of the filtered view is deleted on each pass.
                            If CType(.Items(intI).FindControl("CBdgDel"), CheckBox).Checked = False Then

                                If ViewState("MonthDT").DefaultView.Item(intRowIdx)("bgtmMonth") = intItemIdx + 1 Then
                                    ' FormatNumber rounds to whole units without grouping, and the
                                    ' result is scaled by intUnitDol. Text "1234.6" becomes 1235,
                                    ' or 1235000 if intUnitDol were 1000. Text that is not numeric
                                    ' makes FormatNumber throw.
                                    ViewState("MonthDT").DefaultView.Item(intRowIdx)("bgtmMoney") = (FormatNumber(CType(CType(.Items(intI).FindControl("DataList1"), DataList).Items(intItemIdx).FindControl("TBMonthMoney"), TextBox).Text, 0, , , TriState.False)) * intUnitDol
                                    Exit For
                                End If
                            Else
                                ViewState("MonthDT").DefaultView.Item(0).Delete()
                            End If
                        Next

                    Next
                Else '表示無分配資料 額金全為0

                End If
            End With
        Next

        ' The guard covers pages where MonthDT was never built. Otherwise AcceptChanges commits
        ' the amount edits and deletions made above.
        If Not ViewState("MonthDT") Is Nothing Then
            ViewState("MonthDT").AcceptChanges()
        End If
    End Sub
#End Region

#Region "表格事件"

    '點資料時的事件
    Public Sub DataList1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        ' Only items containing the amount textbox get the attribute. It renders the enclosing
        ' DataGrid item's index on the textbox, which relies on the DataList sitting directly
        ' inside a DataGridItem.
        If Not (CType(e.Item.FindControl("TBMonthMoney"), TextBox) Is Nothing) Then
            CType(e.Item.FindControl("TBMonthMoney"), TextBox).Attributes.Add("MyParentIndex", CType(sender.NamingContainer, System.Web.UI.WebControls.DataGridItem).ItemIndex)
        End If
    End Sub

#End Region

#Region "按鈕設定"
    '新增時按鈕、控制項設定
    Private Sub BtnAddStatus()

        ' Add and edit share this state. Navigation and output buttons are locked so only Save or
        ' Cancel can end the edit, and the header fields open for input.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False

        DDLBgtSource.Enabled = True                                  '經費來源
        DDLKind.Enabled = True                                       '單位建送調整
        TBBudget.Enabled = True
        TBDate.Enabled = True
        TBMemo.Enabled = True

        '表格二控制項狀態
        BtnAddDetail.Enabled = True
        BtnPhrase.Disabled = False
        ' The accounting pass box can be changed only in mode "2". BtnAdd_Click reads this Enabled
        ' value afterwards, so the order of the two matters.
        If (strModFlag = "2") Then
            CBAccPassFlag.Enabled = True
        Else
            CBAccPassFlag.Enabled = False
        End If

        GetCurrentIndex()
    End Sub

    '取消或儲存時按鈕、控制項設定
    Private Sub BtnSaveStatus()
        ' This mirrors BtnAddStatus and returns the page to browsing, with every input locked.
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True

        DDLBgtSource.Enabled = False                                  '經費來源
        DDLKind.Enabled = False                                       '單位建送調整
        TBBudget.Enabled = False
        TBDate.Enabled = False
        TBMemo.Enabled = False


        '表格二控制項狀態
        BtnAddDetail.Enabled = False
        BtnPhrase.Disabled = True
        CBAccPassFlag.Enabled = False

    End Sub
#End Region

#Region "清除資料"
    '清除全部輸入欄位
    Private Sub TxtClear(Optional ByVal ClearMod As String = "0")

        ' ClearMod is a String compared with the number 1, so VB compares numerically. "1" resets
        ' only the selectors and the date, and any other number also rebuilds grid two.
        If ClearMod = 1 Then
            DDLBgtSource.SelectedIndex = -1                                  '經費來源
            DDLKind.SelectedIndex = -1                                       '單位建送調整
            TBDate.Text = ""

        Else

            DDLBgtSource.SelectedIndex = -1                                  '經費來源
            DDLKind.SelectedIndex = -1                                       '單位建送調整
            TBDate.Text = WDateToCDate(Date.Today)                                        '設定日期為當日

            '表格二控制項狀態
            '將表格二刪除所有列
            '重新設定DataTable的結構
            If ViewState("BudgetDT") Is Nothing Then
                ' The query is used only for its column structure, because Clear empties the rows
                ' right after. The search array holds one pair: column "bgtNo" and value "-1".
                Dim dtSearchArr(0, 1) As String
                dtSearchArr(0, 0) = "bgtNo"
                dtSearchArr(0, 1) = "-1"
                ViewState("BudgetDT") = GetbgtBudgetDT(Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, dtSearchArr, Nothing)
            End If
            ViewState("BudgetDT").Clear()

            ' A new set starts with two blank budget lines.
            AddDataGrid2Row(2)

        End If

        TBBudget.Text = ""
        TBMemo.Text = ""

    End Sub
#End Region

#Region "按鈕設定"
    '查詢狀態時按鈕設定
    Private Sub TxtSearchStatus()
        ' In search mode only Search and Cancel remain usable. The form is cleared as for a new
        ' set.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = False
        BtnCancel.Enabled = True
        BtnSearch.Enabled = True
        BtnPrint.Enabled = False
        TxtClear("0")
        GetCurrentIndex()

    End Sub
#End Region

#Region "新增資料"
    '新增時流水號
    Private Function GetBudgetSetNo() As String

        ' The arguments name table bgtBudgetSet, year column bgsYear with the session's default
        ' year, number column bgsNo and step 1.
        Return GetDbTableYearInc("bgtBudgetSet", "bgsYear", Session("Default_Year"), "bgsNo", 1, False, Nothing, Nothing)

    End Function

    '按下新增鈕 
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click

        ' The number is assigned when Add is clicked and shown in LBBudgetNo. AddDataGrid2Row,
        ' called through TxtClear below, reads it as each row's bgsNo.
        LBBudgetNo.Text = GetBudgetSetNo()

        ViewState("strWorkStatus") = "add"

        BtnAddStatus()
        LoadDDLData()
        TxtClear("0")
        If CBAccPassFlag.Enabled = False Then CBAccPassFlag.Checked = False
        ' In mode "2", new sets start with the pass flag checked.
        If strModFlag = "2" Then
            CBAccPassFlag.Checked = True
        End If

    End Sub

    '編輯資料
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click

        ' SelectedIndex is -1 when nothing is chosen, so both branches refuse to enter edit
        ' without a selected row.
        If DataGrid1.Items.Count > 0 Then

            '應用系統訊息函數 顯示訊息
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Else
                ViewState("strWorkStatus") = "edit"

                BtnAddStatus()
                LoadDDLData()
            End If
        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If

    End Sub


    '取消存檔
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' Cancel reloads the list with the stored search condition in TBFindSql, discarding
        ' unsaved grid and month edits.
        ViewState("strWorkStatus") = "cancel"

        LoadDataSet(Nothing, intDefYear, 0, 0, Nothing, Nothing, Nothing, TBFindSql.Value, Nothing)
        BtnSaveStatus()
    End Sub

    '儲存
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click

        Dim strMsg As String

        '將DataGrid中的資料保留下來
        SaveDataListData()
        SaveGrid2Data()

        '將編輯資料中的欄位檢查
        strMsg = CheckAllInputData()

        ' CheckAllInputData returns "OK" or a message shown to the user. A returned "N" from the
        ' update routines exits early, leaving the page in add or edit so the user can retry.
        If strMsg = "OK" Then
            If ViewState("strWorkStatus") = "edit" Then
                '編輯存檔
                If UpdateEditData() = "N" Then Exit Sub
            ElseIf ViewState("strWorkStatus") = "add" Then
                '新增存檔
                If UpdateAddData() = "N" Then Exit Sub
                strAddNo = LBBudgetNo.Text                                           '抓取新增的工作單號的位置
                strAddNo = intDefYear
            End If

            ' The status changes before the reload and button reset, marking the edit as finished.
            ViewState("strWorkStatus") = "save"
            LoadDataSet(Nothing, 0, 0, 0, Nothing, Nothing, Nothing, TBFindSql.Value, Nothing)

            '設定按扭狀態
            BtnSaveStatus()
        Else
            '應用系統訊息函數 顯示訊息
            ToolsFun.WebMsgFun.Show(strMsg)
        End If

    End Sub

    '刪除資料
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click

        If DataGrid1.Items.Count > 0 Then

            UpdateDeleteData()

            '狀態顯示為刪除
            ViewState("strWorkStatus") = "Delete"

            '是否為第一頁第一筆
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If

            LoadDataSet("", 0, 0, 0, Nothing, Nothing, Nothing, TBFindSql.Value, Nothing)
        Else
            ToolsFun.WebMsgFun.Show("無資料可刪除")
        End If
    End Sub
#End Region


    Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click

    End Sub

    '查詢
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' The handler itself only records the status and resets paging and selection to the first
        ' page with no row chosen.
        ViewState("strWorkStatus") = "search"
        '將DataGrid1的狀態回復原狀
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub
    '列印
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' The handler itself only records the print status.
        ViewState("strWorkStatus") = "Print"
    End Sub

    Private Sub BtnImportGBA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnImportGBA.Click
        ToolsFun.WebMsgFun.Show("匯入完成")
    End Sub

End Class
