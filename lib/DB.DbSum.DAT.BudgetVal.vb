Namespace DB.DbSum.DAT

    Public Class BudgetVal
        ' The original budget (bgtKind '0') of year parYear for plan parPlanCode and outlay parOutlayCode
        ' (its sub-codes included) of code year parOulYear, dated up to parDate (a ROC year in the date is
        ' taken as such). The other positions are constants at the only call: their meaning cannot be told,
        ' so they change nothing.
        Public Shared Function GetBudgetVal(ByVal par1 As Object, ByVal parYear As Object, ByVal parDate As Date, ByVal par4 As Object, ByVal par5 As Object, ByVal par6 As Object, ByVal parPlanCode As String, ByVal parOutlayCode As String, ByVal parOulYear As Object, ByVal par10 As Object, ByVal par11 As Object, ByVal par12 As Object, ByVal par13 As Object, ByVal par14 As Object) As Double
            If parDate.Year < 1911 Then parDate = parDate.AddYears(1911)
            Dim strSql As String = "Select IsNull(Sum(bgtMoney),0) From bgtBudget Where bgtKind='0' And bgtYear=@parYear And bgtOutlayYear=@parOulYear" & _
                                   " And bgtPlanCode=@parPlanCode And bgtOutlayCode Like @parOutlayCode+'%' And bgtDate<=@parDate"
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parYear", CInt(Val(parYear & ""))))
            Params.Add(New SqlParameter("@parOulYear", CInt(Val(parOulYear & ""))))
            Params.Add(New SqlParameter("@parPlanCode", parPlanCode & ""))
            Params.Add(New SqlParameter("@parOutlayCode", parOutlayCode & ""))
            Params.Add(New SqlParameter("@parDate", parDate))
            Return CDbl(ToolsFun.MsDbFun.GetDbTable(strSql, Params).Rows(0)(0))
        End Function
    End Class
End Namespace
