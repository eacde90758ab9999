Imports System.Data.SqlClient

Imports InformationSecurityDefenseFramework20
Imports ToolsFun

Partial Public Class FrmBudget

    Inherits System.Web.UI.Page



    ''' <summary>
    ''' Writes the form back over the bgtBudget row selected in DataGrid1 and then calls
    ''' UpdateDetail with the same command, so both writes share one transaction. It returns "Y"
    ''' after the commit, or "N" after the error message is shown.
    ''' </summary>
    Private Function UpdateEditData2() As String
        Dim strReturnFlag As String
        Dim sql_CmdStr As String

        'modify update data into budget form
        Dim SqlConn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        ' The connection is opened and the transaction begun before the Try. Binding the
        ' transaction to the command means that UpdateDetail's statements run inside it too.
        SqlConn.Open()
        Dim command As SqlCommand = SqlConn.CreateCommand
        command.CommandType = CommandType.Text
        Dim tran As SqlTransaction = SqlConn.BeginTransaction
        command.Connection = SqlConn
        command.Transaction = tran
        Try

        Dim tmpOutlayYear As String
        Dim tmpOulCode_Real As String
        Dim tmp_bgtPlanCode As String

        ' List values have the form "year:code", so "112:A01" splits into exactly two parts. Any
        ' other shape, such as "" or a value with no colon, leaves both outlay fields as Nothing,
        ' and they are written as DBNull.
        If UBound(DDLOutlay.SelectedValue.Split(":")) <> 1 Then
            tmpOutlayYear = Nothing
            tmpOulCode_Real = Nothing
        Else
            tmpOutlayYear = DDLOutlay.SelectedValue.Split(":")(0)
            tmpOulCode_Real = DDLOutlay.SelectedValue.Split(":")(1)
        End If

        If UBound(DDLPlan.SelectedValue.Split(":")) <> 1 Then
            tmp_bgtPlanCode = Nothing
        Else
            ' When the plan list holds a two-part value, its year replaces the one taken from the
            ' outlay list.
            tmpOutlayYear = DDLPlan.SelectedValue.Split(":")(0)

            tmp_bgtPlanCode = DDLPlan.SelectedValue.Split(":")(1)
        End If

        Dim tmpBizCode As String

        If UBound(DDLBiz.SelectedValue.Split(":")) <> 1 Then
            tmpBizCode = Nothing
        Else
            ' The business list is read last, so its year wins over both the plan and the outlay
            ' when each has a two-part value.
            tmpOutlayYear = DDLBiz.SelectedValue.Split(":")(0)
            tmpBizCode = DDLBiz.SelectedValue.Split(":")(1)
        End If

        sql_CmdStr = " Update bgtBudget Set  "

        sql_CmdStr &= " bgtDepCode=@bgtDepCode ,bgtPlanCode= @bgtPlanCode"
        sql_CmdStr &= ", bgtOutlayYear=@bgtOutlayYear , bgtOutlayCode=  @tmpOulCode  "
        sql_CmdStr &= " , bgtKind=@bgtKind "
        sql_CmdStr &= " , bgtIndepFlag= '2'  "
        ' The amount is rounded to whole units with no digit grouping, then scaled by intUnitDol;
        ' for example, "12" on a thousand-yuan page gives 12000. The date is converted by
        ' StrToDateSQL and joined into the SQL text.
        sql_CmdStr &= " , bgtMoney =" & FormatNumber(TBBudget.Text, 0, TriState.UseDefault, TriState.UseDefault, TriState.False) * intUnitDol & " ,bgtDate= " & WebDateFun.StrToDateSQL(TBDate.Text, 0)
        sql_CmdStr &= ", bgtMemo= @bgtMemo  "

        ' ========= NEW KIND CHECK PASS METHOD !! =========
        If CBAccount.Enabled Then
            If CBAccount.Checked Then
                sql_CmdStr &= " , PassFlag = '" & Trim(IIf(CBAccount.Checked, 1, 0)) & "' , PassDTime = '" & Format(Now(), "yyyy/MM/dd HH:mm") & "'  , PassUser=@PassUser "
                command.Parameters.AddWithValue("@PassUser", Session("login_UserName") & "")
            Else
                sql_CmdStr &= " , PassFlag = Null , PassDTime = Null  , PassUser=Null "
            End If
        End If
        sql_CmdStr &= ", bgtTeaCode= @bgtTeaCode , bgtMarkUnitNo=@bgtMarkUnitNo , bgtMarkUserNo= @bgtMarkUserNo "
        sql_CmdStr &= ", bgtWorkUnitNo= @bgtWorkUnitNo  "
        sql_CmdStr &= ", bgtBgtSourceCode=  @bgtBgtSourceCode , bgtAccKind=@bgtAccKind, bgtBizCode= @bgtBizCode"
        ' Commas are removed before Val, so "1,200" stores 1200. Zero or non-numeric text stores
        ' Null.
        sql_CmdStr &= " , bgtBgtSourCnt=" & IIf(Val(Replace(TBBgtSourCnt.Text, ",", "")) = 0, "Null", Val(Replace(TBBgtSourCnt.Text, ",", "")))
        sql_CmdStr &= " , bgtKindSet=@bgtKindSet"
        sql_CmdStr &= " , bgtPlanCateCode =@bgtPlanCateCode"
        sql_CmdStr &= " , ModifyDTime= '" & Format(Now(), "yyyy/MM/dd HH:mm") & "', ModifyUser=@ModifyUser"

        ' The key is both the number and the year. An edit therefore touches only the one row with
        ' that number in that year.
        sql_CmdStr &= " Where bgtNo =@bgtNo And bgtYear=@bgtYear"

        With command.Parameters
            ' Blank selections become DBNull, so the column is cleared rather than set to an empty
            ' string.
            .AddWithValue("@bgtDepCode", IIf(DDLDep.SelectedValue <> "", Trim(DDLDep.SelectedValue), DBNull.Value))
            .AddWithValue("@bgtPlanCode", IIf(tmp_bgtPlanCode Is Nothing, DBNull.Value, tmp_bgtPlanCode))
            .AddWithValue("@bgtOutlayYear", IIf(tmpOutlayYear Is Nothing, DBNull.Value, tmpOutlayYear))
            .AddWithValue("@tmpOulCode", IIf(tmpOulCode_Real Is Nothing, DBNull.Value, tmpOulCode_Real))
            .AddWithValue("@bgtKind", DDLKind.SelectedValue & "")
            .AddWithValue("@bgtTeaCode", IIf(Session("Default_TeamNo") & "" = "", DBNull.Value, Session("Default_TeamNo") & ""))
            .AddWithValue("@bgtMarkUnitNo", Session("login_UnitNo") & "")
            .AddWithValue("@bgtMarkUserNo", Session("login_UserNo") & "")
            .AddWithValue("@bgtWorkUnitNo", IIf(DDLWorkDep.SelectedValue = "", DBNull.Value, DDLWorkDep.SelectedValue))
            .AddWithValue("@bgtBgtSourceCode", IIf(DDLBgtSource.SelectedValue = "", DBNull.Value, DDLBgtSource.SelectedValue))
            .AddWithValue("@bgtAccKind", IIf(DDLAccKind.SelectedValue = "", DBNull.Value, DDLAccKind.SelectedValue))
            .AddWithValue("@bgtBizCode", IIf(tmpBizCode Is Nothing, DBNull.Value, tmpBizCode))
            .AddWithValue("@bgtKindSet", IIf(DDLBgtKindSet.SelectedValue = "", DBNull.Value, DDLBgtKindSet.SelectedValue))
            .AddWithValue("@bgtPlanCateCode", IIf(strPlanCateCode & "" = "", DBNull.Value, strPlanCateCode))
            .AddWithValue("@ModifyUser", Session("login_UserName") & "")
            ' Cells 1 and 2 of the selected row hold the key. With no row selected the index
            ' lookup throws, which goes to the Catch and returns "N".
            .AddWithValue("@bgtNo", Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
            .AddWithValue("@bgtYear", Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text))
        End With
        ' SqlClient matches parameters by name, so adding the memo after the With block does not
        ' affect the binding.
        command.Parameters.AddWithValue("@bgtMemo", Trim(TBMemo.Text))

            command.CommandText = sql_CmdStr
            command.ExecuteNonQuery()


            ' If UpdateDetail throws, the commit is skipped and the method returns "N".
            UpdateDetail(command)

            tran.Commit()

            strReturnFlag = "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            strReturnFlag = "N"
        Finally
            ' Finally closes the connection whether the save succeeded or failed.
            SqlConn.Close()
        End Try
        Return strReturnFlag
    End Function


    ''' <summary>
    ''' Inserts a new bgtBudget row keyed by tb_year and LBBgtNo, then writes the details through
    ''' UpdateDetail in the same transaction. It returns "Y" or "N" in the same way as the edit
    ''' path.
    ''' </summary>
    Private Function UpdateAddData() As String
        Dim strReturnFlag As String
        Dim sql_CmdStr As String
        Dim tmpOutlayYear As String
        Dim tmpPlanCode As String
        Dim tmpOulCode_Real As String

        ' Unlike the edit path, a missing part is kept as "". The parameter step later turns a
        ' trimmed "" into DBNull.
        If UBound(DDLOutlay.SelectedValue.Split(":")) <> 1 Then
            tmpOutlayYear = ""
            tmpOulCode_Real = ""
        Else
            tmpOutlayYear = DDLOutlay.SelectedValue.Split(":")(0)
            tmpOulCode_Real = DDLOutlay.SelectedValue.Split(":")(1)
        End If

        If UBound(DDLPlan.SelectedValue.Split(":")) <> 1 Then

            tmpPlanCode = ""
        Else
            ' Plan and business parts pass through XSSHtmlEncode_20 before they are stored, while
            ' outlay parts do not. The year still follows the same order: business, then plan,
            ' then outlay.
            tmpOutlayYear = Defense_XSS_Net20.XSSHtmlEncode_20(DDLPlan.SelectedValue.Split(":")(0), 0)
            tmpPlanCode = Defense_XSS_Net20.XSSHtmlEncode_20(DDLPlan.SelectedValue.Split(":")(1), 0)
        End If

        Dim tmpBizCode As String

        If UBound(DDLBiz.SelectedValue.Split(":")) <> 1 Then
            tmpBizCode = ""
        Else
            tmpOutlayYear = Defense_XSS_Net20.XSSHtmlEncode_20(DDLBiz.SelectedValue.Split(":")(0), 0)
            tmpBizCode = Defense_XSS_Net20.XSSHtmlEncode_20(DDLBiz.SelectedValue.Split(":")(1), 0)
        End If


        ' Approval is stamped when strShowType is "0" or the approval box is checked. With type
        ' "0" and the box unchecked, PassFlag becomes "0", yet PassDTime and PassUser are still
        ' filled in.
        Dim bgt_pass As Boolean = False

        If strShowType = "0" Or CBAccount.Checked = True Then
            bgt_pass = True
        End If


        'modify update data into budget form
        Dim SqlConn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        SqlConn.Open()
        Dim command As SqlCommand = SqlConn.CreateCommand
        command.CommandType = CommandType.Text
        Dim tran As SqlTransaction = SqlConn.BeginTransaction
        command.Connection = SqlConn
        command.Transaction = tran

        ' Each column in the list has a parameter of the same name, so adding a column means
        ' adding both the column and its parameter.
        sql_CmdStr = "INSERT INTO bgtBudget (bgtYear, bgtNo, bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo, bgtDepCode,  bgtWorkUnitNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtBgtSourceCode,bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag,bgtMoney, bgtDate, bgtMemo, PassFlag, PassDTime, PassUser, CreateDTime, CreateUser, bgtKindSet,bgtPlanCateCode, bgtBgtSourCnt) VALUES (@bgtYear, @bgtNo, @bgtTeaCode, @bgtMarkUnitNo,@bgtMarkUserNo, @bgtDepCode,  @bgtWorkUnitNo,@bgtOutlayYear, @bgtPlanCode, @bgtOutlayCode, @bgtBgtSourceCode,@bgtAccKind, @bgtBizCode, @bgtKind, @bgtIndepFlag,@bgtMoney, @bgtDate, @bgtMemo, @PassFlag, @PassDTime, @PassUser, @CreateDTime, @CreateUser, @bgtKindSet,@bgtPlanCateCode, @bgtBgtSourCnt)"

        Try
            command.CommandText = sql_CmdStr

            With command
                ' Clearing the parameters starts the command with none, so only the values added
                ' below are bound.
                .Parameters.Clear()

                .Parameters.AddWithValue("@bgtYear", tb_year.Text)
                .Parameters.AddWithValue("@bgtNo", Trim(LBBgtNo.Text))
                .Parameters.AddWithValue("@bgtTeaCode", IIf(Session("Default_TeamNo") & "" = "", DBNull.Value, Session("Default_TeamNo") & ""))
                .Parameters.AddWithValue("@bgtMarkUnitNo", Session("login_UnitNo"))
                .Parameters.AddWithValue("@bgtMarkUserNo", Session("login_UserNo"))
                ' The encoded department value is tested for emptiness and then stored trimmed. An
                ' empty selection stores DBNull.
                .Parameters.AddWithValue("@bgtDepCode", IIf(Defense_XSS_Net20.XSSHtmlEncode_20(DDLDep.SelectedValue, 0) <> "", Trim(Defense_XSS_Net20.XSSHtmlEncode_20(DDLDep.SelectedValue, 0)), DBNull.Value))
                .Parameters.AddWithValue("@bgtWorkUnitNo", IIf(Defense_XSS_Net20.XSSHtmlEncode_20(DDLWorkDep.SelectedValue, 0) = "", DBNull.Value, Defense_XSS_Net20.XSSHtmlEncode_20(DDLWorkDep.SelectedValue, 0)))

                .Parameters.AddWithValue("@bgtOutlayYear", IIf(Trim(tmpOutlayYear) = "", DBNull.Value, Trim(tmpOutlayYear)))
                .Parameters.AddWithValue("@bgtPlanCode", IIf(Trim(tmpPlanCode) = "", DBNull.Value, Trim(tmpPlanCode)))
                .Parameters.AddWithValue("@bgtOutlayCode", IIf(Trim(tmpOulCode_Real) = "", DBNull.Value, Trim(tmpOulCode_Real)))
                .Parameters.AddWithValue("@bgtBgtSourceCode", IIf(Defense_XSS_Net20.XSSHtmlEncode_20(DDLBgtSource.SelectedValue, 0) = "", DBNull.Value, Defense_XSS_Net20.XSSHtmlEncode_20(DDLBgtSource.SelectedValue, 0)))
                .Parameters.AddWithValue("@bgtAccKind", IIf(Defense_XSS_Net20.XSSHtmlEncode_20(DDLAccKind.SelectedValue, 0) = "", DBNull.Value, Defense_XSS_Net20.XSSHtmlEncode_20(DDLAccKind.SelectedValue, 0)))
                .Parameters.AddWithValue("@bgtBizCode", IIf(tmpBizCode = "", DBNull.Value, tmpBizCode))
                .Parameters.AddWithValue("@bgtKind", IIf(Defense_XSS_Net20.XSSHtmlEncode_20(DDLKind.SelectedValue, 0) = "", DBNull.Value, Defense_XSS_Net20.XSSHtmlEncode_20(DDLKind.SelectedValue, 0)))
                .Parameters.AddWithValue("@bgtIndepFlag", "2")
                ' This uses the same amount rule as the edit path, but here the product is bound
                ' as a parameter instead of joined into the SQL text.
                .Parameters.AddWithValue("@bgtMoney", FormatNumber(TBBudget.Text, 0, TriState.UseDefault, TriState.UseDefault, TriState.False) * intUnitDol)
                ' StrToDate turns the text into a date, which is bound as a parameter. The edit
                ' path instead joins a SQL literal into the text.
                .Parameters.AddWithValue("@bgtDate", WebDateFun.StrToDate(TBDate.Text, 0))
                .Parameters.AddWithValue("@bgtMemo", Trim(TBMemo.Text))
                ' PassFlag is '1' only when the box is checked, '0' when approval comes from
                ' strShowType "0" alone, and DBNull otherwise.
                .Parameters.AddWithValue("@PassFlag", IIf(bgt_pass, Trim(IIf(CBAccount.Checked, 1, 0)), DBNull.Value))
                .Parameters.AddWithValue("@PassDTime", IIf(bgt_pass, Format(Now(), "yyyy/MM/dd HH:mm"), DBNull.Value))
                .Parameters.AddWithValue("@PassUser", IIf(bgt_pass, Session("login_UserName"), DBNull.Value))
                ' The creation time is server time formatted to the minute, the same format used
                ' for the approval time.
                .Parameters.AddWithValue("@CreateDTime", Format(Now(), "yyyy/MM/dd HH:mm"))
                .Parameters.AddWithValue("@CreateUser", Session("login_UserName"))
                .Parameters.AddWithValue("@bgtKindSet", IIf(Defense_XSS_Net20.XSSHtmlEncode_20(DDLBgtKindSet.SelectedValue, 0) = "", DBNull.Value, Defense_XSS_Net20.XSSHtmlEncode_20(DDLBgtKindSet.SelectedValue, 0)))
                .Parameters.AddWithValue("@bgtPlanCateCode", IIf(strPlanCateCode & "" = "", DBNull.Value, strPlanCateCode))
                ' Commas are removed before Val, so "1,200" is bound as 1200, and zero or
                ' unreadable text becomes DBNull.
                .Parameters.AddWithValue("@bgtBgtSourCnt", IIf(Val(Replace(TBBgtSourCnt.Text, ",", "")) = 0, DBNull.Value, Val(Replace(TBBgtSourCnt.Text, ",", ""))))


            End With

            command.ExecuteNonQuery()

            ' The detail rows are written with the command that already holds the transaction. A
            ' failure there leaves the insert uncommitted.
            UpdateDetail(command)

            tran.Commit()
            strReturnFlag = "Y"
        Catch ex As Exception

            WebMsgFun.Show(ex.Message)
            strReturnFlag = "N"
        Finally
            ' The connection is closed on both paths, and the caller decides what to do from "Y"
            ' or "N".
            SqlConn.Close()
        End Try
        Return strReturnFlag
    End Function


End Class
