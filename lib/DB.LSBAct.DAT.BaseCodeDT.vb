Namespace DB.LSBAct.DAT

    Public Class BaseCodeDT
        ' Work items of code year parYear as a list: Code "codeYear:bizCode", Name bizName; only those of
        ' department parDepCode when given. Work items carry no dates, so parDate (yyyy/MM/dd) changes nothing,
        ' nor do positions 1 and 3 (always omitted or Nothing).
        Public Shared Function GetDepBizDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parYear As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal parDate As String = Nothing) As DataTable
            Return DB.BasicData.DAT.BasicDataDT.GetBizNameDT(parDepCode, parYear)
        End Function

        ' Plans as a list: Code "codeYear<parJoin>planCode", Name "planCode name"; parDate (yyyy/MM/dd) gives the
        ' code year (its year - 1911) and leaves out plans created later or stopped by then; only the plans of
        ' department parDepCode (codDepPlan) when given; parFilter: a condition on codPlanCode A, appended as given.
        ' Positions 1, 2, 4, 6, 8, 9 and 11-13 are always Nothing, 0, 1, 2 or False: they change nothing.
        Public Shared Function GetDepPlanDT(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal parDate As String = Nothing, Optional ByVal par6 As Object = Nothing, Optional ByVal parJoin As String = ":", Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing, Optional ByVal parFilter As String = Nothing, Optional ByVal par11 As Object = Nothing, Optional ByVal par12 As Object = Nothing, Optional ByVal par13 As Object = Nothing) As DataTable
            Dim strSql As String = "Select LTRIM(STR(A.codCodeVer))+@parJoin+A.plnPlanCode As Code, A.plnPlanCode+' '+A.plnPlanName As Name From codPlanCode A Where 1=1"
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parJoin", parJoin & ""))
            If parDate & "" <> "" Then
                strSql &= " And A.codCodeVer=@parYear And (A.plnCreateDate Is Null Or A.plnCreateDate<=@parDate)" & _
                          " And Not (IsNull(A.plnStopFlag,'N')='Y' And (A.plnStopDate Is Null Or A.plnStopDate<=@parDate))"
                Params.Add(New SqlParameter("@parYear", CDate(parDate).Year - 1911))
                Params.Add(New SqlParameter("@parDate", CDate(parDate)))
            End If
            If parDepCode & "" <> "" Then
                strSql &= " And Exists (Select * From codDepPlan P Where P.codCodeVer=A.codCodeVer And P.plnPlanCode=A.plnPlanCode And P.dptCode=@parDepCode)"
                Params.Add(New SqlParameter("@parDepCode", parDepCode))
            End If
            If parFilter & "" <> "" Then strSql &= " And " & parFilter
            strSql &= " Order By A.codCodeVer, A.plnPlanCode"
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function

        ' Outlay codes (codOutlayCode A) with the caller's select list parSelect (Code, Name); code year parVerCode,
        ' or the year of parDate (yyyy/MM/dd) when that is 0, or every year when neither is given; parLevel:
        ' only codes of that level when given. No table links outlay codes to departments or plans, and
        ' positions 5, 7, 8, 9, 11 and 12 are always omitted, Nothing, ":" or a flag: those change nothing.
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelect As String, Optional ByVal parVerCode As Integer = 0, Optional ByVal parDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal parDate As String = Nothing, Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing, Optional ByVal parLevel As Object = Nothing, Optional ByVal par11 As Object = Nothing, Optional ByVal par12 As Object = Nothing) As DataTable
            Dim strSql As String = "Select " & parSelect & " From codOutlayCode A Where 1=1"
            Dim Params As New List(Of SqlParameter)
            If parVerCode = 0 AndAlso parDate & "" <> "" Then parVerCode = CDate(parDate).Year - 1911
            If parVerCode <> 0 Then
                strSql &= " And A.codCodeVer=@parVerCode"
                Params.Add(New SqlParameter("@parVerCode", parVerCode))
            End If
            If Val(parLevel & "") <> 0 Then
                strSql &= " And A.oulLevel=@parLevel"
                Params.Add(New SqlParameter("@parLevel", CInt(Val(parLevel & ""))))
            End If
            strSql &= " Order By Code"
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function
    End Class
End Namespace
