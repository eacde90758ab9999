' Fills the per-row controls of the DataGrid2 budget-line grid from the DataTable kept in
' ViewState("BudgetDT"), where grid item i is read against table row i. In "add" or "edit" mode
' each dropdown is loaded with a full option list from a lookup query, the stored code is
' selected, and every control is enabled. In any other mode each dropdown gets just one item built
' from the stored row, every control is disabled, and CBAccPassFlag is set from the rows' PassFlag
' values. In the editable path the order of the blocks matters: the work item, plan and outlay
' lists are queried with the budget unit just selected, and the outlay list also uses the version
' and code split from the selected plan value.
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT

Partial Public Class FrmBgtAdj
    Inherits System.Web.UI.Page

#Region " 子程式 "

    ''' <summary>
    ''' Must run after DataGrid2 has been bound to the rows of ViewState("BudgetDT"), with
    ''' intDefYear, intUnitDol and strPlanCateCode already set, because every block reads those rows
    ''' and fields by the grid item's position.
    ''' </summary>
    Private Sub BindDataGrid2Data()

        Dim lintCount As Integer
        ' Because + binds tighter than &, intDefYear + 1911 is added as a number first and then
        ' joined to "/" and today's month and day in MM/dd form; the string is passed as the date
        ' argument to the work item, plan and outlay lookups.
        Dim strOutlayYear As String = intDefYear + 1911 & "/" & Format(Date.Today.Date, "MM/dd")
        ' Reused by three blocks to build a "bgtOutlayYear:code" key that matches the colon-joined
        ' option values of the work item, plan and outlay lists.
        Dim strBizOutlayCode As String
        ' Only the exact strings "add" and "edit" select the editable path; any other work status,
        ' including none, takes the read-only branch below.
        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Then
            With DataGrid2
                '新增=>Default屬性
                For lintCount = 0 To .Items.Count - 1
                    '預算編號()
                    If CType(.Items(lintCount).FindControl("LBdgAcvNo"), Label) IsNot Nothing Then
                        ' The label shows a 1-based sequence (grid item 0 shows 1), while the
                        ' stored bgtNo goes into the tooltip; appending "" turns a DBNull column
                        ' into an empty string.
                        CType(.Items(lintCount).FindControl("LBdgAcvNo"), Label).Text = lintCount + 1
                        CType(.Items(lintCount).FindControl("LBdgAcvNo"), Label).ToolTip = ViewState("BudgetDT").Rows(lintCount).Item("bgtNo") & ""

                    End If
                    '預算單位(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList) IsNot Nothing Then

                        ' The department list is queried again for every grid row, and the same
                        ' query feeds both the budget unit and the usage unit dropdowns.
                        Dim BgtDepNameDT As DataTable = BasicDataDT.GetDepDT(, , , Date.Today, 0, False)
                        WebDDListFun.SetItems(CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList), _
                                                                                                           BgtDepNameDT, _
                                                                                                           "......")
                        ' FindIdx looks up the stored bgtDepCode among the freshly loaded items,
                        ' and its result becomes the selected index.
                        CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList).SelectedIndex = _
                         WebDDListFun.FindIdx(CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList).Items(), _
                                    ViewState("BudgetDT").Rows(lintCount).Item("bgtDepCode") & "", False)
                        ' Enabled is set explicitly, the reverse of the read-only branch, which
                        ' disables the same control.
                        CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList).Enabled = True

                    End If

                    '使用單位(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgUseDepName"), DropDownList) IsNot Nothing Then

                        Dim BgtDepNameDT As DataTable = BasicDataDT.GetDepDT(, , , Date.Today, 0, False)
                        ' The usage unit list passes "同經費單位" instead of "......", the same text
                        ' the read-only branch shows when bgtWorkUnitNo is empty.
                        WebDDListFun.SetItems(CType(.Items(lintCount).FindControl("DDLdgUseDepName"), DropDownList), _
                                                                                                           BgtDepNameDT, _
                                                                                                           "同經費單位")
                        CType(.Items(lintCount).FindControl("DDLdgUseDepName"), DropDownList).SelectedIndex = _
                         WebDDListFun.FindIdx(CType(.Items(lintCount).FindControl("DDLdgUseDepName"), DropDownList).Items(), _
                                    ViewState("BudgetDT").Rows(lintCount).Item("bgtWorkUnitNo") & "", False)
                        CType(.Items(lintCount).FindControl("DDLdgUseDepName"), DropDownList).Enabled = True

                    End If
                    '工作項目(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgWorkUnitName"), DropDownList) IsNot Nothing Then
                        ' The work item query uses the SelectedValue of the budget unit dropdown
                        ' chosen a few lines above, so that block must run before this one.
                        Dim BgtWorkUnitNameDT As DataTable = BaseCodeDT.GetDepBizDT( _
                                                           , intDefYear, _
                                                              , _
                                                              CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList).SelectedValue, strOutlayYear _
                                                            )
                        WebDDListFun.SetItems(CType(.Items(lintCount).FindControl("DDLdgWorkUnitName"), DropDownList), _
                                             BgtWorkUnitNameDT, _
                                             "......")
                        ' A selection is attempted only when bgtBizCode is non-empty; otherwise
                        ' the dropdown keeps whatever index SetItems left. For example, year 105
                        ' and code A1 give the key "105:A1".
                        If ViewState("BudgetDT").Rows(lintCount).Item("bgtBizCode") & "" <> "" Then
                            strBizOutlayCode = ViewState("BudgetDT").Rows(lintCount).Item("bgtOutlayYear") & ":" & _
                                               ViewState("BudgetDT").Rows(lintCount).Item("bgtBizCode")
                            CType(.Items(lintCount).FindControl("DDLdgWorkUnitName"), DropDownList).SelectedIndex = _
                             WebDDListFun.FindIdx(CType(.Items(lintCount).FindControl("DDLdgWorkUnitName"), DropDownList).Items(), _
                                        strBizOutlayCode, False)
                        End If
                        CType(.Items(lintCount).FindControl("DDLdgWorkUnitName"), DropDownList).Enabled = True

                    End If
                    '資本門類別(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgKind"), DropDownList) IsNot Nothing Then
                        ' The capital category list takes no arguments, so unlike the unit-based
                        ' lists it does not depend on any selection in the row.
                        Dim AccKindDT As DataTable = BasicDataDT.GetAccKindDT
                        WebDDListFun.SetItems(CType(.Items(lintCount).FindControl("DDLdgKind"), DropDownList), _
                                                                  AccKindDT, _
                                                                  "......")
                        CType(.Items(lintCount).FindControl("DDLdgKind"), DropDownList).SelectedIndex = _
                         WebDDListFun.FindIdx(CType(.Items(lintCount).FindControl("DDLdgKind"), DropDownList).Items(), _
                                    ViewState("BudgetDT").Rows(lintCount).Item("bgtAccKind") & "", False)
                        CType(.Items(lintCount).FindControl("DDLdgKind"), DropDownList).Enabled = True
                    End If
                    '科目(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList) IsNot Nothing Then
                        Dim PlanCodeDT As DataTable
                        Dim strExpression1 As String
                        ' A plan-category filter is built only when strPlanCateCode is non-empty,
                        ' and single quotes are doubled so O'K becomes 'O''K' inside the SQL
                        ' literal. When the code is empty, strExpression1 stays Nothing and is
                        ' passed as it is.
                        If strPlanCateCode <> "" Then
                            strExpression1 = " A.plnCategory='" & Replace(strPlanCateCode, "'", "''") & "'"
                        End If
                        ' Plans are fetched for the selected budget unit and strOutlayYear, with
                        ' the category condition as the last argument.
                        PlanCodeDT = BaseCodeDT.GetDepPlanDT(, , CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList).SelectedValue, , strOutlayYear, , ":", False, 1, strExpression1)
                        WebDDListFun.SetItems(CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList), _
                                                                              PlanCodeDT, _
                                                                              "......")
                        ' The stored plan is matched with the same "bgtOutlayYear:bgtPlanCode" key
                        ' shape used for the work item.
                        If ViewState("BudgetDT").Rows(lintCount).Item("bgtPlanCode") & "" <> "" Then
                            strBizOutlayCode = ViewState("BudgetDT").Rows(lintCount).Item("bgtOutlayYear") & ":" & _
                                               ViewState("BudgetDT").Rows(lintCount).Item("bgtPlanCode")
                            CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList).SelectedIndex = _
                             WebDDListFun.FindIdx(CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList).Items(), _
                                        strBizOutlayCode, False)
                        End If
                        CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList).Enabled = True
                    End If
                    '⊙用途別科目(dropdownlist)()
                    If CType(.Items(lintCount).FindControl("DDLdgOulName"), DropDownList) IsNot Nothing Then
                        ' These defaults, version 0 and an empty plan code, are what reach the
                        ' outlay query when no plan is selected or its value does not split into
                        ' two parts.
                        Dim lintVerCode As Integer = 0, strPlanCode As String = ""
                        Dim strPlanCodeAry() As String
                        '抓科目計畫版本號與科目序號()
                        If CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList) IsNot Nothing Then
                            If CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList).SelectedValue <> "" Then
                                strPlanCodeAry = CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList).SelectedValue.Split(":"c)
                                ' UBound = 1 means exactly two parts, so "3:A12" gives version 3
                                ' and plan code "A12", while "A12" or "3:A:1" leave the defaults.
                                ' Val turns a non-numeric version into 0.
                                If UBound(strPlanCodeAry) = 1 Then
                                    lintVerCode = Val(strPlanCodeAry(0))
                                    strPlanCode = strPlanCodeAry(1)
                                End If
                            End If
                        End If

                        ' The first argument is a select list that builds each option value as
                        ' "codCodeVer:oulOutlayCode" and its text as the code, three spaces, then
                        ' the name. The stored outlay is later matched with bgtOutlayYear as the
                        ' prefix, so it is found only when that year equals the code version in
                        ' the option value.
                        Dim OulNameDT As DataTable = BaseCodeDT.GetDepPlanOutlayDT( _
                                    " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, " & _
                                    "A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
                                    lintVerCode, _
                                    CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList).SelectedValue, _
                                    strPlanCode, , strOutlayYear, , ":", False, 2)

                        WebDDListFun.SetItems(CType(.Items(lintCount).FindControl("DDLdgOulName"), DropDownList), _
                                                 OulNameDT, _
                                                 "......", _
                                                 , _
                                                 , _
                                                 True)

                        ' When no outlay code is stored, no selection is made and the default
                        ' index from SetItems remains.
                        If ViewState("BudgetDT").Rows(lintCount).Item("bgtOutlayCode") & "" <> "" Then
                            strBizOutlayCode = ViewState("BudgetDT").Rows(lintCount).Item("bgtOutlayYear") & ":" & _
                                               ViewState("BudgetDT").Rows(lintCount).Item("bgtOutlayCode")
                            CType(.Items(lintCount).FindControl("DDLdgOulName"), DropDownList).SelectedIndex = _
                             WebDDListFun.FindIdx(CType(.Items(lintCount).FindControl("DDLdgOulName"), DropDownList).Items(), _
                                        strBizOutlayCode, False)
                        End If
                        CType(.Items(lintCount).FindControl("DDLdgOulName"), DropDownList).Enabled = True

                    End If
                    '金額(千元)
                    If CType(.Items(lintCount).FindControl("TBdgMoney"), TextBox) IsNot Nothing Then
                        ' The stored amount is divided by intUnitDol and formatted with "#,0",
                        ' which rounds and adds thousands separators: 1234567 with intUnitDol 1000
                        ' gives 1234.567 and shows "1,235". A null amount becomes Val("") = 0 and
                        ' shows "0".
                        CType(.Items(lintCount).FindControl("TBdgMoney"), TextBox).Text = Format(Val(ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtMoney") & "") / intUnitDol, "#,0")
                        ' In edit mode the tooltip keeps the scaled amount as it was loaded; in
                        ' add mode it is "0".
                        If ViewState("strWorkStatus") = "edit" Then
                            CType(.Items(lintCount).FindControl("TBdgMoney"), TextBox).ToolTip = Format(Val(ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtMoney") & "") / intUnitDol, "#,0")

                        Else
                            CType(.Items(lintCount).FindControl("TBdgMoney"), TextBox).ToolTip = "0"
                        End If

                        CType(.Items(lintCount).FindControl("TBdgMoney"), TextBox).Enabled = True
                    End If
                    '說明
                    If CType(.Items(lintCount).FindControl("TBdgMemo"), TextBox) IsNot Nothing Then
                        CType(.Items(lintCount).FindControl("TBdgMemo"), TextBox).Text = _
                            ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtMemo") & ""
                        CType(.Items(lintCount).FindControl("TBdgMemo"), TextBox).Enabled = True

                    End If
                    '⊙月細編輯按鈕()
                    If CType(.Items(lintCount).FindControl("BtnMonthly"), Button) IsNot Nothing Then
                        ' The monthly detail button is enabled only in add and edit mode and
                        ' disabled in the read-only branch.
                        CType(.Items(lintCount).FindControl("BtnMonthly"), Button).Enabled = True
                    End If

                Next lintCount
            End With

        Else
            ' In the read-only branch no lookup queries run; each dropdown shows only the stored
            ' value as its single item.
            With DataGrid2
                For lintCount = 0 To .Items.Count - 1
                    '預算編號()
                    If CType(.Items(lintCount).FindControl("LBdgAcvNo"), Label) IsNot Nothing Then
                        CType(.Items(lintCount).FindControl("LBdgAcvNo"), Label).Text = lintCount + 1
                        CType(.Items(lintCount).FindControl("LBdgAcvNo"), Label).ToolTip = ViewState("BudgetDT").Rows(lintCount).Item("bgtNo") & ""

                    End If
                    '預算單位(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList) IsNot Nothing Then
                        ' The item is appended with Items.Add without clearing, and its text stays
                        ' empty when bgtDepCode is empty.
                        Dim crrItemDDL As New ListItem
                        crrItemDDL.Value = ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtDepCode") & ""
                        crrItemDDL.Text = IIf(crrItemDDL.Value = "", "", ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtDepName") & "")
                        CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList).Items.Add(crrItemDDL)
                        CType(.Items(lintCount).FindControl("DDLdgBgtDepName"), DropDownList).Enabled = False
                    End If

                    '使用單位(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgUseDepName"), DropDownList) IsNot Nothing Then
                        Dim crrItemDDL As New ListItem
                        crrItemDDL.Value = ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtWorkUnitNo") & ""
                        ' An empty bgtWorkUnitNo shows "同經費單位", otherwise the stored dptName.
                        crrItemDDL.Text = IIf(crrItemDDL.Value = "", "同經費單位", ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("dptName") & "")
                        CType(.Items(lintCount).FindControl("DDLdgUseDepName"), DropDownList).Items.Add(crrItemDDL)
                        CType(.Items(lintCount).FindControl("DDLdgUseDepName"), DropDownList).Enabled = False
                    End If
                    '工作項目(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgWorkUnitName"), DropDownList) IsNot Nothing Then
                        Dim crrItemDDL As New ListItem
                        ' Because ":" is always inserted, this value is never empty, even when
                        ' both columns are null, so the IIf below always takes BizName for the
                        ' text.
                        crrItemDDL.Value = ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtOutlayYear") & ":" & _
                                           ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtBizCode") & ""
                        crrItemDDL.Text = IIf(crrItemDDL.Value = "", "", ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("BizName") & "")
                        CType(.Items(lintCount).FindControl("DDLdgWorkUnitName"), DropDownList).Items.Add(crrItemDDL)
                        CType(.Items(lintCount).FindControl("DDLdgWorkUnitName"), DropDownList).Enabled = False
                    End If
                    '資本門類別(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgKind"), DropDownList) IsNot Nothing Then
                        Dim crrItemDDL As New ListItem
                        crrItemDDL.Value = ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtAccKind") & ""
                        crrItemDDL.Text = IIf(crrItemDDL.Value = "", "", ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("accKindName") & "")
                        CType(.Items(lintCount).FindControl("DDLdgKind"), DropDownList).Items.Add(crrItemDDL)
                        CType(.Items(lintCount).FindControl("DDLdgKind"), DropDownList).Enabled = False
                    End If
                    '科目(dropdownlist)
                    If CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList) IsNot Nothing Then
                        Dim crrItemDDL As New ListItem
                        ' As with the work item, the ":" keeps the value non-empty, so the text is
                        ' always built from the stored plan code and plan name.
                        crrItemDDL.Value = ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtOutlayYear") & ":" &
                                           ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtPlanCode") & ""
                        crrItemDDL.Text = IIf(crrItemDDL.Value = "", "", ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtPlanCode") & " " &
                                                                         ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("plnPlanName") & "")
                        CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList).Items.Add(crrItemDDL)
                        CType(.Items(lintCount).FindControl("DDLdgPlanName"), DropDownList).Enabled = False
                    End If
                    '⊙用途別科目(dropdownlist)()
                    If CType(.Items(lintCount).FindControl("DDLdgOulName"), DropDownList) IsNot Nothing Then
                        Dim crrItemDDL As New ListItem
                        ' The value is "bgtOutlayYear:bgtOutlayCode" and the text is the code, a
                        ' space, then the outlay name; the ":" again keeps the empty-value test
                        ' from ever being true.
                        crrItemDDL.Value = ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtOutlayYear") & ":" & ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtOutlayCode") & ""
                        crrItemDDL.Text = IIf(crrItemDDL.Value = "", "", ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtOutlayCode") & " " & ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("oulOutlayName") & "")
                        CType(.Items(lintCount).FindControl("DDLdgOulName"), DropDownList).Items.Add(crrItemDDL)
                        CType(.Items(lintCount).FindControl("DDLdgOulName"), DropDownList).Enabled = False
                    End If
                    '金額(千元)
                    If CType(.Items(lintCount).FindControl("TBdgMoney"), TextBox) IsNot Nothing Then
                        ' The amount uses the same intUnitDol scaling and "#,0" format as the
                        ' editable path, but no tooltip is set here.
                        CType(.Items(lintCount).FindControl("TBdgMoney"), TextBox).Text = Format(Val(ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtMoney") & "") / intUnitDol, "#,0")
                        CType(.Items(lintCount).FindControl("TBdgMoney"), TextBox).Enabled = False
                    End If
                    '說明
                    If CType(.Items(lintCount).FindControl("TBdgMemo"), TextBox) IsNot Nothing Then
                        CType(.Items(lintCount).FindControl("TBdgMemo"), TextBox).Text = ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("bgtMemo") & ""
                        CType(.Items(lintCount).FindControl("TBdgMemo"), TextBox).Enabled = False
                    End If
                    '---月細編輯按鈕---
                    If CType(.Items(lintCount).FindControl("BtnMonthly"), Button) IsNot Nothing Then
                        CType(.Items(lintCount).FindControl("BtnMonthly"), Button).Enabled = False
                    End If

                    ' The first row's PassFlag "1" checks the approval box and any other value
                    ' clears it; a later row with "1" checks it, so it shows whether any row is
                    ' approved. With no grid rows the box keeps its previous state.
                    If lintCount = 0 Then CBAccPassFlag.Checked = IIf(ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("PassFlag") & "" = "1", True, False)
                    If lintCount > 0 Then
                        If CBAccPassFlag.Checked = False Then
                            CBAccPassFlag.Checked = IIf(ViewState("BudgetDT").Rows(.Items(lintCount).ItemIndex).Item("PassFlag") & "" = "1", True, False)
                        End If
                    End If
                Next
            End With
        End If
    End Sub

#End Region

End Class
