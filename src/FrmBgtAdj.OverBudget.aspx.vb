' Code-behind part of the budget-adjustment page that writes budget and monthly-budget rows and
' checks a saved adjustment against budget limits. Three helpers share one SqlCommand passed in by
' the caller: two delete the bgtMonth and bgtBudget rows for the budget number in LBBudgetNo and
' the selected year, and one re-inserts month rows from the DataTables kept in ViewState.
' CheckOverBudgetAfterSave runs inside the caller's connection and transaction. It first
' optionally checks each account combination through CheckBudget, then checks that net transfers
' for each plan and outlay code stay within 20% of the original budget, and throws with the
' collected messages. The rest is shared page helpers: row dropdown handlers, the ShowBudget1 link
' builder and button enabling.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.BasicData.DAT
Imports DB.Budget.DAT
Imports DB.SystemData.DAT
Imports DB.BaseSql.DAT
Imports DB.LSBAct.DAT
Imports DB.DbSum.DAT
Imports DB.Base.BIZ

Partial Public Class FrmBgtAdj
    Inherits System.Web.UI.Page

#Region "更新資料庫"


    ''' <summary>
    ''' Deletes every bgtBudget row for the budget number shown in LBBudgetNo and one year: the year
    ''' comes from cell 1 of the selected DataGrid1 row, or intDefYear when the grid is empty.
    ''' </summary>
    Private Sub UpdateDeletegbgtBudget(ByVal parSqlCm As SqlCommand,
                    Optional ByVal parYear As Integer = 0,
                    Optional ByVal parBgtNo As String = Nothing,
                    Optional ByVal parBgsNo As Integer = 0)

        ' The passed command may still hold parameters from an earlier statement on it; clearing
        ' them stops a duplicate parameter name from being added below.
        If parSqlCm.Parameters.Count > 0 Then parSqlCm.Parameters.Clear()

        With parSqlCm
            .CommandText = " Delete From  bgtBudget   "
            .CommandText += " Where bgsNo=@parBgsNo and bgtYear =@parbgtYear "
            With .Parameters
                .Add(New SqlParameter("@parBgsNo", SqlDbType.Int))
                .Add(New SqlParameter("@parbgtYear", SqlDbType.SmallInt))
            End With
            ' The label text is bound to an Int parameter, so it is converted when the command
            ' runs and a non-numeric label makes ExecuteNonQuery fail.
            .Parameters("@parbgsNo").Value = LBBudgetNo.Text
            If DataGrid1.Items.Count > 0 Then
                .Parameters("@parbgtYear").Value = Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text)
            Else
                .Parameters("@parbgtYear").Value = intDefYear
            End If
            .ExecuteNonQuery()
        End With
    End Sub
    ''' <summary>
    ''' Inserts the month rows held in ViewState("MonthDT") for each budget row in
    ''' ViewState("BudgetDT"), matching on year and budget number; both tables are late-bound, so
    ''' this relies on Option Strict being off.
    ''' </summary>
    Private Sub UpdateAddgbgtMonth(ByVal parSqlCm As SqlCommand,
                            Optional ByVal parYear As Integer = 0,
                            Optional ByVal parBgtNo As String = Nothing)

        If parSqlCm.Parameters.Count > 0 Then parSqlCm.Parameters.Clear()

        With parSqlCm
            .CommandText = " Insert Into bgtMonth ( bgtYear, bgtNo, bgtmMonth, bgtmMoney) " & _
                                 "Values (@parbgtYear, @parbgtNo, @parbgtmMonth, @parbgtmMoney) "

            With .Parameters
                .Add(New SqlParameter("@parbgtYear", SqlDbType.SmallInt))
                .Add(New SqlParameter("@parbgtNo", SqlDbType.Int))
                .Add(New SqlParameter("@parbgtmMonth", SqlDbType.SmallInt))
                .Add(New SqlParameter("@parbgtmMoney", SqlDbType.Money))
            End With

            Dim k As Integer
            Dim m As Integer
            For k = 0 To ViewState("BudgetDT").Rows.Count - 1
                ' For example, a budget row with year 112 and number 5 gives the filter "bgtYear =
                ' 112 And bgtNo =5", so only that budget's months are inserted; the filter stays
                ' set on MonthDT's default view after the method returns.
                ViewState("MonthDT").DefaultView.RowFilter = " bgtYear = " & ViewState("BudgetDT").Rows(k)("bgtYear") & "  And bgtNo =" & ViewState("BudgetDT").Rows(k)("bgtNo") & "  "
                For m = 0 To ViewState("MonthDT").DefaultView.Count - 1
                    .Parameters("@parbgtYear").Value = ViewState("MonthDT").DefaultView.Item(m)("bgtYear")
                    .Parameters("@parbgtNo").Value = ViewState("MonthDT").DefaultView.Item(m)("bgtNo")
                    .Parameters("@parbgtmMonth").Value = ViewState("MonthDT").DefaultView.Item(m)("bgtmMonth")
                    .Parameters("@parbgtmMoney").Value = ViewState("MonthDT").DefaultView.Item(m)("bgtmMoney")
                    ' One INSERT runs per month row, reusing the same four parameters with new
                    ' values each pass.
                    .ExecuteNonQuery()
                Next
            Next
        End With

    End Sub
    ''' <summary>
    ''' Removes the month rows belonging to the budgets that UpdateDeletegbgtBudget removes; it
    ''' finds them through the join on bgtBudget, so it must run before the bgtBudget rows for the
    ''' same bgsNo and year are deleted, or it matches nothing.
    ''' </summary>
    Private Sub UpdateDeletegbgtMonth(ByVal parSqlCm As SqlCommand,
                                      Optional ByVal parYear As Integer = 0,
                                      Optional ByVal parNo As String = Nothing)

        If parSqlCm.Parameters.Count > 0 Then parSqlCm.Parameters.Clear()

        With parSqlCm
            .CommandText = " DELETE bgtMonth FROM bgtMonth M  " & _
                            " INNER JOIN bgtBudget B ON B.bgtYear = M.bgtYear AND B.bgtNo = M.bgtNo  " & _
                            " WHERE B.bgsNo = @parBgsNo And B.bgtYear =@parBgtyear"
            With .Parameters
                .Add(New SqlParameter("@parbgtYear", SqlDbType.SmallInt))
                .Add(New SqlParameter("@parBgsNo", SqlDbType.Int))
            End With
            If DataGrid1.Items.Count > 0 Then
                .Parameters("@parbgtYear").Value = Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text)
            Else
                .Parameters("@parbgtYear").Value = intDefYear
            End If

            .Parameters("@parBgsNo").Value = LBBudgetNo.Text
            .ExecuteNonQuery()
        End With

    End Sub


    '檢察開發結束是否超支,有警告訊息
    Private Sub CheckOverBudgetAfterSave(ByVal parDT As DataTable, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction)
        Dim i, c, j As Integer
        Dim strOPBgtKind As String  '代表計算原預算的Script
        Dim dtBgtType As DataTable '類別：0=原預算，3=預備金,4=流用流出(流用流入)  
        Dim dtBudget As DataTable
        Dim OriBudget As Double
        Dim PlusBudget As Double
        Dim ThanYearBudget As Double '原預算
        Dim ThanYearOut As Double '跨用途流用金額
        Dim ThanYearIn As Double '流入金額
        Dim ThanYearInOut As Double '流入流出金額
        Dim BudAndPlus1 As Double
        Dim BudAndPlus2 As Double

        '把中文名稱改字碼
        For i = 0 To parDT.Rows.Count - 1
            ' Keeps only the first two characters of the outlay code, so a value such as "05 name"
            ' becomes "05" before rows are grouped and passed to the checks.
            parDT.Rows(i)("bgtOutlayCode") = Left(parDT.Rows(i)("bgtOutlayCode") & "", 2)
            ' Null or empty key columns are set to "" (or 0 for the outlay year) so that
            ' SelectDistinct puts them in one group and the later "& """ conversions give
            ' consistent values.
            If parDT.Rows(i)("bgtDepCode") & "" = "" Then parDT.Rows(i)("bgtDepCode") = ""
            If parDT.Rows(i)("bgtWorkUnitNo") & "" = "" Then parDT.Rows(i)("bgtWorkUnitNo") = ""
            If parDT.Rows(i)("bgtBgtSourceCode") & "" = "" Then parDT.Rows(i)("bgtBgtSourceCode") = ""
            If parDT.Rows(i)("bgtAccKind") & "" = "" Then parDT.Rows(i)("bgtAccKind") = ""
            If Val(parDT.Rows(i)("bgtOutlayYear") & "") = 0 Then parDT.Rows(i)("bgtOutlayYear") = 0
            If parDT.Rows(i)("bgtBizCode") & "" = "" Then parDT.Rows(i)("bgtBizCode") = ""
            If parDT.Rows(i)("bgtPlanCode") & "" = "" Then parDT.Rows(i)("bgtPlanCode") = ""
            If parDT.Rows(i)("bgtOutlayCode") & "" = "" Then parDT.Rows(i)("bgtOutlayCode") = ""
        Next

        Dim objDataHelper As New DataSetHelper
        Dim dtAccBudgetPlanCode As DataTable
        Dim CheckOverMsg As String = ""
        Dim tmCheckOverMsg As String = ""

        Dim strCheckBudgetSetting As String = System.Configuration.ConfigurationSettings.AppSettings("CheckOverBudget") & ""

        '----出納移動審查採資料層---檢查超額 begin
        If strCheckBudgetSetting & "" = "1" Then
            ' One row per distinct combination of the eight key columns, so each account
            ' combination is checked once no matter how many adjustment rows share it.
            dtBudget = objDataHelper.SelectDistinct(parDT, "bgtDepCode", "bgtWorkUnitNo", "bgtBgtSourceCode", "bgtAccKind", "bgtOutlayYear", "bgtBizCode", "bgtPlanCode", "bgtOutlayCode")

            For c = 0 To dtBudget.Rows.Count - 1
                ' Passes the open connection and transaction so the check runs within the save; a
                ' non-empty return is an over-budget message for that combination.
                tmCheckOverMsg = CheckBudget.FrieActCheckOverVisaBudget(
                    Nothing, TBDate.Text, -1, Date.Today.Month, intDefYear,
                    Nothing, dtBudget.Rows(c)("bgtPlanCode") & "", Val(dtBudget.Rows(c)("bgtOutlayYear") & ""), dtBudget.Rows(c)("bgtOutlayCode") & "",
                    dtBudget.Rows(c)("bgtBizCode") & "", dtBudget.Rows(c)("bgtBgtSourceCode") & "", dtBudget.Rows(c)("bgtAccKind") & "", dtBudget.Rows(c)("bgtDepCode") & "", dtBudget.Rows(c)("bgtWorkUnitNo") & "",
                    0, False, False, parSqlCn,
                    Nothing, Nothing, 0, parSqlTrans
                   )

                If tmCheckOverMsg <> "" Then CheckOverMsg = CheckOverMsg & tmCheckOverMsg & vbCrLf
            Next c
            If CheckOverMsg & "" <> "" Then
                Dim strOverBudgetSaveFlag As String = System.Configuration.ConfigurationSettings.AppSettings("OverBudgetSaveFlag") & ""
                ' With OverBudgetSaveFlag set to "1" the messages are only shown to the user and
                ' cleared, so they do not reach the exception thrown at the end; otherwise they
                ' are carried into it.
                If strOverBudgetSaveFlag = "1" Then
                    Call ToolsFun.WebMsgFun.Show(CheckOverMsg)
                    CheckOverMsg = ""
                End If
            End If
        End If
        '----出納移動審查採資料層---檢查超額 end

        For i = 0 To parDT.Rows.Count - 1
            ' Plan codes are cut to five characters, for example "12345-01" becomes "12345", so
            ' the transfer check below works on the plan as a whole.
            parDT.Rows(i)("bgtPlanCode") = Left(parDT.Rows(i)("bgtPlanCode") & "", 5)
        Next


        dtAccBudgetPlanCode = objDataHelper.SelectDistinct(parDT, "bgtBgtSourceCode", "bgtAccKind", "bgtOutlayYear", "bgtPlanCode", "bgtOutlayCode")


        ' Select list handed to GetBudgetDT. The bgtKind '4' (transfer) columns give the net sum,
        ' the positive part and the negative part; for example rows of +300 and -100 give 200, 300
        ' and -100.
        strOPBgtKind = "     IsNull(SUM(CASE WHEN bgtBgtSourceCode IN ('0','3','4','7','10','80','90')" &
                            "  AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END), 0) AS 原預算  " & vbCrLf &
                       "   , IsNull(SUM(CASE WHEN bgtBgtSourceCode " &
                            " IN ('0','3','4','7','10','80','90')" &
                            "  AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END), 0) as 預備金或追加減預算金額  " & vbCrLf &
                       "   , IsNull(SUM(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END),0)  as 流入流出金額    " & vbCrLf &
                        "   , IsNull(SUM(CASE WHEN bgtKind='4' And IsNull(bgtMoney,0) > 0 THEN bgtMoney ELSE 0 END),0) As 流入金額  " & vbCrLf &
                        "   , IsNull(SUM(CASE WHEN bgtKind='4' And IsNull(bgtMoney,0) < 0 THEN bgtMoney ELSE 0 END),0) As 流出金額  " & vbCrLf

        ' 分配數 is a constant 0 here, so PlusBudget is always 0.
        strOPBgtKind &= "   , 0 AS 分配數  " & vbCrLf

        OriBudget = 0 : PlusBudget = 0 : ThanYearBudget = 0 : ThanYearOut = 0 : ThanYearIn = 0 : ThanYearInOut = 0
        For j = 0 To dtAccBudgetPlanCode.Rows.Count - 1
            dtBgtType = ReportFun.GetBudgetDT(parSqlTrans, TBDate.Text, Nothing, -1, -1, intDefYear, Nothing,
            Val(dtAccBudgetPlanCode.Rows(j)("bgtOutlayYear") & ""),
            dtAccBudgetPlanCode.Rows(j)("bgtBgtSourceCode") & "",
            dtAccBudgetPlanCode.Rows(j)("bgtAccKind") & "", Nothing, Nothing, Nothing,
            dtAccBudgetPlanCode.Rows(j)("bgtPlanCode") & "",
            dtAccBudgetPlanCode.Rows(j)("bgtOutlayCode") & "",
            strOPBgtKind, False, Nothing, Nothing, Nothing, 0, 0, 0, 0, parSqlCn)

            ' When no summary row comes back for a combination, no transfer check is made for it.
            If dtBgtType.Rows.Count > 0 Then
                OriBudget = Val(dtBgtType.Rows(0)("原預算") & "") + Val(dtBgtType.Rows(0)("預備金或追加減預算金額") & "") + Val(dtBgtType.Rows(0)("流入流出金額") & "")
                PlusBudget = Val(dtBgtType.Rows(0)("分配數") & "")
                ThanYearBudget = Val(dtBgtType.Rows(0)("原預算") & "")
                ThanYearOut = Val(dtBgtType.Rows(0)("流出金額") & "")
                ThanYearIn = Val(dtBgtType.Rows(0)("流入金額") & "")
                ThanYearInOut = Val(dtBgtType.Rows(0)("流入流出金額") & "")
                ' The limit is 20% of the original budget: with 原預算 = 1,000,000 the limit is
                ' 200,000.
                BudAndPlus1 = ThanYearBudget * 20 / 100
                BudAndPlus2 = ThanYearBudget * 20 / 100
                If ThanYearInOut >= 0 Then
                    ' A net inflow above the limit adds a message; for example, 250,000 against a
                    ' limit of 200,000.
                    If ThanYearInOut > BudAndPlus2 Then
                        CheckOverMsg &= "計畫代碼：" & dtAccBudgetPlanCode.Rows(j)("bgtPlanCode") & "用途別：" & dtAccBudgetPlanCode.Rows(j)("bgtOutlayCode") & "：淨流入總金額($" & Format(ThanYearInOut, "#,0") & ")已超過原預算的20%($" & Format(BudAndPlus2, "#,0") & ")" & vbCrLf & vbCrLf
                    End If
                End If
                If ThanYearInOut < 0 Then
                    ' A net outflow is negative, so it is negated before comparing; -300,000
                    ' becomes 300,000, which is above a 200,000 limit and adds a message.
                    If ThanYearInOut * -1 > BudAndPlus1 Then
                        CheckOverMsg &= "計畫代碼：" & dtAccBudgetPlanCode.Rows(j)("bgtPlanCode") & "用途別：" & dtAccBudgetPlanCode.Rows(j)("bgtOutlayCode") & "：淨流出總金額($" & Format(ThanYearInOut, "#,0") & ")已超過原預算的30%" & Format(BudAndPlus1, "#,0") & ")" & vbCrLf & vbCrLf
                    End If
                End If

            End If
        Next
        ' In VB a string compared with Nothing is treated as "", so this throws whenever any
        ' message was collected; the exception goes to the caller, which owns parSqlTrans.
        If CheckOverMsg <> Nothing Then
            Throw New Exception(CheckOverMsg)
        End If
    End Sub

    '-------------------------------------
    '----DDL的改變（有跟DG2的值下關聯）

    Public Sub DDLdgPlan_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' When a row's plan dropdown changes, the current grid-row entries and then the data-list
        ' entries are saved, in that order.
        SaveGrid2Data()
        SaveDataListData()
    End Sub

    ''' <summary>
    ''' Same two saves, in the same order, when a row's budget-department dropdown changes.
    ''' </summary>
    Public Sub DDLdgBgtDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SaveGrid2Data()
        SaveDataListData()
    End Sub
#End Region

#Region "共用程式"


    '---更換SHOWBUDGET的路徑
    Private Sub showPath(ByVal parIndex As Integer)
        ' Builds the query string for the ShowBudget1 link from the dropdowns in row parIndex of
        ' DataGrid2 plus DDLbgtSource and stores the result in strShowPath; parIndex must be a
        ' valid row index when the grid has rows.
        Dim strshowbudget As String = ""

        If DataGrid2.Items.Count > 0 Then
            With DataGrid2
                'part1 這些情況不須放入下面的路徑 1)分支機構=機構 2)分支機構為空
                If (CType(.Items(parIndex).FindControl("DDLdgBgtDepName"), DropDownList).SelectedValue & "" = _
                     CType(.Items(parIndex).FindControl("DDLdgUseDepName"), DropDownList).SelectedValue & "") Or _
                     CType(.Items(parIndex).FindControl("DDLdgUseDepName"), DropDownList).SelectedValue & "" = "" Then

                    strshowbudget &= "myAccKind=" & CType(.Items(parIndex).FindControl("DDLdgKind"), DropDownList).SelectedValue & _
                                     "&mybgtSource=" & DDLBgtSource.SelectedValue & _
                                     "&myBiz=" & CType(.Items(parIndex).FindControl("DDLdgWorkUnitName"), DropDownList).SelectedValue & _
                                     "&myPlan=" & CType(.Items(parIndex).FindControl("DDLdgPlanName"), DropDownList).SelectedValue & _
                                     "&myOul=" & CType(.Items(parIndex).FindControl("DDLdgOulName"), DropDownList).SelectedValue & _
                                     "&myBgtDep=" & CType(.Items(parIndex).FindControl("DDLdgBgtDepName"), DropDownList).SelectedValue
                Else 'part2 以上的情況，不放入分支機構的值
                    strshowbudget &= "myAccKind=" & CType(.Items(parIndex).FindControl("DDLdgKind"), DropDownList).SelectedValue & _
                                      "&mybgtSource=" & DDLBgtSource.SelectedValue & _
                                      "&myBiz=" & CType(.Items(parIndex).FindControl("DDLdgWorkUnitName"), DropDownList).SelectedValue & _
                                      "&myPlan=" & CType(.Items(parIndex).FindControl("DDLdgPlanName"), DropDownList).SelectedValue & _
                                      "&myOul=" & CType(.Items(parIndex).FindControl("DDLdgOulName"), DropDownList).SelectedValue & _
                                      "&myBgtDep=" & CType(.Items(parIndex).FindControl("DDLdgBgtDepName"), DropDownList).SelectedValue

                End If

            End With

        Else
            ' With no rows in DataGrid2 the link is the bare page address with an empty query
            ' string.
            strshowbudget = ""
        End If

        strShowPath = "../UI.ActSum.WEB/ShowBudget1.aspx?" & strshowbudget

    End Sub
    Private Function CheckBgt() As String
    End Function


    ''' <summary>
    ''' Only ever disables BtnEdit and BtnDelete and never enables them.
    ''' </summary>
    Private Sub CheckBtnStatus()
        ' For user levels above 2, a selected DataGrid1 row whose cell 0 holds 1 locks editing and
        ' deleting.
        If strDefUserLevel > 2 Then
            If DataGrid1.Items.Count > 0 Then
                If DataGrid1.SelectedIndex < DataGrid1.Items.Count AndAlso DataGrid1.SelectedIndex > -1 Then
                    If Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text) = 1 Then
                        BtnDelete.Enabled = False
                        BtnEdit.Enabled = False
                    End If
                End If
            End If
        End If

        ' With no rows to act on, both buttons are disabled for every user level.
        If DataGrid1.Items.Count = 0 Then
            BtnEdit.Enabled = False
            BtnDelete.Enabled = False
        End If
    End Sub
#End Region
End Class
