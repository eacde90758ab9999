' Validates the budget entry form and writes a new bgtBudget row. CheckAllInputData runs its
' checks in a fixed order over the kind, outlay, account kind, budget amount and the monthly rows
' in DataList1, returning the first failing message or "Y". Along the way it may rewrite
' TBBudget.Text to 0. UpdateAddData_OLD reads the same controls, the page fields strShowType,
' intUnitDol and strPlanCateCode, and session login values to build an INSERT. It runs that INSERT
' and UpdateDetail on one command inside one transaction. GetSerialNo passes the session default
' year to GetDbTableYearInc.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun.WebCtlFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebFileFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.MsAct
Imports ToolsFun.WebMsgFun
Imports sys = DB.SystemData.DAT
Imports sho = DB.LSBAct.DAT
Imports bas = DB.BasicData.DAT
Imports ToolsFun.ComboxFun
Imports bgtBiz = UI.Budget.Web.BgtBiz
Imports db_bgt = DB.Budget
Imports InformationSecurityDefenseFramework20.Defense_XSS_Net20
Imports bd =DB.Budget.DAT
Imports dbsum =DB.DbSum.DAT
Partial Public Class FrmBudget
    Inherits System.Web.UI.Page

#Region "檢查輸入資料"
    ''' <summary>
    ''' Each check returns as soon as it fails, so the caller sees only the first message. Besides
    ''' checking, it changes TBBudget: an empty value becomes 0, and when strMoneyFlag is 0 (outside
    ''' show type "2") the box is zeroed and disabled.
    ''' </summary>
    Private Function CheckAllInputData() As String
        '檢查輸入資料

        '20081009設，人事費必需流出
        If DDLKind.SelectedValue = "4" Then
            ' The outlay value has the form "prefix:code", and the text after the colon is taken.
            ' For "X:0105", InStr gives the colon's position and Mid starts just after it, so Left
            ' 2 gives "01". With no colon InStr is 0, so Mid returns the whole value.
            If Left(Mid(DDLOutlay.SelectedValue, InStr(DDLOutlay.SelectedValue, ":") + 1), 2) = "01" Then
                ' A positive amount returns here, so only zero or negative amounts reach the
                ' budget lookup below.
                If CDbl(TBBudget.Text) > 0 Then
                    Return "人事費不可流入。"
                End If

                ' Builds the last day of the session month, because DaysInMonth supplies the day.
                ' For month 2 of a leap year it gives day 29, and the string is converted
                ' implicitly to Date.
                Dim l_date As Date = Session("default_Year") & "/" & Session("default_month") & "/" & DateTime.DaysInMonth(Session("default_Year"), Session("default_month"))

                '預算數
                Dim amount As Double = dbsum.BudgetVal.GetBudgetVal(2, Session("default_Year"), l_date, Nothing, _
                                        3, Nothing, _
                                        Mid(DDLPlan.SelectedValue, InStr(DDLPlan.SelectedValue, ":") + 1), Mid(DDLOutlay.SelectedValue, InStr(DDLOutlay.SelectedValue, ":") + 1), DDLOutlay.SelectedValue.Split(":")(0), _
                                        0, 0, ":", Nothing, False)

                ' Commas are stripped before Val, so "1,500" counts as 1500. The sign picks the
                ' inflow or outflow branch.
                If Val(Replace(TBBudget.Text, ",", "")) > 0 Then
                    '人事費流入不得大於預算數的30%
                    If amount * 0.3 > Val(Replace(TBBudget.Text, ",", "")) Then
                        Return "流入金額不得大於30%"""
                    End If
                Else
                    '人事費流出不得大於預算數的20%
                    If amount * -0.2 > Val(Replace(TBBudget.Text, ",", "")) Then
                        ' For example, with a budget of 100000 the limit is -20000. An entry of
                        ' -25000 fails because -20000 > -25000, while -15000 passes.
                        Return "流出金額不得大於20%"""
                    End If
                End If
            End If
        End If

        ' Commas are allowed and stripped before the numeric test. An empty box is set to 0 so the
        ' FormatNumber calls further down always get a number.
        If TBBudget.Text <> "" Then
            If Not IsNumeric(Replace(TBBudget.Text, ",", "")) Then
                CheckAllInputData = "預算數需為數字"
                Exit Function
            End If
        Else
            TBBudget.Text = 0
        End If

        ' The outlay value may or may not carry a "prefix:" part. Both branches test the first two
        ' characters of the code itself and require account kind "2" when they are "03".
        If DDLOutlay.SelectedValue.IndexOf(":") > 0 Then
            ''2012/4/26 用途別選03設備及投資，則門別要選資本門(CC10670)
            If Left(DDLOutlay.SelectedValue.Split(":")(1), 2) = "03" Then
                If DDLAccKind.SelectedValue <> "2" And Left(DDLOutlay.SelectedValue.Split(":")(1), 2) = "03" Then
                    Return "用途別選03設備及投資，則門別要選資本門。"
                End If
            End If
        Else
            ''2012/4/26 用途別選03設備及投資，則門別要選資本門(CC10670)
            If Left(DDLOutlay.SelectedValue, 2) = "03" Then
                If DDLAccKind.SelectedValue <> "2" And Left(DDLOutlay.SelectedValue, 2) = "03" Then
                    Return "用途別選03設備及投資，則門別要選資本門。"
                End If
            End If
        End If


        '20110715新增暫列分配的檢查，兩個月分不能相同，分配數不能小於暫列數
        If strShowType = "3" Then
            If DataList1.Items.Count > 0 Then
                Dim i As Integer
                Dim strMonths As String
                strMonths = ""
                ' Only the first three rows are checked, so at least three rows are expected here.
                ' The reported month is the row's month number.
                For i = 0 To 2
                    ' Each month's text is rounded to a whole number and compared with the amount
                    ' kept in the row's ToolTip. Text "1200" against a ToolTip of "1500" gives
                    ' -300, so that row's number is collected.
                    If FormatNumber(CType(DataList1.Items(i).FindControl("TBMonthMoney"), TextBox).Text, 0, , , TriState.False) - Val(CType(DataList1.Items(i).FindControl("TBMonthMoney"), TextBox).ToolTip) < 0 Then
                        If strMonths = "" Then
                            ' Numbers are joined with "、", so rows 1 and 3 give "1、3".
                            strMonths = strMonths & (i + 1)
                        Else
                            strMonths = strMonths & "、" & (i + 1)
                        End If
                    End If
                Next

                If strMonths <> "" Then
                    CheckAllInputData = strMonths & " 月份的分配數比暫列數少，請重新分配。"
                    Exit Function
                End If
                If strMonths <> "" Then
                    If CheckAllInputData <> "" Then CheckAllInputData = CheckAllInputData & vbCrLf & strMonths : Exit Function Else CheckAllInputData = strMonths : Exit Function
                Else
                    If CheckAllInputData <> "" Then Exit Function
                End If
            End If

        End If

        ' Both sums start at 0 and are filled by only one of the branches below.
        Dim dblAllocSum, dblTmpAllocSum As Double
        ' Outside show type "2" the monthly amounts must add up exactly to the budget. In type "2"
        ' they may be less than the budget but not more.
        If strShowType <> "2" Then
            If strMoneyFlag = 0 Then
                TBBudget.Enabled = False
                TBBudget.Text = 0
            Else
                If DataList1.Items.Count > 0 Then
                    For j As Integer = 0 To DataList1.Items.Count - 1
                        ' Each month is rounded before it is added: 100.4 and 200.6 give 100 + 201
                        ' = 301.
                        dblAllocSum = dblAllocSum + FormatNumber(CType(DataList1.Items(j).FindControl("TBMonthMoney"), TextBox).Text, 0, , , TriState.False)
                    Next
                    ' The budget is rounded the same way, so fractions can't cause a mismatch by
                    ' themselves.
                    If dblAllocSum <> FormatNumber(TBBudget.Text, 0, , , TriState.False) Then
                        CheckAllInputData = "分配數為 " & FormatNumber(dblAllocSum, 0, , , TriState.True) & " ，與預算數不符。"
                        Exit Function
                    End If
                End If
            End If
        Else           'strShowType = "2"
            If DataList1.Items.Count > 0 Then
                For k As Integer = 0 To DataList1.Items.Count - 1
                    dblTmpAllocSum = dblTmpAllocSum + FormatNumber(CType(DataList1.Items(k).FindControl("TBMonthMoney"), TextBox).Text, 0, , , TriState.False)
                Next
                ' A sum equal to the budget passes; only a larger sum fails.
                If dblTmpAllocSum > FormatNumber(TBBudget.Text, 0, , , TriState.False) Then
                    CheckAllInputData = "暫列分配數合計 " & FormatNumber(dblTmpAllocSum, 0, , , TriState.True) & " ，不得大於預算數。"
                    Exit Function
                End If
            End If
        End If

        ' "Y" is the success value and can't be confused with any of the messages above.
        Return "Y"
    End Function

#End Region

#Region " 取得年度內流水號 "
    ''' <summary>
    ''' The table, year column, session year, number column and step 1 go to GetDbTableYearInc, and
    ''' its result is returned unchanged.
    ''' </summary>
    Private Function GetSerialNo() As String
        GetSerialNo = GetDbTableYearInc("bgtBudget", "bgtYear", Session("Default_Year"), "bgtNo", 1, False, Nothing, Nothing)
    End Function
#End Region

#Region "新增動作"
    ''' <summary>
    ''' Inserts the budget row and then calls UpdateDetail inside one transaction. It returns "Y"
    ''' after the commit, or "N" after passing the exception text to Show. The number comes from
    ''' LBBgtNo.Text, not from GetSerialNo.
    ''' </summary>
    Private Function UpdateAddData_OLD() As String
        Dim strSQL As String
        ' The string "Null" is used as a marker for an absent code and is turned into DBNull.Value
        ' when the parameters are added.
        Dim strOut As String = "Null"
        Dim strPlan As String = "Null"
        Dim strOutCode As String

        '<------處理FLAG
        If UBound(DDLOutlay.SelectedValue.Split(":")) <> 1 Then
            strOut = "Null"
            strOutCode = "Null"
        Else
            strOut = XSSHtmlEncode_20(DDLOutlay.SelectedValue.Split(":")(0), 0)
            strOutCode = XSSHtmlEncode_20(DDLOutlay.SelectedValue, 0).Split(":")(1)
        End If

        If UBound(DDLPlan.SelectedValue.Split(":")) <> 1 Then
            strPlan = "Null"
        Else
            strOut = XSSHtmlEncode_20(DDLPlan.SelectedValue, 0).Split(":")(0)
            strPlan = XSSHtmlEncode_20(DDLPlan.SelectedValue, 0).Split(":")(1)
        End If

        Dim strBizCode As String
        If UBound(DDLBiz.SelectedValue.Split(":")) <> 1 Then
            strBizCode = "Null"
        Else
            strOut = XSSHtmlEncode_20(DDLBiz.SelectedValue, 0).Split(":")(0)
            strBizCode = XSSHtmlEncode_20(DDLBiz.SelectedValue, 0).Split(":")(1)
        End If
        '------>>

        '先new好ADO物件
        Dim SqlConn As SqlConnection = NewConn(Nothing, Nothing)
        ' The connection is opened before BeginTransaction, and the command is bound to the
        ' transaction. SqlClient rejects a command that runs on a connection with a pending
        ' transaction unless the command's Transaction is set.
        SqlConn.Open()
        Dim CmdA As SqlCommand = SqlConn.CreateCommand
        CmdA.CommandType = CommandType.Text
        'BeginTrans
        Dim SqlTrans As SqlTransaction = SqlConn.BeginTransaction
        CmdA.Connection = SqlConn
        CmdA.Transaction = SqlTrans
        Try

        strSQL = " insert into bgtBudget ( "
        strSQL = strSQL & _
                  "  bgtYear, bgtNo, bgtDepCode, bgtPlanCode, bgtOutlayYear, bgtOutlayCode, bgtKind " & _
                  ", bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo " & _
                  ", bgtWorkUnitNo " & _
                  ", bgtBgtSourceCode, bgtAccKind, bgtBizCode"
        strSQL = strSQL & _
                  " , bgtIndepFlag,  bgtMoney,  bgtDate, bgtMemo"
        ' The pass columns are added here, and their values and @PassUser further down, under the same
        ' condition. All three must stay in step, or the column list, value list and parameters
        ' will not match.
        If strShowType = "0" Or CBAccount.Checked Then strSQL = strSQL & " , PassFlag, PassDTime, PassUser "
        strSQL = strSQL & " , CreateDTime, CreateUser, bgtKindSet, bgtPlanCateCode " & _
                          " , bgtBgtSourCnt " & _
                          " ) Values ( "
        strSQL = strSQL & _
                " @bgtYear, @bgtNo, @bgtDepCode ,  @bgtPlanCode   ,  @bgtOutlayYear ,  @bgtOutlayCode "

        strSQL = strSQL & _
                            ", @bgtKind"

        strSQL = strSQL & _
                 ", @bgtTeaCode , @bgtMarkUnitNo , @bgtMarkUserNo "      '主協辦

        strSQL = strSQL & _
             ",   @bgtWorkUnitNo "

        ' The next fragment writes bgtIndepFlag as the literal '2' and the money as the rounded
        ' budget times intUnitDol. For example, "1,234.6" rounds to 1235, and a multiplier of 1000
        ' would store 1235000.
        strSQL = strSQL & _
            ",  @bgtBgtSourceCode , @bgtAccKind, @tmpBizCode  "

        '預算數，無小數點
        strSQL = strSQL & _
            ",   '2'  , " & CDbl(FormatNumber(XSSHtmlEncode_20(TBBudget.Text, 0), 0, , , False)) * intUnitDol & " , " & _
            StrToDateSQL(XSSHtmlEncode_20(TBDate.Text, 0), 0) & _
            ", @bgtMemo  "

        ' PassFlag is "1" when CBAccount is checked. It is "0" only when show type "0" alone
        ' triggers this branch. Times are written as text in "yyyy/MM/dd HH:mm".
        If strShowType = "0" Or CBAccount.Checked Then
            strSQL = strSQL & _
                " ,  '" & Trim(IIf(CBAccount.Checked, "1", "0")) & "' ,  '" & Format(Date.Now, "yyyy/MM/dd HH:mm") & "'  , @PassUser "
        End If
        strSQL = strSQL & _
            " ,  '" & Format(Date.Now(), "yyyy/MM/dd HH:mm") & "', @CreateUser, @bgtKindSet"

        '2014/5/19 新增計畫別
        strSQL = strSQL & ", " & IIf(strPlanCateCode Is Nothing OrElse strPlanCateCode = "", "Null", strPlanCateCode) & vbCrLf

        '2020/04/15 新增 bgtBgtSourCnt
        strSQL = strSQL & " ," & IIf(Val(Replace(XSSHtmlEncode_20(TBBgtSourCnt.Text, 0), ",", "")) = 0, "Null", Val(Replace(XSSHtmlEncode_20(TBBgtSourCnt.Text, 0), ",", "")))

        ' Closes the value list. The plan category and source count above are inlined as raw text,
        ' and each becomes Null when empty or when Val yields 0.
        strSQL = strSQL & ")"

            CmdA.CommandText = strSQL
            With CmdA
                ' The command is new, but the parameters are cleared anyway before the full set is
                ' added.
                .Parameters.Clear()
                '2013/3/21 新增服務單位[mha]，之前沒有輸入如果有修改可能導致以前的預算案的服務單位被清空，所以先pass by 帶出來的值
                .Parameters.AddWithValue("@tmpBizCode", IIf(strBizCode = "Null", DBNull.Value, strBizCode))
                .Parameters.AddWithValue("@bgtYear", XSSHtmlEncode_20(tb_year.Text, 0))
                .Parameters.AddWithValue("@bgtMemo", Trim(TBMemo.Text))
                .Parameters.AddWithValue("@bgtNo", Trim(XSSHtmlEncode_20(LBBgtNo.Text, 0)))
                .Parameters.AddWithValue("@bgtDepCode", IIf(XSSHtmlEncode_20(DDLDep.SelectedValue, 0) <> "", Trim(XSSHtmlEncode_20(DDLDep.SelectedValue, 0)), DBNull.Value))
                .Parameters.AddWithValue("@bgtPlanCode", IIf(strPlan = "Null", DBNull.Value, strPlan))
                .Parameters.AddWithValue("@bgtOutlayYear", IIf(strOut = "Null", DBNull.Value, XSSHtmlEncode_20(strOut, 0)))
                .Parameters.AddWithValue("@bgtOutlayCode", IIf(strOutCode = "Null", DBNull.Value, strOutCode))
                .Parameters.AddWithValue("@bgtKind", IIf(XSSHtmlEncode_20(DDLKind.SelectedValue, 0) = "", DBNull.Value, XSSHtmlEncode_20(DDLKind.SelectedValue, 0)))
                ' Appending "" turns a missing session value into an empty string. The team code
                ' then becomes DBNull, but the unit and user numbers below are stored as empty
                ' strings.
                .Parameters.AddWithValue("@bgtTeaCode", IIf(Session("Default_TeamNo") & "" = "", DBNull.Value, Session("Default_TeamNo") & ""))
                .Parameters.AddWithValue("@bgtMarkUnitNo", Session("login_UnitNo") & "")
                .Parameters.AddWithValue("@bgtMarkUserNo", Session("login_UserNo") & "")
                .Parameters.AddWithValue("@bgtWorkUnitNo", IIf(XSSHtmlEncode_20(DDLWorkDep.SelectedValue, 0) = "", DBNull.Value, XSSHtmlEncode_20(DDLWorkDep.SelectedValue, 0)))
                .Parameters.AddWithValue("@bgtBgtSourceCode", IIf(XSSHtmlEncode_20(DDLBgtSource.SelectedValue, 0) = "", DBNull.Value, XSSHtmlEncode_20(DDLBgtSource.SelectedValue, 0)))
                .Parameters.AddWithValue("@bgtAccKind", IIf(XSSHtmlEncode_20(DDLAccKind.SelectedValue, 0) = "", DBNull.Value, XSSHtmlEncode_20(DDLAccKind.SelectedValue, 0)))
                ' This uses the same condition as the column list and PassUser value, so the
                ' parameter exists exactly when the SQL refers to it.
                If strShowType = "0" Or CBAccount.Checked Then
                    .Parameters.AddWithValue("@PassUser", Session("login_UserName") & "")
                End If
                .Parameters.AddWithValue("@CreateUser", Session("login_UserName") & "")
                .Parameters.AddWithValue("@bgtKindSet", IIf(XSSHtmlEncode_20(DDLBgtKindSet.SelectedValue, 0) = "", DBNull.Value, XSSHtmlEncode_20(DDLBgtKindSet.SelectedValue, 0)))
            End With

            CmdA.ExecuteNonQuery()

            ' UpdateDetail is given the same command, which carries the open transaction, so
            ' anything it executes through that command commits or fails together with the insert.
            UpdateDetail(CmdA)

            ' The commit is reached only after the insert and UpdateDetail both finish without
            ' throwing.
            SqlTrans.Commit()

            UpdateAddData_OLD = "Y"
        Catch ex As Exception
            Show(ex.Message)
            UpdateAddData_OLD = "N"
        Finally
            ' The connection is closed on both the success path and the exception path.
            SqlConn.Close()
        End Try
    End Function


#End Region

End Class
