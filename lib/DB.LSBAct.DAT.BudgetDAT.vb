Namespace DB.LSBAct.DAT

    Partial Public Class BudgetDAT
        ' parKind 1: budget lines (bgtBudget A) with the names the budget page shows, newest first unless
        ' parOrderTxt (" Order By ...") is given; parKind 2: their month amounts, ordered by month.
        ' parWhereTxt (" and ...") is appended as given after the function's own conditions, with its parameters parParams.
        ' parPlanValue is "codeYear:planCode"; bgtNo and year filter only when given.
        Public Shared Function GetBudgetDT(ByVal parKind As Integer, Optional ByVal parBgtNo As Object = Nothing, Optional ByVal parYear As Object = Nothing, Optional ByVal parPlanValue As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parParams As List(Of SqlParameter) = Nothing) As DataTable
            Dim strSql As String
            Dim Params As New List(Of SqlParameter)
            ' Both queries alias bgtBudget as A, so the bgtNo, year and plan filters added below
            ' work for either kind. Any parKind other than 1 takes the month branch.
            If parKind = 1 Then
                strSql = "Select A.bgtNo, A.bgtYear, A.bgtDate, A.bgtKindSet, D.dptName As depName, A.bgtDepCode, A.bgtWorkUnitNo, W.dptName As WorkDepName," & _
                         " S.orgName, A.bgtBgtSourceCode, A.bgtBgtSourCnt, K.accKindName, A.bgtAccKind, Z.bizName As BizName, A.bgtOutlayYear, A.bgtBizCode," & _
                         " A.bgtPlanCode, P.plnPlanName As PlanName, A.bgtOutlayCode, O.oulOutlayName As oulName, A.bgtMoney, A.bgtMemo, A.bgtKind, A.bgtIndepFlag, A.PassFlag" & _
                         " From bgtBudget A" & _
                         " Left Join codDepartName D On D.dptCode=A.bgtDepCode" & _
                         " Left Join codDepartName W On W.dptCode=A.bgtWorkUnitNo" & _
                         " Left Join codBgtSource S On S.bgtSourceCode=A.bgtBgtSourceCode" & _
                         " Left Join codAccKind K On K.accKind=A.bgtAccKind" & _
                         " Left Join codBizCode Z On Z.codCodeVer=A.bgtOutlayYear And Z.bizCode=A.bgtBizCode" & _
                         " Left Join codPlanCode P On P.codCodeVer=A.bgtOutlayYear And P.plnPlanCode=A.bgtPlanCode" & _
                         " Left Join codOutlayCode O On O.codCodeVer=A.bgtOutlayYear And O.oulOutlayCode=A.bgtOutlayCode" & _
                         " Where 1=1"
            Else
                ' The inner join keeps only month rows whose budget line exists. It also lets the
                ' filters on A narrow the month rows.
                strSql = "Select M.bgtYear, M.bgtNo, M.bgtmMonth, M.bgtmMoney From bgtMonth M" & _
                         " Join bgtBudget A On A.bgtYear=M.bgtYear And A.bgtNo=M.bgtNo Where 1=1"
            End If
            ' Each filter is added only when its value is non-empty. Val reads the leading number,
            ' so "12" gives 12 and non-numeric text gives 0.
            If parBgtNo & "" <> "" Then
                strSql &= " And A.bgtNo=@parBgtNo"
                Params.Add(New SqlParameter("@parBgtNo", CInt(Val(parBgtNo & ""))))
            End If
            If parYear & "" <> "" Then
                strSql &= " And A.bgtYear=@parYear"
                Params.Add(New SqlParameter("@parYear", CInt(Val(parYear & ""))))
            End If
            ' The text before the first colon is the year and the rest is the plan. For example,
            ' "115:5101" gives year 115 and plan "5101". Without a colon, both parts are built
            ' from the whole text.
            If parPlanValue & "" <> "" Then
                strSql &= " And A.bgtOutlayYear=@parOulYear And A.bgtPlanCode=@parPlanCode"
                Params.Add(New SqlParameter("@parOulYear", CInt(Val(parPlanValue.Split(":"c)(0)))))
                Params.Add(New SqlParameter("@parPlanCode", parPlanValue.Substring(parPlanValue.IndexOf(":"c) + 1)))
            End If
            ' The caller's text goes after the function's own filters and before the ordering, so
            ' it can only add conditions. Its parameters are added after the function's own, so
            ' their names must differ from @parBgtNo, @parYear, @parOulYear and @parPlanCode.
            strSql &= parWhereTxt
            If parParams IsNot Nothing Then Params.AddRange(parParams)
            ' Any non-empty parOrderTxt replaces the default ordering for both kinds.
            If parOrderTxt & "" <> "" Then
                strSql &= parOrderTxt
            ElseIf parKind = 1 Then
                ' Newest first: a line just added is the first row, which BtnSave_Click selects.
                strSql &= " Order By A.bgtYear Desc, A.bgtNo Desc"
            Else
                ' Without a bgtNo filter, month rows of different lines are interleaved, ordered
                ' only by month.
                strSql &= " Order By M.bgtmMonth"
            End If
            ' Params may be empty when no filter is given, and the query then returns every line
            ' or month row.
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function
    End Class
End Namespace
