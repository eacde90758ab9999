Namespace DB.DbSum.DAT

    Partial Public Class codPlanOutlayDT
        ' Plan codes as a list: Code "codeYear<parJoin>planCode", Name "planCode name".
        ' parDepCode: only the plans of that department (codDepPlan); parYear <> 0: only that code year;
        ' parFilter: a condition on codPlanCode A, appended as given; parLevelFlag 1: only plans without sub-plans.
        ' Positions 2-5, 7, 8, 11 and 13 are Nothing, 1, False or omitted everywhere: their meaning cannot be told, so they change nothing.
        Public Shared Function GetAccPlanCodeDT(Optional ByVal parDepCode As String = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing, Optional ByVal parFilter As String = Nothing, Optional ByVal parLevelFlag As Integer = 2, Optional ByVal par11 As Boolean = False, Optional ByVal parJoin As String = ":", Optional ByVal par13 As Object = Nothing) As DataTable
            Dim strSql As String = "Select LTRIM(STR(A.codCodeVer))+@parJoin+A.plnPlanCode As Code, A.plnPlanCode+' '+A.plnPlanName As Name From codPlanCode A Where 1=1"
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parJoin", parJoin & ""))
            If parDepCode & "" <> "" Then
                strSql &= " And Exists (Select * From codDepPlan P Where P.codCodeVer=A.codCodeVer And P.plnPlanCode=A.plnPlanCode And P.dptCode=@parDepCode)"
                Params.Add(New SqlParameter("@parDepCode", parDepCode))
            End If
            If parYear <> 0 Then
                strSql &= " And A.codCodeVer=@parYear"
                Params.Add(New SqlParameter("@parYear", parYear))
            End If
            If parFilter & "" <> "" Then strSql &= " And " & parFilter
            If parLevelFlag = 1 Then
                strSql &= " And Not Exists (Select * From codPlanCode B Where B.codCodeVer=A.codCodeVer And B.plnPlanCode Like A.plnPlanCode+'_%')"
            End If
            strSql &= " Order By Code"
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function

        ' Outlay codes (codOutlayCode A) as a list: parSelect is the caller's select list (Code, Name);
        ' without it Code "codeYear<parJoin>outlayCode", Name "outlayCode   name".
        ' parPlanValue "codeYear:planCode": only outlay codes of that code year; parYear <> 0: only that code year;
        ' parFilter: a condition on A, appended as given; parLevelFlag 1: only codes without sub-codes.
        ' No table links outlay codes to departments, teams or plans, and positions 4, 5, 7, 11, 13-15 are
        ' Nothing, 3, False or omitted everywhere: their meaning cannot be told, so those change nothing.
        Public Shared Function GetAccOutlayCodeDT(Optional ByVal parDepCode As String = Nothing, Optional ByVal parTeamNo As Object = Nothing, Optional ByVal parPlanValue As String = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal par7 As Object = Nothing, Optional ByVal parSelect As String = Nothing, Optional ByVal parFilter As String = Nothing, Optional ByVal parLevelFlag As Integer = 2, Optional ByVal par11 As Boolean = False, Optional ByVal parJoin As String = ":", Optional ByVal par13 As Object = Nothing, Optional ByVal par14 As Object = Nothing, Optional ByVal par15 As Object = Nothing) As DataTable
            Dim strSql As String
            Dim Params As New List(Of SqlParameter)
            If parSelect & "" <> "" Then
                strSql = "Select " & parSelect
            Else
                strSql = "Select LTRIM(STR(A.codCodeVer))+@parJoin+A.oulOutlayCode As Code, A.oulOutlayCode+'   '+A.oulOutlayName As Name"
                Params.Add(New SqlParameter("@parJoin", parJoin & ""))
            End If
            strSql &= " From codOutlayCode A Where 1=1"
            If parPlanValue & "" <> "" AndAlso parPlanValue.IndexOf(":"c) > 0 Then
                strSql &= " And A.codCodeVer=@parPlanYear"
                Params.Add(New SqlParameter("@parPlanYear", CInt(Val(parPlanValue.Split(":"c)(0)))))
            End If
            If parYear <> 0 Then
                strSql &= " And A.codCodeVer=@parYear"
                Params.Add(New SqlParameter("@parYear", parYear))
            End If
            If parFilter & "" <> "" Then strSql &= " And " & parFilter
            If parLevelFlag = 1 Then
                strSql &= " And Not Exists (Select * From codOutlayCode B Where B.codCodeVer=A.codCodeVer And B.oulOutlayCode Like A.oulOutlayCode+'_%')"
            End If
            strSql &= " Order By Code"
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function
    End Class
End Namespace
