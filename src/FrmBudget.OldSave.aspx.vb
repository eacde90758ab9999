Imports System.Data
Imports System.Data.SqlClient
Imports InformationSecurityDefenseFramework20.Defense_XSS_Net20
Imports ToolsFun

Partial Public Class FrmBudget
    Inherits System.Web.UI.Page

        Private Function UpdateEditData_OLD() As String
            '更新
            Dim strSql As String, strReturnFlag As String
            Dim info_conn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
            info_conn.Open()
            Dim info_comm As SqlCommand = info_conn.CreateCommand
            info_comm.CommandType = CommandType.Text
            Dim objTrans As SqlTransaction = info_conn.BeginTransaction()
            info_comm.Connection = info_conn
            info_comm.Transaction = objTrans
            Try

            Dim strOutlayYear As String = ""
            Dim strOutlayCode As String = ""
            Dim strPlanCode As String = ""
            Dim strBizCode As String = ""

            '支出計畫
            If UBound(XSSHtmlEncode_20(DDLOutlay.SelectedValue, 0).Split(Chr(58))) <> 1 Then
                strOutlayYear = "Null"
                strOutlayCode = "Null"
            Else
                strOutlayYear = XSSHtmlEncode_20(DDLOutlay.SelectedValue, 0).Split(Chr(58))(0)
                strOutlayCode = "'" & XSSHtmlEncode_20(DDLOutlay.SelectedValue, 0).Split(Chr(58))(1) & "'"
            End If

            '計畫編號
            If UBound(XSSHtmlEncode_20(DDLPlan.SelectedValue, 0).Split(Chr(58))) <> 1 Then
                strPlanCode = "Null"
            Else
                strOutlayYear = XSSHtmlEncode_20(DDLPlan.SelectedValue, 0).Split(Chr(58))(0)
                strPlanCode = "'" & XSSHtmlEncode_20(DDLPlan.SelectedValue, 0).Split(Chr(58))(1) & "'"
            End If

            If UBound(XSSHtmlEncode_20(DDLBiz.SelectedValue, 0).Split(Chr(58))) <> 1 Then
                strBizCode = "Null"
            Else
                strOutlayYear = XSSHtmlEncode_20(DDLBiz.SelectedValue, 0).Split(Chr(58))(0)
                strBizCode = XSSHtmlEncode_20(DDLBiz.SelectedValue, 0).Split(Chr(58))(1)
            End If

            strSql = " Update bgtBudget Set  "
            strSql &= " bgtDepCode=" & IIf(XSSHtmlEncode_20(DDLDep.SelectedValue, 0) <> "", "'" & Trim(XSSHtmlEncode_20(DDLDep.SelectedValue, 0)) & "'", "Null") & " ,bgtPlanCode= " & strPlanCode
            strSql &= ", bgtOutlayYear=" & strOutlayYear & " , bgtOutlayCode=  " & strOutlayCode & "  "
            strSql &= " , bgtKind='" & XSSHtmlEncode_20(DDLKind.SelectedValue, 0) & "' "
            strSql &= " , bgtIndepFlag= '2'  "
            strSql &= " , bgtMoney =" & FormatNumber(XSSHtmlEncode_20(TBBudget.Text, 0), 0, , , TriState.False) * intUnitDol _
                    & " ,bgtDate= " & WebDateFun.StrToDateSQL(XSSHtmlEncode_20(TBDate.Text, 0), 0)
            strSql &= ", bgtMemo= @bgtMemo  "
            If CBAccount.Enabled Then
                If CBAccount.Checked Then
                    strSql &= " , PassFlag = '" & Trim(IIf(CBAccount.Checked, 1, 0)) & "' " _
                            & " , PassDTime = '" & Format(Now, "yyyy/MM/dd HH:mm") & "'  , PassUser='" & Session("login_UserName") & "' "
                Else
                    strSql &= " , PassFlag = Null , PassDTime = Null  , PassUser=Null "
                End If
            End If

            strSql &= ", bgtTeaCode= " & IIf(Session("Default_TeamNo") & "" = "", "Null", "'" & Session("Default_TeamNo") & "'") & " , bgtMarkUnitNo='" & Session("login_UnitNo") & "' , bgtMarkUserNo= '" & Session("login_UserNo") & "' "
            strSql &= ", bgtWorkUnitNo= " & IIf(XSSHtmlEncode_20(DDLWorkDep.SelectedValue, 0) = "", "Null", "'" & XSSHtmlEncode_20(DDLWorkDep.SelectedValue, 0) & "'") & "  "

            strSql &= ", bgtBgtSourceCode=  " & IIf(XSSHtmlEncode_20(DDLBgtSource.SelectedValue, 0) = "", "Null", "'" & XSSHtmlEncode_20(DDLBgtSource.SelectedValue, 0) & "'") _
                & " , bgtAccKind=" & IIf(XSSHtmlEncode_20(DDLAccKind.SelectedValue, 0) = "", "Null", "'" & XSSHtmlEncode_20(DDLAccKind.SelectedValue, 0) & "'") _
                    & ", bgtBizCode= @tmpBizCode"
            strSql &= " , bgtBgtSourCnt=" & IIf(Val(Replace(XSSHtmlEncode_20(TBBgtSourCnt.Text, 0), ",", "")) = 0, "Null", Val(Replace(XSSHtmlEncode_20(TBBgtSourCnt.Text, 0), ",", "")))
            strSql &= " , bgtKindSet=" & IIf(XSSHtmlEncode_20(DDLBgtKindSet.SelectedValue, 0) = "", "Null", "'" & XSSHtmlEncode_20(DDLBgtKindSet.SelectedValue, 0) & "'")

            strSql &= " , bgtPlanCateCode =" & IIf(strPlanCateCode & "" = "", "Null", strPlanCateCode)
            strSql &= " , ModifyDTime= '" & Format(Now, "yyyy/MM/dd HH:mm") & "', ModifyUser='" & Session("login_UserName") & "'"

            strSql &= " Where bgtNo =" & Trim(XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, 0)) & " And bgtYear=" & Trim(XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, 0))
                info_comm.CommandText = strSql
                With info_comm
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@tmpBizCode", IIf(strBizCode = "Null", DBNull.Value, strBizCode))
                    .Parameters.AddWithValue("@bgtMemo", Trim(TBMemo.Text))
                End With
                info_comm.ExecuteNonQuery()

                UpdateDetail(info_comm)

                objTrans.Commit()
                strReturnFlag = "Y"
            Catch ex As Exception
                WebMsgFun.Show(ex.Message)
                strReturnFlag = "N"
            Finally
                info_conn.Close()
            End Try

            Return strReturnFlag
        End Function

        Private Function UpdateAddData2() As String
            '新增
            Dim strReturnFlag As String, strSql As String
            Dim strOutlayCode As String = "", strOutlayYear As String = "", strPlanCode As String = "", strBizCode As String = ""

            '支出計畫
            If UBound(DDLOutlay.SelectedValue.Split(Chr(58))) <> 1 Then
                strOutlayYear = "Null"
                strOutlayCode = "Null"
            Else
                strOutlayYear = DDLOutlay.SelectedValue.Split(Chr(58))(0)
                strOutlayCode = DDLOutlay.SelectedValue.Split(Chr(58))(1) & "###FIX_SQL###"
            End If

            '計畫編號
            If UBound(DDLPlan.SelectedValue.Split(Chr(58))) <> 1 Then
                strPlanCode = "Null"
            Else
                strOutlayYear = DDLPlan.SelectedValue.Split(Chr(58))(0)
                strPlanCode = DDLPlan.SelectedValue.Split(Chr(58))(1)
            End If

            If UBound(DDLBiz.SelectedValue.Split(Chr(58))) <> 1 Then
                strBizCode = "Null"
            Else
                strOutlayYear = DDLBiz.SelectedValue.Split(Chr(58))(0)
                strBizCode = DDLBiz.SelectedValue.Split(Chr(58))(1)
            End If


            Dim info_conn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
            info_conn.Open()
            Dim info_comm As SqlCommand = info_conn.CreateCommand
            info_comm.CommandType = CommandType.Text
            Dim objTrans As SqlTransaction = info_conn.BeginTransaction()
            info_comm.Connection = info_conn
            info_comm.Transaction = objTrans
            Try


            '新增BGTBUDGET
            strSql = " insert into bgtBudget ( "

            strSql &= "  bgtYear, bgtNo, bgtDepCode, bgtPlanCode, bgtOutlayYear, bgtOutlayCode, bgtKind "
            strSql &= ", bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo "
            strSql &= ", bgtWorkUnitNo "
            strSql &= ", bgtBgtSourceCode, bgtAccKind, bgtBizCode"
            strSql &= " , bgtIndepFlag,  bgtMoney,  bgtDate, bgtMemo"
            If strShowType = "0" Or CBAccount.Checked Then
                strSql &= " , PassFlag, PassDTime, PassUser "
            End If
            strSql &= " , CreateDTime, CreateUser, bgtKindSet, bgtPlanCateCode "
            strSql &= " , bgtBgtSourCnt "

            strSql &= " ) Values ( "
            strSql &= " @bgtYear, " & Trim(LBBgtNo.Text) & ", @bgtDepCode, @bgtPlanCode, @bgtOutlayYear" _
                    & " ,  " & strOutlayCode _
                    & " "
            strSql &= ", @bgtKind, @bgtTeaCode, @bgtMarkUnitNo, @bgtMarkUserNo, @bgtWorkUnitNo"
            strSql &= ", @bgtBgtSourceCode, @bgtAccKind, @tmpBizCode"
            strSql &= ",   '2'  , " & FormatNumber(TBBudget.Text, 0, , , TriState.False) * intUnitDol _
                    & " , " & WebDateFun.StrToDateSQL(TBDate.Text, 0) _
                    & ", @bgtMemo  "
            If strShowType = "0" Or CBAccount.Checked Then
                strSql &= " ,  '" & Trim(IIf(CBAccount.Checked, 1, 0)) & "' ,  '" & Format(Now, "yyyy/MM/dd HH:mm") & "'  , @CreateUser "
            End If

            strSql &= " ,  '" & Format(Now, "yyyy/MM/dd HH:mm") & "', @CreateUser, @bgtKindSet"
            strSql &= ", " & IIf(strPlanCateCode & "" = "", "Null", strPlanCateCode) & vbCrLf
            strSql &= " ," & IIf(Val(Replace(TBBgtSourCnt.Text, ",", "")) = 0, "Null", Val(Replace(TBBgtSourCnt.Text, ",", "")))
            strSql &= ")"

            If strOutlayCode <> "Null" Then
                strSql = strSql.Replace(strOutlayCode, "@tmpOulCode")
                info_comm.Parameters.AddWithValue("@tmpOulCode", strOutlayCode.Split("#"c)(0))
            End If
            info_comm.Parameters.AddWithValue("@bgtYear", tb_year.Text)
            info_comm.Parameters.AddWithValue("@bgtMemo", Trim(TBMemo.Text))
            With info_comm.Parameters
                .AddWithValue("@bgtDepCode", IIf(DDLDep.SelectedValue <> "", Trim(DDLDep.SelectedValue), DBNull.Value))
                .AddWithValue("@bgtPlanCode", IIf(Trim(strPlanCode) = "Null", DBNull.Value, Trim(strPlanCode)))
                .AddWithValue("@bgtOutlayYear", IIf(strOutlayYear = "Null", DBNull.Value, strOutlayYear))
                .AddWithValue("@bgtKind", IIf(DDLKind.SelectedValue = "", DBNull.Value, DDLKind.SelectedValue))
                .AddWithValue("@bgtTeaCode", IIf(Session("Default_TeamNo") & "" = "", DBNull.Value, Session("Default_TeamNo") & ""))
                .AddWithValue("@bgtMarkUnitNo", Session("login_UnitNo") & "")
                .AddWithValue("@bgtMarkUserNo", Session("login_UserNo") & "")
                .AddWithValue("@bgtWorkUnitNo", IIf(DDLWorkDep.SelectedValue = "", DBNull.Value, DDLWorkDep.SelectedValue))
                .AddWithValue("@bgtBgtSourceCode", IIf(DDLBgtSource.SelectedValue = "", DBNull.Value, DDLBgtSource.SelectedValue))
                .AddWithValue("@bgtAccKind", IIf(DDLAccKind.SelectedValue = "", DBNull.Value, DDLAccKind.SelectedValue))
                .AddWithValue("@tmpBizCode", IIf(strBizCode = "Null", DBNull.Value, strBizCode))
                .AddWithValue("@CreateUser", Session("login_UserName") & "")
                .AddWithValue("@bgtKindSet", IIf(DDLBgtKindSet.SelectedValue = "", DBNull.Value, DDLBgtKindSet.SelectedValue))
            End With
                info_comm.CommandText = strSql
                info_comm.ExecuteNonQuery()

                UpdateDetail(info_comm)


                objTrans.Commit()
                strReturnFlag = "Y"
            Catch ex As Exception
                WebMsgFun.Show(ex.Message)
                strReturnFlag = "N"
            Finally
                info_conn.Close()
            End Try
            Return strReturnFlag
        End Function


End Class
