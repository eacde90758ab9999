Namespace DB.Base.BIZ

    Public Class CheckBudget
        ' For one account (year, plan, outlay year, outlay code's first two characters parOulCode, source, account
        ' kind): "" when the money committed on it (actVisa lines of approved commitments of year parYear) stays
        ' within its budget (bgtBudget lines of that year other than kinds 1-3, which only spread the budget),
        ' else a message naming plan, outlay and both amounts. Runs on parConn and parTrans (rows of the same
        ' save count). Work item, departments, date and the other positions (Nothing, -1, month, 0, False) do not
        ' narrow the account: a line without a work item still draws on its plan's budget.
        Public Shared Function FrieActCheckOverVisaBudget(ByVal par1 As Object, ByVal parDate As String, ByVal par3 As Object, ByVal parMonth As Object, ByVal parYear As Integer, ByVal par6 As Object, ByVal parPlanCode As String, ByVal parOulYear As Integer, ByVal parOulCode As String, ByVal parBizCode As String, ByVal parSourceCode As String, ByVal parAccKind As String, ByVal parDepCode As String, ByVal parWorkUnitNo As String, ByVal par15 As Object, ByVal par16 As Object, ByVal par17 As Object, ByVal parConn As SqlConnection, ByVal par19 As Object, ByVal par20 As Object, ByVal par21 As Object, ByVal parTrans As SqlTransaction) As String
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parYear", parYear))
            Params.Add(New SqlParameter("@parOulYear", parOulYear))
            Params.Add(New SqlParameter("@parPlanCode", parPlanCode & ""))
            Params.Add(New SqlParameter("@parOulCode", parOulCode & "%"))
            Params.Add(New SqlParameter("@parSourceCode", parSourceCode & ""))
            Params.Add(New SqlParameter("@parAccKind", parAccKind & ""))
            Dim DT As DataTable = ToolsFun.MsDbFun.GetDbTable( _
                "Select (Select IsNull(Sum(bgtMoney),0) From bgtBudget Where bgtYear=@parYear And bgtOutlayYear=@parOulYear" & _
                "   And IsNull(bgtPlanCode,'')=@parPlanCode And bgtOutlayCode Like @parOulCode" & _
                "   And IsNull(bgtBgtSourceCode,'')=@parSourceCode And IsNull(bgtAccKind,'')=@parAccKind" & _
                "   And IsNull(bgtKind,'0') Not In ('1','2','3')) As BudgetMoney," & _
                " (Select IsNull(Sum(V.acvMoney),0) From actVisa V Join actMain M On M.acmYear=V.acmYear And M.acmNo=V.acmNo" & _
                "   Where V.acmYear=@parYear And M.acmPassFlag='1' And V.acvOutlayYear=@parOulYear" & _
                "   And IsNull(V.acvPlanCode,'')=@parPlanCode And V.acvOutlayCode Like @parOulCode" & _
                "   And IsNull(V.acvBgtSourceCode,'')=@parSourceCode And IsNull(V.acvAccKind,'')=@parAccKind) As VisaMoney", _
                Params, parConn, parTrans)
            Dim BudgetMoney As Double = Val(DT.Rows(0)("BudgetMoney") & "")
            Dim VisaMoney As Double = Val(DT.Rows(0)("VisaMoney") & "")
            If VisaMoney <= BudgetMoney Then Return ""
            Return "計畫代碼：" & parPlanCode & "用途別：" & parOulCode & "：已簽證金額($" & Format(VisaMoney, "#,0") & ")超過預算金額($" & Format(BudgetMoney, "#,0") & ")"
        End Function
    End Class

    Public Class ReportFun
        ' The caller's select list parSelect (aggregates over unqualified bgtBudget columns) over the bgtBudget
        ' lines of year parYear, outlay year parOulYear (when > 0), source parSourceCode, account kind parAccKind,
        ' plans starting with parPlanCode and outlay codes starting with parOulCode; on parConn and parTrans.
        ' The set's date and the other positions (Nothing, -1, False, 0) do not limit the sum.
        Public Shared Function GetBudgetDT(ByVal parTrans As SqlTransaction, ByVal parDate As String, ByVal par3 As Object, ByVal par4 As Object, ByVal par5 As Object, ByVal parYear As Integer, ByVal par7 As Object, ByVal parOulYear As Integer, ByVal parSourceCode As String, ByVal parAccKind As String, ByVal par11 As Object, ByVal par12 As Object, ByVal par13 As Object, ByVal parPlanCode As String, ByVal parOulCode As String, ByVal parSelect As String, ByVal par17 As Object, ByVal par18 As Object, ByVal par19 As Object, ByVal par20 As Object, ByVal par21 As Object, ByVal par22 As Object, ByVal par23 As Object, ByVal par24 As Object, ByVal parConn As SqlConnection) As DataTable
            Dim strSql As String = "Select " & parSelect & " From bgtBudget Where bgtYear=@parYear" & _
                                   " And IsNull(bgtBgtSourceCode,'')=@parSourceCode And IsNull(bgtAccKind,'')=@parAccKind" & _
                                   " And bgtPlanCode Like @parPlanCode And bgtOutlayCode Like @parOulCode"
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parYear", parYear))
            Params.Add(New SqlParameter("@parSourceCode", parSourceCode & ""))
            Params.Add(New SqlParameter("@parAccKind", parAccKind & ""))
            Params.Add(New SqlParameter("@parPlanCode", parPlanCode & "%"))
            Params.Add(New SqlParameter("@parOulCode", parOulCode & "%"))
            If parOulYear > 0 Then
                strSql &= " And bgtOutlayYear=@parOulYear"
                Params.Add(New SqlParameter("@parOulYear", parOulYear))
            End If
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params, parConn, parTrans)
        End Function
    End Class
End Namespace
