' Code-behind button handlers for the FrmBudget page that switch the form between a browse state
' and an editing state and drive add, edit, cancel, save, delete, search and print. BtnAddStatus
' and BtnSaveStatus are the two state switches, and every handler ends in one of them.
' BtnAdd_Click and BtnEdit_Click record the mode in ViewState("strWorkStatus"), and BtnSave_Click
' reads it back to choose UpdateAddData or UpdateEditData. After a save, cancel or delete, the
' handlers reload the grid and call DataGrid1_SelectedIndexChanged so the fields show the selected
' row again.
Option Strict Off
Option Explicit On

Imports DB.Base.BIZ
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDDListFun
Imports System.Data.SqlClient

Partial Public Class FrmBudget
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Puts the form into editing mode by disabling the navigation buttons and unlocking the input
    ''' fields and the allocation buttons. The allocation buttons are switched through Disabled, so
    ''' False unlocks them.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False

        DDLBiz.Enabled = True
        DDLWorkDep.Enabled = True
        DDLAccKind.Enabled = True
        DDLBgtSource.Enabled = True
        TBBgtSourCnt.Enabled = True
        DDLOulYear.Enabled = True
        DDLPlan.Enabled = True
        DDLDep.Enabled = True
        DDLOutlay.Enabled = True
        TBDate.Enabled = True
        TBBudget.Enabled = True
        TBMemo.Enabled = True
        DDLKind.Enabled = True
        CBUP.Enabled = True

        BtnAddDetail.Enabled = True
        BtnMonthTotalUp.Disabled = False
        BtnWholeYear.Disabled = False
        BtnHalfYear.Disabled = False
        BtnSeason.Disabled = False
        BtnMonth.Disabled = False
        BtnPhrase.Disabled = False
        DDLBgtKindSet.Enabled = True

        Dim i As Integer
        ' Unlocks the TBMonthMoney box in every DataList1 row so each month's amount can be typed.
        For i = 0 To DataList1.Items.Count - 1
            CType(DataList1.Items(i).FindControl("TBMonthMoney"), TextBox).Enabled = True
        Next
        GetRecrodStatus()
        ' Automatic postback on CBAccount is off while editing and back on in BtnSaveStatus.
        ' CBAccount can only be changed when strModFlag is "2".
        CBAccount.AutoPostBack = False
        If strModFlag = "2" Then
            CBAccount.Enabled = True
        Else
            CBAccount.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Reverses BtnAddStatus for browse mode by locking every input and reopening the Add, Edit,
    ''' Delete, Search and Print buttons.
    ''' </summary>
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True

        DDLBiz.Enabled = False
        DDLWorkDep.Enabled = False
        DDLAccKind.Enabled = False
        DDLBgtSource.Enabled = False
        TBBgtSourCnt.Enabled = False
        DDLOulYear.Enabled = False
        DDLPlan.Enabled = False
        DDLDep.Enabled = False
        DDLOutlay.Enabled = False
        TBDate.Enabled = False
        TBBudget.Enabled = False
        TBMemo.Enabled = False
        DDLKind.Enabled = False

        BtnAddDetail.Enabled = False
        CBUP.Enabled = False
        DDLBgtKindSet.Enabled = False
        BtnMonthTotalUp.Disabled = True
        BtnWholeYear.Disabled = True
        BtnHalfYear.Disabled = True
        BtnSeason.Disabled = True
        BtnMonth.Disabled = True
        BtnPhrase.Disabled = True
        BtnAddDetail.Text = "預算分配"
        GetRecrodStatus()
        CBAccount.AutoPostBack = True
        If strModFlag = "2" Then
            CBAccount.Enabled = True
        Else
            CBAccount.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Resets the input fields to empty or zero. The year list is not emptied; it is passed to
    ''' FindIdx with the session's Default_Year instead.
    ''' </summary>
    Private Sub TextBoxClear()
        TBDate.Text = ""
        If DDLPlan.Items.Count > 0 Then DDLPlan.SelectedIndex = 0
        ' With Option Strict Off, the number 0 is converted to the text "0".
        TBBudget.Text = 0
        TBMemo.Text = ""
        DDLAccKind.SelectedIndex = -1
        DDLBgtSource.SelectedIndex = -1
        TBBgtSourCnt.Text = ""
        DDLBiz.SelectedIndex = -1
        DDLDep.SelectedIndex = -1
        DDLWorkDep.SelectedIndex = -1
        FindIdx(DDLOulYear.Items, Session("Default_Year"), False)
        DDLPlan.SelectedIndex = -1
        DDLOutlay.SelectedIndex = -1
        Dim i As Integer
        ' Zeroes the amount in every month row without rebinding DataList1.
        For i = 0 To DataList1.Items.Count - 1
            CType(DataList1.Items(i).FindControl("TBMonthMoney"), TextBox).Text = 0
        Next
    End Sub
    'Handles BtnAdd.Click
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        BtnAddStatus()
        TBTotal.Text = ""
        ' When strFunType is "0" and strShowType is "3", adding does not create a new record. It
        ' needs a grid row to be selected and only opens the detail allocation, while the header
        ' fields stay locked.
        If strFunType = "0" And strShowType = "3" Then  '零基預算分配作業  月預算分配  
            If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                BtnMonthTotalUp.Disabled = True
                BtnAddDetail.Enabled = True

                DDLPlan.Enabled = False
                DDLDep.Enabled = False
                DDLOutlay.Enabled = False
                TBDate.Enabled = False
                TBBudget.Enabled = False
                DDLKind.Enabled = False
                CBUP.Enabled = False
            Else
                If DataGrid1.Items.Count > 0 Then
                    Show("請點選一筆資料。")
                Else
                    Show("無預算數資料可供新增。")
                End If
                ' With nothing selected, the form goes back to browse mode before leaving, so it
                ' is never left half unlocked.
                BtnSaveStatus()
                Exit Sub
            End If
        Else
            ' CBClear, when checked, keeps the previous entries as a template. Otherwise the
            ' fields are cleared and the date is set to today.
            If CBClear.Checked = False Then
                TextBoxClear()
                TBDate.Text = WDateToCDate(Date.Today)
            End If
            ' A new key is shown in LBBgtNo. BtnSave_Click later stores it as ViewState("PKNO").
            LBBgtNo.Text = GetSerialNo()
        End If
        ' BtnSave_Click reads this value to pick the save path.
        ViewState("strWorkStatus") = "add" '增加資料的工作流程
        If strShowType = "3" And DataList1.Items.Count > 0 Then '邏輯限制+動態鎖定...
            ' Runs before DataList1 is emptied below, while its rows still exist.
            LoadTmpBudget() '2006.06.09
        End If
        DataList1.DataSource = "" 'Clear
        DataList1.DataBind()
        Dim vStopYYYMM As String '結帳日期中年月
        ' The cutoff year and month come from the session's default year and month. If a session
        ' value is missing, Value & "" gives "" and Val("") gives 0, so 0 is passed.
        vStopYYYMM = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(Val(Session("default_Year") & ""), Val(Session("default_Month") & ""))
        ' When strModFlag is "2", the full department list is loaded with a "......" first item
        ' and strDefDepCode preselected. Otherwise DDLDep holds only the department of the
        ' session's default_UnitNo.
        If strModFlag = "2" Then
            SetItems(DDLDep, DB.DbSum.DAT.BaseCodeDT.GetDepCodeDT(vStopYYYMM), "......", Nothing, False, False)
            FindIdx(DDLDep.Items, strDefDepCode, False)
            SetItems(DDLWorkDep, DB.DbSum.DAT.BaseCodeDT.GetDepCodeDT(vStopYYYMM), "同經費單位", "", False, False)
        Else
            DDLDep.Items.Clear()
            SetItems(DDLDep, DB.DbSum.DAT.BaseCodeDT.GetDepCodeDT(, Session("default_UnitNo")), Nothing, Nothing, False, False)
            DDLWorkDep.Items.Clear()
            SetItems(DDLWorkDep, DB.DbSum.DAT.BaseCodeDT.GetDepCodeDT(vStopYYYMM), "同經費單位", "", False, False)
        End If
        SetItems(DDLAccKind, DB.BasicData.DAT.BasicDataDT.GetAccKindDT(), "......", Nothing, False, False)
        SetItems(DDLBgtSource, DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(, Session("default_Year"), , , 1), Nothing, Nothing, False, True)
        ' The year list has to be filled before DDLBiz, because DDLBiz is queried with the
        ' selected year and department.
        LoadDDLOulYearData(0)
        SetItems(DDLBiz, DB.LSBAct.DAT.BaseCodeDT.GetDepBizDT(, DDLOulYear.SelectedValue, , DDLDep.SelectedValue, vStopYYYMM), "......", Nothing, False, True)
        LoadDDLPlanData()
        LoadDDLOulData()
        ' An unchecked and locked CBAccount goes with every new entry unless strModFlag is "2",
        ' which forces it checked.
        If CBAccount.Enabled = False Then CBAccount.Checked = False
        If strModFlag = "2" Then CBAccount.Checked = True
    End Sub

    'Handles BtnEdit.Click
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        If DataGrid1.Items.Count > 0 Then
            ' Editing needs a row on the current grid page. A checked CBAccount blocks editing
            ' unless strModFlag is "2".
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                Show("請點選一筆資料。")
            ElseIf CBAccount.Checked = True And strModFlag <> "2" Then '已審核的資料無法修改
                Show("此筆資料已由會計室審核，固無法修改")
            Else
                ' The mode is set before BtnAddStatus, matching what BtnSave_Click will test.
                ViewState("strWorkStatus") = "edit" '資料的工作流程 '2006.06.14
                BtnAddStatus()
                ' This is the same locked-header, detail-only layout that BtnAdd_Click uses for
                ' this mode.
                If strFunType = "0" And strShowType = "3" Then '零基預算分配作業 且 顯示內容為年度項下預算數分析
                    BtnMonthTotalUp.Disabled = True
                    BtnAddDetail.Enabled = True
                    DDLPlan.Enabled = False
                    DDLDep.Enabled = False
                    DDLOutlay.Enabled = False
                    TBDate.Enabled = False
                    TBBudget.Enabled = False
                    DDLKind.Enabled = False
                    CBUP.Enabled = False
                Else '會計月報 
                    ' In the other modes the dropdowns are refilled. The year loader gets the year
                    ' currently selected, where adding passes 0.
                    LoadTmpBudget() '2006.06.09

                    Dim vStopYYYMM As String '結帳日期中年月
                    vStopYYYMM = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(Val(Session("default_Year") & ""), Val(Session("default_Month") & ""))
                    If strModFlag = "2" Then
                        SetItems(DDLDep, DB.DbSum.DAT.BaseCodeDT.GetDepCodeDT(vStopYYYMM), "......", Nothing, False, False)
                        FindIdx(DDLDep.Items, Session("Default_UnitNo"), False)
                        SetItems(DDLWorkDep, DB.DbSum.DAT.BaseCodeDT.GetDepCodeDT(vStopYYYMM), "同經費單位", "", False, False)
                    Else
                        DDLDep.Items.Clear()
                        SetItems(DDLDep, DB.DbSum.DAT.BaseCodeDT.GetDepCodeDT(, strDefDepCode), Nothing, Nothing, False, False)
                        SetItems(DDLWorkDep, DB.DbSum.DAT.BaseCodeDT.GetDepCodeDT(vStopYYYMM), "同經費單位", "", False, False)
                    End If

                    SetItems(DDLBgtSource, DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(, Session("default_Year"), , , 1), Nothing, Nothing, False, True)
                    SetItems(DDLAccKind, DB.BasicData.DAT.BasicDataDT.GetAccKindDT(), "......", Nothing, False, False)
                    LoadDDLOulYearData(Val(DDLOulYear.SelectedValue))
                    SetItems(DDLBiz, DB.LSBAct.DAT.BaseCodeDT.GetDepBizDT(, DDLOulYear.SelectedValue, , DDLDep.SelectedValue, vStopYYYMM), "......", Nothing, False, True)
                    LoadDDLPlanData()
                    LoadDDLOulData()

                End If
            End If
        Else
            Show("請點選一筆資料。")
        End If
    End Sub
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' Clearing strAddFinish and returning to browse mode discards the edit. The selected grid
        ' row is then shown again, or the fields are blanked when the grid is empty.
        ViewState("strWorkStatus") = "cancel"
        ViewState("strAddFinish") = Nothing
        BtnSaveStatus()
        If DataGrid1.Items.Count > 0 Then
            DataGrid1_SelectedIndexChanged(DataGrid1, Nothing)
        Else
            TextBoxClear()
            DataList1.DataSource = ""
            DataList1.DataBind()
        End If
    End Sub
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim msg As String
        ' CheckAllInputData returns "Y" when the input passes; any other value is a message to
        ' show the user.
        msg = CheckAllInputData()
        If msg = "Y" Then
            If ViewState("strWorkStatus") = "edit" Then
                ' A result of "N" leaves the form in editing mode so the user can correct it.
                If UpdateEditData() = "N" Then Exit Sub
            ElseIf ViewState("strWorkStatus") = "add" Then
                ' An add in the zero-base monthly mode only changes an existing record, so it is
                ' saved through UpdateEditData.
                If strFunType = "0" And strShowType = "3" Then
                    If UpdateEditData() = "N" Then Exit Sub
                Else '新增資料
                    If UpdateAddData() = "N" Then Exit Sub
                    ViewState("PKNO") = Trim(LBBgtNo.Text)
                    ' After a true insert, the first grid row is selected.
                    DataGrid1.SelectedIndex = 0
                End If
            End If
            Show("存檔成功!")
            ' The grid is reloaded and rebound before the state switch, and the fields are
            ' refreshed from the selection last.
            LoadDataSet()
            DataGrid1.DataBind()
            BtnSaveStatus()
            ViewState("strWorkStatus") = "save"
            DataGrid1_SelectedIndexChanged(DataGrid1, Nothing)
        Else
            Show(msg)
        End If
    End Sub
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
                If CBAccount.Checked = True And strModFlag <> "2" Then  '已審核的資料無法刪除
                    Show("此筆資料已由會計室審核，固無法刪除")
                Else
                    UpdateDeleteData()
                    ViewState("strWorkStatus") = "Delete"
                    ' If the only row on a later page is deleted, the grid moves back one page so
                    ' it does not land on an empty page.
                    If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                        DataGrid1.CurrentPageIndex -= 1
                    End If
                    LoadDataSet()
                    ' The previous row is selected and the index is kept in range. For example,
                    ' deleting row 3 selects row 2, and deleting row 0 gives -1, which is reset to
                    ' 0. An empty grid selects -1.
                    If DataGrid1.Items.Count > 0 Then
                        DataGrid1.SelectedIndex -= 1
                        If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex >= DataGrid1.Items.Count Then
                            DataGrid1.SelectedIndex = 0
                        End If
                    Else
                        DataGrid1.SelectedIndex = -1
                    End If
                    DataGrid1_SelectedIndexChanged(DataGrid1, Nothing)
                End If
            Else
                Show("請點選一筆資料刪除。")
            End If
        Else
            Show("無資料可刪除")
        End If
    End Sub

    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' A search starts on the first page with the first row selected.
        DataGrid1.SelectedIndex = 0
        DataGrid1.CurrentPageIndex = 0
        LoadDataSet()
        ViewState("strWorkStatus") = "search"
    End Sub
    ''' <summary>
    ''' Opens the chosen report in a new browser window through a script written into the response.
    ''' Format(CInt("1"), "0#") gives "01", so report 1 opens Tab_01_P.aspx. Report 1 sends bkind=2,
    ''' reports 2, 3 and 9 send bkind=3, and report 3 also adds strPrintKindFlag=1. Any other report
    ''' value does nothing.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Dim strRptUrl As String
        Dim vrpt As String
        Dim vpassKind As String
        vrpt = DDLRpt.SelectedValue
        vpassKind = DDLPassKind.SelectedValue
        If vrpt = "1" Then
            strRptUrl = "../Reports/OpenReport.aspx?_src=Tab_" & Format(CInt(vrpt), "0#") & "_P.aspx&bkind=2&bPass=" & vpassKind & "&byear=" & Session("default_Year") & "&bDep=" & DDLDep.SelectedValue
            Response.Write("<SCRIPT Language='JavaScript'>window.open('" & strRptUrl & "','Print','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no')</SCRIPT>")
        ElseIf DDLRpt.SelectedValue = "2" Then
            strRptUrl = "../Reports/OpenReport.aspx?_src=Tab_" & Format(CInt(vrpt), "0#") & "_P.aspx&bkind=3&bPass=" & vpassKind & "&byear=" & Session("default_Year") & "&bDep=" & DDLDep.SelectedValue
            Response.Write("<SCRIPT Language='JavaScript'>window.open('" & strRptUrl & "','Print','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no')</SCRIPT>")
        ElseIf DDLRpt.SelectedValue = "3" Then
            strRptUrl = "../Reports/OpenReport.aspx?_src=Tab_" & Format(CInt(vrpt), "0#") & "_P.aspx&bkind=3&bPass=" & vpassKind & "&byear=" & Session("default_Year") & "&bDep=" & DDLDep.SelectedValue & "&strPrintKindFlag=1"
            Response.Write("<SCRIPT Language='JavaScript'>window.open('" & strRptUrl & "','Print','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no')</SCRIPT>")
        ElseIf DDLRpt.SelectedValue = "9" Then
            strRptUrl = "../Reports/OpenReport.aspx?_src=Tab_" & Format(CInt(vrpt), "0#") & "_P.aspx&bkind=3&bPass=" & vpassKind & "&byear=" & Session("default_Year") & "&bDep=" & DDLDep.SelectedValue
            Response.Write("<SCRIPT Language='JavaScript'>window.open('" & strRptUrl & "','Print','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no')</SCRIPT>")
        End If
    End Sub

#Region " Web 表單設計工具產生的程式碼 "

    '注意:  下列預留位置宣告為 Web 表單設計工具所需要的。
    '        請勿刪除或移動它。
    '所要求的設計工具支援,請勿使用程式碼編輯器進行修改。

    '注意:  下列預留位置宣告為 Web 表單設計工具所需要的。
    '        請勿刪除或移動它。


#End Region

End Class
