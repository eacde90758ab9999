Namespace DB.LSBAct.DAT

    Partial Public Class BudgetDAT
        ' The over-budget check of CheckBudget.FrieActCheckOverVisaBudget for one grid line, on a connection of its
        ' own: "OK", or "1;message". Plan, outlay and work item come as "codeYear:code" list values.
        ' The other positions (Nothing, -1, 0, False) change nothing.
        Public Shared Function CheckOverBudget(ByVal par1 As Object, ByVal parDate As String, ByVal par3 As Object, ByVal parMonth As Object, ByVal parYear As Integer, ByVal par6 As Object, ByVal parPlanValue As String, ByVal par8 As Object, ByVal parOulValue As String, ByVal parBizValue As String, ByVal parSourceCode As String, ByVal parAccKind As String, ByVal parDepCode As String, ByVal parWorkUnitNo As String, ByVal par15 As Object, ByVal par16 As Object, ByVal par17 As Object, ByVal par18 As Object, ByVal par19 As Object) As String
            Dim strMsg As String = DB.Base.BIZ.CheckBudget.FrieActCheckOverVisaBudget(Nothing, parDate, -1, parMonth, parYear, Nothing, _
                (parPlanValue & "").Substring((parPlanValue & "").IndexOf(":"c) + 1), CInt(Val(parOulValue & "")), _
                Left((parOulValue & "").Substring((parOulValue & "").IndexOf(":"c) + 1), 2), _
                (parBizValue & "").Substring((parBizValue & "").IndexOf(":"c) + 1), parSourceCode, parAccKind, parDepCode, parWorkUnitNo, _
                0, False, False, Nothing, Nothing, Nothing, 0, Nothing)
            Return If(strMsg = "", "OK", "1;" & strMsg)
        End Function
    End Class
End Namespace
