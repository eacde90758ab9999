' Validates, saves and deletes one budget adjustment, whose header is a bgtBudgetSet row and whose
' detail rows are edited in DataGrid2. CheckAllInputData and CheckAllInputDataV1 read each grid
' row's dropdowns and amount box and return "OK" or a message. UpdateEditData and UpdateDeleteData
' each open one connection and transaction. They read the stored bgtBudget rows with GetOldData
' before changing anything, then run the header statement and the month and detail helpers on the
' same command. Next CollectData appends the grid's rows to that snapshot and
' CheckOverBudgetAfterSave checks it before commit. Both need a selected DataGrid1 row, because
' its cells 1 and 2 supply the year and number keys.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports InformationSecurityDefenseFramework20
Imports MyDBTools
Imports DB.Budget.DAT
Imports ToolsFun
Partial Public Class FrmBgtAdj
    Inherits System.Web.UI.Page




    'DataGrid2的結構為，1：用途別，2：使用單位，3：本數計畫，4：經費門，5：單位名稱，6：金額，7：編列單位，8：業務計畫
    Private Function CollectData(Optional ByVal parDT As DataTable = Nothing) As DataTable
        ' Adds one new DataRow per DataGrid2 item to parDT and returns it. Without a table it
        ' first fetches bgtBudget with the filter 1=2, which gives the columns but no rows. When
        ' given GetOldData's table, the new rows follow the old ones; only old rows carry
        ' OldDataFlag '1', because the new rows never set it.
        Dim DRow As DataRow
        Dim DDLObj As DropDownList
        Dim tbObject As TextBox
        Dim StrSql As String
        If parDT Is Nothing Then
            StrSql = "Select * From bgtBudget Where 1=2"
            parDT = MsDbFun.GetDbTable(StrSql, Nothing, Nothing, Nothing, -1)
        End If
        For i As Integer = 0 To DataGrid2.Items.Count - 1

            DRow = parDT.NewRow

            ' Each lookup is guarded, so a grid row that lacks a control just leaves that column
            ' unset.
            DDLObj = CType(DataGrid2.Items(i).FindControl("DDLdgKind"), DropDownList)
            If Not DDLObj Is Nothing Then
                DRow.Item("bgtAccKind") = DDLObj.SelectedValue
            End If

            DDLObj = CType(DataGrid2.Items(i).FindControl("DDLdgUseDepName"), DropDownList)
            If Not DDLObj Is Nothing Then
                DRow.Item("bgtWorkUnitNo") = DDLObj.SelectedValue
            End If

            DDLObj = CType(DataGrid2.Items(i).FindControl("DDLdgPlanName"), DropDownList)
            If Not DDLObj Is Nothing Then
                ' A "year:code" value is split so that, for example, "112:A1" stores year 112 and
                ' code A1. A value with no colon, or with one only at the start, is stored whole
                ' as the code. The plan, outlay and work-unit dropdowns can all write
                ' bgtOutlayYear, so the last one holding a colon wins.
                If DDLObj.SelectedValue.IndexOf(":") > 0 Then
                    DRow.Item("bgtOutlayYear") = DDLObj.SelectedValue.Split(":")(0)
                    DRow.Item("bgtPlanCode") = DDLObj.SelectedValue.Split(":")(1)
                Else
                    DRow.Item("bgtPlanCode") = DDLObj.SelectedValue
                End If
            End If

            DDLObj = CType(DataGrid2.Items(i).FindControl("DDLdgOulName"), DropDownList)
            If Not DDLObj Is Nothing Then
                If DDLObj.SelectedValue.IndexOf(":") > 0 Then
                    DRow.Item("bgtOutlayYear") = DDLObj.SelectedValue.Split(":")(0)
                    DRow.Item("bgtOutlayCode") = DDLObj.SelectedValue.Split(":")(1)
                Else
                    DRow.Item("bgtOutlayCode") = DDLObj.SelectedValue
                End If
            End If

            tbObject = CType(DataGrid2.Items(i).FindControl("TBdgMoney"), TextBox)
            If Not tbObject Is Nothing Then
                ' Thousands separators are removed before Val, so "-1,500" becomes -1500 and
                ' non-numeric text becomes 0.
                DRow.Item("bgtMoney") = Val(Replace(tbObject.Text, ",", ""))
            End If

            DDLObj = CType(DataGrid2.Items(i).FindControl("DDLdgBgtDepName"), DropDownList)
            If Not DDLObj Is Nothing Then
                DRow.Item("bgtDepCode") = DDLObj.SelectedValue
            End If

            DDLObj = CType(DataGrid2.Items(i).FindControl("DDLdgWorkUnitName"), DropDownList)
            If Not DDLObj Is Nothing Then
                If DDLObj.SelectedValue.IndexOf(":") > 0 Then
                    DRow.Item("bgtOutlayYear") = DDLObj.SelectedValue.Split(":")(0)
                    DRow.Item("bgtBizCode") = DDLObj.SelectedValue.Split(":")(1)
                Else
                    DRow.Item("bgtBizCode") = DDLObj.SelectedValue
                End If
            End If

            ' The budget source comes from the page-level dropdown, so every collected row gets
            ' the same value.
            DDLObj = CType(FindControl("DDLBgtSource"), DropDownList)
            If Not DDLObj Is Nothing Then
                DRow.Item("bgtBgtSourceCode") = DDLObj.SelectedValue
            End If

            parDT.Rows.Add(DRow)
        Next
        Return parDT
    End Function
    '取出原資料
    Private Function GetOldData(ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction) As DataTable
        Dim StrSql As String
        Dim ParameterCol As New MyDBTools.DBBaseTool.ParameterCollection
        Dim oldDt As DataTable

        ' The constant OldDataFlag column marks these rows as loaded from the database, which sets
        ' them apart from the rows CollectData appends later.
        StrSql = " Select *, '1' As OldDataFlag From bgtBudget" & _
                    " Where bgtYear=@parBgtYear And bgsNo=@parBgsNo "
        ' The key is the page's intDefYear plus the number in LBBudgetNo. An empty label gives
        ' Val("") = 0. The query runs on the caller's transaction, so calling it before the update
        ' statement captures the rows as they were.
        ParameterCol.Add(DBSQLTool.GetSqlParameter("@parBgtYear", intDefYear, SqlDbType.SmallInt))
        ParameterCol.Add(DBSQLTool.GetSqlParameter("@parBgsNo", Val(LBBudgetNo.Text & ""), SqlDbType.Int))
        oldDt = DBSQLTool.GetDBTable(StrSql, ParameterCol, parSqlCn, parSqlTrans)
        Return oldDt
    End Function
    ''' <summary>
    ''' Returns "OK" or the message text. The transfer rules read items 0 and 1 directly and compare
    ''' each row with the other one, so the grid is expected to hold at least two rows.
    ''' </summary>
    Private Function CheckAllInputData()
        Dim strMsg As String = ""
        Dim strKind As String = ""
        Dim strOut As String = ""
        Dim CheckFlag As Boolean = False
        Dim i As Integer, j As Integer
        Dim dblMonthTotal As Double
        Dim total As Double
        If DataGrid2.Items.Count > 0 Then
            For i = 0 To DataGrid2.Items.Count - 1

                If CType(DataGrid2.Items(i).FindControl("DDLdgOulName"), DropDownList).SelectedValue <> "" Then
                    ' The code part after the colon is classified by its first two characters. A
                    ' row whose code starts with 01 adds the message that personnel costs cannot
                    ' be transferred.
                    If Left(CType(DataGrid2.Items(i).FindControl("DDLdgOulName"), DropDownList).SelectedValue.Split(":")(1), 2) = "01" Then
                        strMsg = strMsg & "人事費不得流用。" & vbCrLf
                    End If
                    If CType(DataGrid2.Items(i).FindControl("DDLdgOulName"), DropDownList).SelectedValue <> "" Then
                        strOut = CType(DataGrid2.Items(i).FindControl("DDLdgOulName"), DropDownList).SelectedValue
                        ' When a row whose code starts with 03 has a negative amount (money
                        ' flowing out), the other row's outlay and kind are checked instead. For
                        ' example, row 0 at -500 with code 03xx and row 1 with code 02xx adds the
                        ' equipment-outflow message. Codes 01 or 02, or 04 with kind "1", trigger
                        ' it.
                        If Left(strOut.Split(":")(1), 2) = "03" And Val(Replace(CType(DataGrid2.Items(i).FindControl("TBdgMoney"), TextBox).Text, ",", "")) < 0 Then
                            If i = 0 Then
                                strOut = CType(DataGrid2.Items(1).FindControl("DDLdgOulName"), DropDownList).SelectedValue
                                strKind = CType(DataGrid2.Items(1).FindControl("DDLdgKind"), DropDownList).SelectedValue
                            ElseIf i = 1 Then
                                strOut = CType(DataGrid2.Items(0).FindControl("DDLdgOulName"), DropDownList).SelectedValue
                                strKind = CType(DataGrid2.Items(0).FindControl("DDLdgKind"), DropDownList).SelectedValue
                            End If
                            If strOut <> "" Then
                                If Left(strOut.Split(":")(1), 2) = "01" OrElse Left(strOut.Split(":")(1), 2) = "02" OrElse (strKind = "1" AndAlso Left(strOut.Split(":")(1), 2) = "04") Then
                                    strMsg = strMsg & "設備費不得流出。" & vbCrLf
                                End If
                            End If

                        End If

                    End If

                End If

                ' A kind "2" row with a negative amount, paired with a kind "1" row with a
                ' positive amount, adds the message that capital funds cannot flow to current
                ' funds.
                If CType(DataGrid2.Items(i).FindControl("DDLdgKind"), DropDownList).SelectedValue = "2" And Val(Replace(CType(DataGrid2.Items(i).FindControl("TBdgMoney"), TextBox).Text, ",", "")) < 0 Then
                    If i = 0 Then
                        If CType(DataGrid2.Items(1).FindControl("DDLdgKind"), DropDownList).SelectedValue = "1" And Val(Replace(CType(DataGrid2.Items(1).FindControl("TBdgMoney"), TextBox).Text, ",", "")) > 0 Then
                            strMsg = strMsg & "資本門不得流出到經常門。" & vbCrLf
                        End If
                    ElseIf i = 1 Then
                        If CType(DataGrid2.Items(0).FindControl("DDLdgKind"), DropDownList).SelectedValue = "1" And Val(Replace(CType(DataGrid2.Items(0).FindControl("TBdgMoney"), TextBox).Text, ",", "")) > 0 Then
                            strMsg = strMsg & "資本門不得流出到經常門。" & vbCrLf
                        End If
                    End If
                End If
            Next
            ' Plans are compared on the first five characters of the part after any colon.
            ' "112:ABCDE01" and "112:ABCDE02" both reduce to "ABCDE" and pass.
            Dim wkplan1 As String = CType(DataGrid2.Items(0).FindControl("DDLdgPlanName"), DropDownList).SelectedValue
            Dim wkplan2 As String = CType(DataGrid2.Items(1).FindControl("DDLdgPlanName"), DropDownList).SelectedValue
            If wkplan1.IndexOf(":") >= 0 Then
                wkplan1 = wkplan1.Split(":")(1)
            End If
            If wkplan2.IndexOf(":") >= 0 Then
                wkplan2 = wkplan2.Split(":")(1)
            End If
            wkplan1 = Left(wkplan1, 5)
            wkplan2 = Left(wkplan2, 5)
            If wkplan1 <> wkplan2 Then
                strMsg = strMsg + "不同工作計畫間不得流用。" & vbCrLf
            End If
            ' Every rule message gathered so far is returned together, before the per-row checks
            ' below run.
            If strMsg <> "" Then
                Return strMsg
            End If
            Dim MyConn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
            MyConn.Open()
            For i = 0 To DataGrid2.Items.Count - 1
                If CType(DataGrid2.Items(i).FindControl("DDLdgOulName"), DropDownList).SelectedValue <> "" Then
                    ' A row whose outlay code starts with 03 must have kind "2". The first row
                    ' that breaks this rule returns at once.
                    If CType(DataGrid2.Items(i).FindControl("DDLdgKind"), DropDownList).SelectedValue <> "2" And Left(CType(DataGrid2.Items(i).FindControl("DDLdgOulName"), DropDownList).SelectedValue.Split(":")(1), 2) = "03" Then
                        MsDbFun.CloseConn(MyConn)
                        Return "用途別選03設備及投資，則門別要選資本門。"
                    End If
                End If
                dblMonthTotal = 0
                ' The monthly amounts in the row's nested DataList must add up to the row amount
                ' after FormatNumber rounds them to whole numbers. For example, 100 + 200 + 300
                ' against 600 passes, while against 650 it returns the message with the 1-based
                ' row number.
                If CType(DataGrid2.Items(i).FindControl("DataList1"), DataList).Items.Count > 0 Then
                    For j = 0 To CType(DataGrid2.Items(i).FindControl("DataList1"), DataList).Items.Count - 1
                        dblMonthTotal = dblMonthTotal + FormatNumber(CType(CType(DataGrid2.Items(i).FindControl("DataList1"), DataList).Items(j).FindControl("TBMonthMoney"), TextBox).Text, 0)
                    Next
                    If Not dblMonthTotal = FormatNumber(CType(DataGrid2.Items(i).FindControl("TBdgMoney"), TextBox).Text, 0) Then
                        MsDbFun.CloseConn(MyConn)
                        Return " 序號第 " & i + 1 & " 號，月分配數總數為 " & dblMonthTotal & vbCrLf & "與金額不符合。"
                    End If
                End If
                ' Rows ticked for deletion in CBdgDel are left out of the running total.
                If Not CType(DataGrid2.Items(i).FindControl("CBdgDel"), CheckBox).Checked Then total = total + FormatNumber(CType(DataGrid2.Items(i).FindControl("TBdgMoney"), TextBox).Text, 0)
            Next i
            MsDbFun.CloseConn(MyConn)
        Else
            Return "請輸入明細資料。"
        End If
        If Not IsNumeric(Replace(TBBudget.Text, ",", "")) Then
            Return "預算總額格式錯誤。"
        End If
        ' The total passes only when it is zero or negative and equals TBBudget. Totals of -100
        ' with budget -100, or 0 with 0, pass; a total of 50 always fails.
        If total > 0 OrElse Not total = FormatNumber(TBBudget.Text, 0) Then
            Return " 明細金額總數需為零，或是明細金額總數與總預算金額不符合。"
        End If
        ' A blank date is allowed. A non-blank date must parse through WebDateFun.StrToDate.
        If Trim(TBDate.Text) <> "" Then
            Dim tmpstr As String
            tmpstr = (WebDateFun.StrToDate(TBDate.Text, 0) Is Nothing)
            If WebDateFun.StrToDate(TBDate.Text, 0) Is Nothing Then
                Return "核定日期格式錯誤。"
            End If
        End If
        Return "OK"
    End Function
    ''' <summary>
    ''' Sums every row with no delete-checkbox exclusion. Each row with a negative amount also goes
    ''' through BudgetDAT.CheckOverBudget. The total must then equal TBBudget exactly, with no sign
    ''' rule.
    ''' </summary>
    Private Function CheckAllInputDataV1() As String
        Dim strCheckErrList As String
        Dim strMsg As String
        Dim CheckFlag As Boolean = False
        Dim i As Integer, j As Integer
        Dim dblMonthTotal As Double
        Dim dblTotal As Double

        If DataGrid2.Items.Count > 0 Then


            For i = 0 To DataGrid2.Items.Count - 1
                dblMonthTotal = 0

                If CType(DataGrid2.Items(i).FindControl("DataList1"), DataList).Items.Count > 0 Then
                    For j = 0 To CType(DataGrid2.Items(i).FindControl("DataList1"), DataList).Items.Count - 1
                        dblMonthTotal = dblMonthTotal + FormatNumber(CType(CType(DataGrid2.Items(i).FindControl("DataList1"), DataList).Items(j).FindControl("TBMonthMoney"), TextBox).Text, 0)
                    Next

                    If Not dblMonthTotal = FormatNumber(CType(DataGrid2.Items(i).FindControl("TBdgMoney"), TextBox).Text, 0) Then
                        Return " 序號第 " & i + 1 & " 號，月分配數總數為 " & dblMonthTotal & vbCrLf & "與金額不符合。"
                    End If

                End If
                dblTotal = dblTotal + FormatNumber(CType(DataGrid2.Items(i).FindControl("TBdgMoney"), TextBox).Text, 0)

                Dim MoneyControl As TextBox = CType(DataGrid2.Items(i).FindControl("TBdgMoney"), TextBox)
                Dim strMoney As String
                If Not MoneyControl Is Nothing Then
                    strMoney = MoneyControl.Text.Replace(",", String.Empty)
                    ' Only negative amounts continue to the over-budget check; zero and positive
                    ' rows skip it. Non-numeric text makes Decimal.Parse throw.
                    If Not System.Decimal.Parse(strMoney) < System.Decimal.Zero Then
                        Continue For
                    End If
                End If

                strMsg = DB.LSBAct.DAT.BudgetDAT.CheckOverBudget(Nothing, TBDate.Text, -1, Today.Month, intDefYear, Nothing, _
                            CType(DataGrid2.Items(i).FindControl("DDLdgPlanName"), DropDownList).SelectedValue, 0, _
                            CType(DataGrid2.Items(i).FindControl("DDLdgOulName"), DropDownList).SelectedValue, _
                            CType(DataGrid2.Items(i).FindControl("DDLdgWorkUnitName"), DropDownList).SelectedValue, _
                            DDLBgtSource.SelectedValue, _
                            CType(DataGrid2.Items(i).FindControl("DDLdgKind"), DropDownList).SelectedValue, _
                            CType(DataGrid2.Items(i).FindControl("DDLdgBgtDepName"), DropDownList).SelectedValue, _
                            CType(DataGrid2.Items(i).FindControl("DDLdgUseDepName"), DropDownList).SelectedValue, _
                            0, False, False, Nothing, Nothing)


                If Not strMsg = "OK" Then
                    If strCheckErrList <> "" Then
                        strCheckErrList = strCheckErrList & vbCrLf
                    End If
                    ' The result has the form "flag;text", and the text after the semicolon is
                    ' appended with the 1-based row number. Once any row reports a flag other than
                    ' "0", CheckFlag stays True.
                    strCheckErrList = strCheckErrList & "第 " & i + 1 & " 筆" & strMsg.Split(";"c)(1)
                    If Not CheckFlag Then
                        CheckFlag = IIf(strMsg.Split(";"c)(0) = "0", False, True)
                    End If
                End If

            Next

        Else
            Return "請輸入明細資料。"
        End If
        ' If every flag was "0", the list is only shown through WebMsgFun.Show and validation goes
        ' on. Otherwise the list is returned as the failure.
        If Not strCheckErrList = "" Then
            If CheckFlag = False Then
                WebMsgFun.Show(strCheckErrList)
            Else
                Return strCheckErrList
            End If
        End If


        If Not IsNumeric(Replace(TBBudget.Text, ",", "")) Then
            Return "預算總額格式錯誤。"
        End If
        If Not dblTotal = FormatNumber(TBBudget.Text, 0) Then
            Return " 明細金額總數與總預算金額不符合。"
        End If
        If Trim(TBDate.Text) <> "" Then

            If WebDateFun.StrToDate(TBDate.Text, 0) Is Nothing Then
                Return "核定日期格式錯誤。"
            End If
        End If
        Return "OK"
    End Function
    Private Function CheckDataExistStatus(ByVal parID As String) As Integer
        Return 0
    End Function

    '刪除資料的執行程式
    Private Sub UpdateDeleteData()
        ' The command is bound to the transaction, so the header delete and the helper calls
        ' commit or roll back together.
        Dim MyConn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        Dim MyCmd As SqlCommand
        Dim MyTrans As SqlTransaction
        Dim oldDt As DataTable
        Dim newDt As DataTable
        With MyConn
            .Open()
            MyCmd = .CreateCommand
            MyTrans = .BeginTransaction
            With MyCmd
                .CommandType = CommandType.Text
                .Connection = MyConn
                .Transaction = MyTrans

            End With
        End With

        With MyCmd
            ' The keys come from cells 1 and 2 of the selected DataGrid1 row, so a row must be
            ' selected.
            .CommandText = " Delete From bgtBudgetSet Where bgsNo = @parbgsNo And bgsYear=@parbgsYear "
            With .Parameters
                .Add(New SqlParameter("@parbgsYear", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
                .Add(New SqlParameter("@parbgsNo", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text))
            End With
            Try
                ' The old rows are read first, while they still exist, because
                ' CheckOverBudgetAfterSave later needs them.
                oldDt = GetOldData(MyConn, MyTrans)
                .ExecuteNonQuery()
                ' The helpers get MyCmd, so they share its connection and transaction.
                UpdateDeletegbgtMonth(MyCmd, 0, Nothing)
                UpdateDeletegbgtBudget(MyCmd, 0, Nothing, 0)
                ' The grid rows are still appended to the snapshot after the delete, so the check
                ' sees both the old rows and the grid's rows.
                newDt = CollectData(oldDt)
                CheckOverBudgetAfterSave(newDt, MyConn, MyTrans)
                ' The commit happens only after the check. An exception from any earlier step
                ' reaches a Catch, which shows the message and rolls back.
                MyTrans.Commit()
            Catch SqlEx As SqlException
                WebMsgFun.Show(SqlEx.Message)
                MyTrans.Rollback()
            Catch Ex As Exception
                WebMsgFun.Show(Ex.Message)
                MyTrans.Rollback()
            Finally
                ' The Finally block runs on both outcomes: it clears the parameters, disposes the
                ' command and closes the connection.
                .Parameters.Clear()
                .Dispose()
                .Connection.Close()
            End Try

        End With

    End Sub

    '修改資料的執行程式
    Private Function UpdateEditData() As String
        ' Set to "Y" after a commit, or to "N" after a rollback caused by any exception.
        Dim strSresult As String
        Dim MyConn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        Dim MyCmd As SqlCommand
        Dim MyTrans As SqlTransaction
        Dim oldDt As DataTable
        Dim newDt As DataTable
        With MyConn
            .Open()
            MyTrans = .BeginTransaction
            MyCmd = .CreateCommand
            With MyCmd
                .CommandType = CommandType.Text
                .Connection = MyConn
                .Transaction = MyTrans

            End With
        End With

        With MyCmd
            .CommandText = " Update bgtBudgetSet Set " & _
            " bgsDate=@parbgsDate " & _
             " , bgsBgtSourceCode=@parbgsBgtSourceCode" & _
            ", bgsKind=@parbgtKind" & _
            ", bgsTotal=@parbgsTotal " & _
            " , bgsMemo=@parbgsMemo" & _
            ", bgsEditName=@parbgsEditName" & _
            ", bgsEditDtime=@parbgsEditDtime" & _
             ", bgsSubKind=@parBgsSubKind  " & _
            " Where bgsNo=@parbgsNo And bgsYear=@parbgsYear "
            With .Parameters
                .Add(New SqlParameter("@parbgsYear", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
                .Add(New SqlParameter("@parbgsNo", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text))
                Dim intMonth As Integer
                Dim intDay As Integer
                Dim strDate As String
                ' Of the three values after the call, only strDate is read below.
                DB.BaseSql.DAT.BaseFun.GetAcmWorkDate(intDefYear, TBDate.Text, intMonth, intDay, strDate)

                ' Without a date strDate is "", which VB treats as equal to Nothing, so NULL is stored.
                If strDate = Nothing Then
                    .Add(New SqlParameter("@parbgsDate", DBNull.Value))
                Else
                    .Add(New SqlParameter("@parbgsDate", strDate))
                End If
                .Add(New SqlParameter("@parbgsBgtSourceCode", DDLBgtSource.SelectedValue))
                .Add(New SqlParameter("@parbgtKind", DDLKind.SelectedValue))
                ' The entered figure is scaled by intUnitDol before storing. For example, "1,200"
                ' with an intUnitDol of 1000 stores 1,200,000.
                .Add(New SqlParameter("@parbgsTotal", Val(Replace(TBBudget.Text, ",", "")) * intUnitDol))
                .Add(New SqlParameter("@parbgsMemo", TBMemo.Text))
                .Add(New SqlParameter("@parbgsEditName", strDefUserName))
                .Add(New SqlParameter("@parbgsEditDtime", Today))
                ' An empty strBgtSubKind is stored as NULL rather than as an empty string.
                .Add(New SqlParameter("@parBgsSubKind", IIf(strBgtSubKind & "" = "", DBNull.Value, strBgtSubKind)))
            End With
            Try
                ' The stored rows are captured before the header update and before the month and
                ' detail rows are replaced.
                oldDt = GetOldData(MyConn, MyTrans)
                .ExecuteNonQuery()
                '新增
                UpdateDeletegbgtMonth(MyCmd, 0, Nothing)
                UpdateAddgbgtMonth(MyCmd, 0, Nothing)
                UpdateDeletegbgtBudget(MyCmd, 0, Nothing, 0)
                UpdateAddgbgtBudget(MyCmd)
                ' The collected rows combine the pre-update snapshot with the grid's current
                ' values, so the over-budget check compares old and new amounts inside the same
                ' uncommitted transaction.
                newDt = CollectData(oldDt)
                CheckOverBudgetAfterSave(newDt, MyConn, MyTrans)
                MyTrans.Commit()
                strSresult = "Y"
            Catch SqlEx As SqlException
                WebMsgFun.Show(SqlEx.Message)
                MyTrans.Rollback()
                strSresult = "N"
            Catch Ex As Exception
                WebMsgFun.Show(Ex.Message)
                MyTrans.Rollback()
                strSresult = "N"
            Finally
                .Parameters.Clear()
                .Dispose()
                .Connection.Close()
            End Try

        End With
        Return strSresult
    End Function


End Class
