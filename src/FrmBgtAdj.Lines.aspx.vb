' Manages the detail lines of a budget adjustment page: a DataTable kept in ViewState under
' "BudgetDT" and shown row for row in DataGrid2. A new line number is the larger of the next
' database number for intDefYear and one past the highest bgtNo already in the table.
' SaveGrid2Data copies each grid item back into its table row, taking the source, kind, date and
' pass flag from the page header controls, drops rows whose delete box is ticked, and then commits
' the table. The table is reached through ViewState as Object, so its members are resolved at run
' time.
Imports System.Web.UI.WebControls
Imports DB.BaseSql.DAT.BaseFun
Imports ToolsFun.MsDbFun


Partial Public Class FrmBgtAdj
    Inherits System.Web.UI.Page

    '以下取得主table BgtBudget 的下一個 bgtNo, 採List Name以取得中間value
    '   ---------------------------------------------------------------------
    Private Function GetbgtBudget_bgtNo() As String
        ' Lines added but not saved yet already hold numbers: a new line takes the next one after them.
        Return Math.Max(Val(GetDbTableYearInc("bgtBudget", "bgtYear", intDefYear, "bgtNo", 1, False, Nothing, Nothing)), Val(ViewState("BudgetDT").Compute("Max(bgtNo)", "") & "") + 1)
    End Function

    Private Sub BtnAddDetail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAddDetail.Click
        ' The entered data is saved before AddDataGrid2Row is called with 1.
        SaveDataListData()

        AddDataGrid2Row(1)
    End Sub

    ''' <summary>
    ''' Writes the grid edits into ViewState("BudgetDT") so that later code can read them from the
    ''' table.
    ''' </summary>
    Private Sub SaveGrid2Data()
        Dim intJ As Integer
        Dim strMonth, strDay As String
        Dim StrDate As String

        ' Grid item intJ must match table row intJ, and the grid must hold at least as many items
        ' as the table has rows. The loop runs backwards because Delete drops a row added since
        ' the last save at once, which shifts only the rows after it.
        For intJ = CType(ViewState("BudgetDT").Rows.Count - 1, Integer) To 0 Step -1
            ' A ticked CBdgDel removes the row; any other row is overwritten from its grid
            ' controls.
            If DirectCast(DataGrid2.Items(intJ).FindControl("CBdgDel"), CheckBox).Checked = False Then

                '---註記最新修改日期、人員 -------
                ViewState("BudgetDT").Rows(intJ).Item("bgtYear") = DataGrid2.Items(intJ).Cells(1).Text 'bgtYear
                ViewState("BudgetDT").Rows(intJ).Item("bgtNo") = DataGrid2.Items(intJ).Cells(2).Text    '# 決算書ID不異動
                ' An empty selection is stored as DBNull rather than an empty string; the same
                ' rule applies to the next line.
                ViewState("BudgetDT").Rows(intJ).Item("bgtDepCode") = IIf(Trim(DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgBgtDepName"), DropDownList).SelectedValue) = "", System.DBNull.Value, Trim(DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgBgtDepName"), DropDownList).SelectedValue))
                ViewState("BudgetDT").Rows(intJ).Item("bgtWorkUnitNo") = IIf(Trim(DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgUseDepName"), DropDownList).SelectedValue) = "", System.DBNull.Value, Trim(DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgUseDepName"), DropDownList).SelectedValue))

                ' The value must have the form "year:code", or index 1 throws. For example,
                ' "110:A01" gives bgtOutlayYear "110" and bgtPlanCode "A01".
                If DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgPlanName"), DropDownList).SelectedValue <> "" Then
                    '年度
                    ViewState("BudgetDT").Rows(intJ).Item("bgtOutlayYear") = DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgPlanName"), DropDownList).SelectedValue.Split(CType(":", Char()))(0)
                    '計畫
                    ViewState("BudgetDT").Rows(intJ).Item("bgtPlanCode") = DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgPlanName"), DropDownList).SelectedValue.Split(CType(":", Char()))(1)
                End If

                ' This runs after the plan block, so when both lists are set, the outlay year
                ' overwrites the plan year.
                If DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgOulName"), DropDownList).SelectedValue <> "" Then
                    '年度
                    ViewState("BudgetDT").Rows(intJ).Item("bgtOutlayYear") = DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgOulName"), DropDownList).SelectedValue.Split(CType(":", Char()))(0)
                    '單位代號
                    ViewState("BudgetDT").Rows(intJ).Item("bgtOutlayCode") = DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgOulName"), DropDownList).SelectedValue.Split(CType(":", Char()))(1)
                End If

                ' With no source chosen, the row keeps the bgtBgtSourceCode it already had.
                If DDLBgtSource.SelectedValue <> "" Then ViewState("BudgetDT").Rows(intJ).Item("bgtBgtSourceCode") = DDLBgtSource.SelectedValue 'bgtBgtSourceCode 
                ViewState("BudgetDT").Rows(intJ).Item("bgtAccKind") = DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgKind"), DropDownList).SelectedValue
                ' Here the year is used only as a fallback: it fills bgtOutlayYear only when
                ' neither the plan nor the outlay set it.
                If DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgWorkUnitName"), DropDownList).SelectedValue <> "" Then
                    '年度
                    If ViewState("BudgetDT").Rows(intJ).Item("bgtOutlayYear") & "" = "" Then ViewState("BudgetDT").Rows(intJ).Item("bgtOutlayYear") = DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgWorkUnitName"), DropDownList).SelectedValue.Split(CType(":", Char()))(0)
                    '局處間接服務單位
                    ViewState("BudgetDT").Rows(intJ).Item("bgtBizCode") = DirectCast(DataGrid2.Items(intJ).FindControl("DDLdgWorkUnitName"), DropDownList).SelectedValue.Split(CType(":", Char()))(1)
                End If
                ' Header values such as this kind go to every kept row. Just before the memo, the
                ' money has its commas removed and is scaled by intUnitDol, while an empty box
                ' becomes DBNull.
                ViewState("BudgetDT").Rows(intJ).Item("bgtKind") = DDLKind.SelectedValue

                '新台幣 --------
                ViewState("BudgetDT").Rows(intJ).Item("bgtMoney") = IIf(Replace(DirectCast(DataGrid2.Items(intJ).FindControl("TBdgMoney"), TextBox).Text, ",", "") = "", System.DBNull.Value, Val(Replace(DirectCast(DataGrid2.Items(intJ).FindControl("TBdgMoney"), TextBox).Text, ",", "")) * intUnitDol)
                ' The memo is copied as typed, so an empty box stores "" and not DBNull.
                ViewState("BudgetDT").Rows(intJ).Item("bgtMemo") = DirectCast(DataGrid2.Items(intJ).FindControl("TBdgMemo"), TextBox).Text

                ' The date is worked out inside the loop, but every row gets the same value from
                ' TBDate.
                Call GetAcmWorkDate(intDefYear, TBDate.Text, strMonth, strDay, StrDate)
                ' With intDefYear 110, strMonth "3" and strDay "15", the date is "2021/3/15". The
                ' StrDate filled by GetAcmWorkDate is always replaced here.
                If strMonth <> Nothing AndAlso strDay <> Nothing Then StrDate = CType(intDefYear + 1911, String) & "/" & strMonth & "/" & strDay Else StrDate = ""
                ' In VB, "" compares equal to Nothing, so an empty StrDate stores DBNull.
                If StrDate <> Nothing Then
                    ViewState("BudgetDT").Rows(intJ).Item("bgtDate") = StrDate
                Else
                    ViewState("BudgetDT").Rows(intJ).Item("bgtDate") = System.DBNull.Value
                End If


                '預算確認註記
                If CBAccPassFlag.Checked = True Then
                    ' The date and user are stamped only on the first approval, so saving again
                    ' keeps the original approver.
                    If ViewState("BudgetDT").Rows(intJ).Item("PassFlag") & "" <> "1" Then

                        ViewState("BudgetDT").Rows(intJ).Item("PassFlag") = "1"
                        ViewState("BudgetDT").Rows(intJ).Item("PassDTime") = System.DateTime.Today
                        ViewState("BudgetDT").Rows(intJ).Item("PassUser") = strLoginUserName
                    End If
                Else
                    ' Clearing the checkbox removes the approval and its stamps from every kept
                    ' row.
                    ViewState("BudgetDT").Rows(intJ).Item("PassFlag") = System.DBNull.Value
                    ViewState("BudgetDT").Rows(intJ).Item("PassDTime") = System.DBNull.Value
                    ViewState("BudgetDT").Rows(intJ).Item("PassUser") = System.DBNull.Value
                End If
                ' Today has no time part, so only the day is recorded.
                ViewState("BudgetDT").Rows(intJ).Item("ModifyDTime") = System.DateTime.Today
                ViewState("BudgetDT").Rows(intJ).Item("ModifyUser") = strLoginUserName
                ' When strBgtSubKind is Nothing or empty, it becomes DBNull.
                ViewState("BudgetDT").Rows(intJ).Item("bgtSubKind") = IIf(((strBgtSubKind & "") = ""), System.DBNull.Value, strBgtSubKind)
            Else
                ' A row loaded earlier is only marked as deleted here; the AcceptChanges call
                ' below removes it.
                ViewState("BudgetDT").Rows(intJ).Delete()
            End If
        Next

        ' AcceptChanges removes the deleted rows and resets every remaining row to Unchanged, so
        ' the row states no longer show which rows were edited.
        If Not ViewState("BudgetDT") Is Nothing Then ViewState("BudgetDT").AcceptChanges()
    End Sub

End Class
