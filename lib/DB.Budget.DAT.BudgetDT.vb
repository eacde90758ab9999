Namespace DB.Budget.DAT

    Public Class BudgetDT
        ' Budget-adjustment sets (bgtBudgetSet S) with their source name orgName, oldest first unless
        ' parOrderTxt (" Order By ...") is given; parField is the select list (default S.*, orgName).
        ' Year, number and kind (bgsKind) filter only when given; parWhereTxt (" And ...") is appended as given.
        ' Sets carry no outlay year, budget code or own date filter: positions 4-6 change nothing.
        Public Shared Function GetBudgetSetDT(Optional ByVal parField As String = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal parBgsNo As Integer = 0, Optional ByVal parOulYear As Integer = 0, Optional ByVal parBudgetCode As String = Nothing, Optional ByVal parDate As String = Nothing, Optional ByVal parBgtKind As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
            Dim strSql As String
            Dim Params As New List(Of SqlParameter)
            If parField & "" = "" Then parField = "S.*, O.orgName"
            strSql = "Select " & parField & " From bgtBudgetSet S Left Join codBgtSource O On O.bgtSourceCode=S.bgsBgtSourceCode Where 1=1"
            If parYear <> 0 Then
                strSql &= " And S.bgsYear=@parYear"
                Params.Add(New SqlParameter("@parYear", parYear))
            End If
            If parBgsNo <> 0 Then
                strSql &= " And S.bgsNo=@parBgsNo"
                Params.Add(New SqlParameter("@parBgsNo", parBgsNo))
            End If
            If parBgtKind & "" <> "" Then
                strSql &= " And S.bgsKind=@parBgtKind"
                Params.Add(New SqlParameter("@parBgtKind", parBgtKind & ""))
            End If
            strSql &= parWhereTxt
            If parOrderTxt & "" <> "" Then
                strSql &= parOrderTxt
            Else
                strSql &= " Order By S.bgsYear, S.bgsNo"
            End If
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function

        ' Budget lines (bgtBudget B) with the names the read-only grid shows: bgtDepName, dptName (using unit),
        ' BizName, accKindName, plnPlanName, oulOutlayName. Each filter applies only when given; parWhereTxt is
        ' a two-column array of (column, value) pairs, each an equality on B. Ordered by bgtNo.
        ' Callers give only the year, set number and pairs: the other positions are always Nothing or 0 and change nothing.
        Public Shared Function GetbgtBudgetDT(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal parBgtNo As String = Nothing, Optional ByVal parBgsNo As String = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parWhereTxt As Array = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
            Dim strSql As String
            Dim Params As New List(Of SqlParameter)
            strSql = "Select B.*, D.dptName As bgtDepName, W.dptName As dptName, Z.bizName As BizName, K.accKindName, P.plnPlanName, O.oulOutlayName" & _
                     " From bgtBudget B" & _
                     " Left Join codDepartName D On D.dptCode=B.bgtDepCode" & _
                     " Left Join codDepartName W On W.dptCode=B.bgtWorkUnitNo" & _
                     " Left Join codBizCode Z On Z.codCodeVer=B.bgtOutlayYear And Z.bizCode=B.bgtBizCode" & _
                     " Left Join codAccKind K On K.accKind=B.bgtAccKind" & _
                     " Left Join codPlanCode P On P.codCodeVer=B.bgtOutlayYear And P.plnPlanCode=B.bgtPlanCode" & _
                     " Left Join codOutlayCode O On O.codCodeVer=B.bgtOutlayYear And O.oulOutlayCode=B.bgtOutlayCode" & _
                     " Where 1=1"
            If parYear <> 0 Then
                strSql &= " And B.bgtYear=@parYear"
                Params.Add(New SqlParameter("@parYear", parYear))
            End If
            If parBgsNo & "" <> "" Then
                strSql &= " And B.bgsNo=@parBgsNo"
                Params.Add(New SqlParameter("@parBgsNo", CInt(Val(parBgsNo))))
            End If
            If parWhereTxt IsNot Nothing Then
                For i As Integer = 0 To parWhereTxt.GetUpperBound(0)
                    strSql &= " And B." & parWhereTxt.GetValue(i, 0) & "=@parWhere" & i
                    Params.Add(New SqlParameter("@parWhere" & i, parWhereTxt.GetValue(i, 1)))
                Next
            End If
            strSql &= " Order By B.bgtYear, B.bgtNo"
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function

        ' Month amounts (bgtYear, bgtNo, bgtmMonth, bgtmMoney) of every line of budget-adjustment set parBgsNo,
        ' in line and month order. Positions 1-3 are always Nothing or 0: they change nothing.
        Public Shared Function GetbgtMonthDT(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal parBgsNo As String = Nothing) As DataTable
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parBgsNo", CInt(Val(parBgsNo & ""))))
            Return ToolsFun.MsDbFun.GetDbTable("Select M.bgtYear, M.bgtNo, M.bgtmMonth, M.bgtmMoney From bgtMonth M" & _
                                               " Join bgtBudget B On B.bgtYear=M.bgtYear And B.bgtNo=M.bgtNo" & _
                                               " Where B.bgsNo=@parBgsNo Order By M.bgtYear, M.bgtNo, M.bgtmMonth", Params)
        End Function
    End Class
End Namespace
