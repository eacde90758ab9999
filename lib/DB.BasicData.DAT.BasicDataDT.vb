Namespace DB.BasicData.DAT

    Public Class BasicDataDT
        ' Budget sources as a list: Code bgtSourceCode (no year prefix), Name orgName.
        ' Sources have no code year, and the other positions are always Nothing, 1 or ":": they change nothing.
        Public Shared Function GetBgtSourceDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parYear As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, Optional ByVal parJoin As Object = Nothing, Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing) As DataTable
            Return ToolsFun.MsDbFun.GetDbTable("Select bgtSourceCode As Code, orgName As Name From codBgtSource Order By bgtSourceCode")
        End Function

        ' Departments as a list: Code dptCode, Name dptName; only parDepCode when given, only those not
        ' stopped at parDate when given. Positions 1, 3 and 5-8 are always Nothing, 0 or False: they change nothing.
        Public Shared Function GetDepDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal parDate As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing) As DataTable
            Dim strSql As String = "Select dptCode As Code, dptName As Name From codDepartName Where 1=1"
            Dim Params As New List(Of SqlParameter)
            If parDepCode & "" <> "" Then
                strSql &= " And dptCode=@parDepCode"
                Params.Add(New SqlParameter("@parDepCode", parDepCode))
            End If
            If parDate IsNot Nothing Then
                strSql &= " And (dptStopDate Is Null Or dptStopDate>@parDate)"
                Params.Add(New SqlParameter("@parDate", CDate(parDate)))
            End If
            strSql &= " Order By dptCode"
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function

        ' Account kinds as a list: Code accKind ("1" 經常門, "2" 資本門), Name accKindName.
        ' The five positions are always Nothing: they change nothing.
        Public Shared Function GetAccKindDT(Optional ByVal par1 As Object = Nothing, Optional ByVal par2 As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing) As DataTable
            Return ToolsFun.MsDbFun.GetDbTable("Select accKind As Code, accKindName As Name From codAccKind Order By accKind")
        End Function

        ' Work items of the code year as a list: Code "codeYear<parJoin>bizCode", Name bizName; only those of
        ' department parDepCode when given. Positions 3-5, 7 and 8 are always Nothing: they change nothing.
        Public Shared Function GetBizNameDT(Optional ByVal parDepCode As String = Nothing, Optional ByVal parYear As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal parJoin As String = ":", Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing) As DataTable
            Dim strSql As String = "Select LTRIM(STR(codCodeVer))+@parJoin+bizCode As Code, bizName As Name From codBizCode Where codCodeVer=@parYear"
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parJoin", parJoin & ""))
            Params.Add(New SqlParameter("@parYear", CInt(Val(parYear & ""))))
            If parDepCode & "" <> "" Then
                strSql &= " And dptCode=@parDepCode"
                Params.Add(New SqlParameter("@parDepCode", parDepCode))
            End If
            strSql &= " Order By bizCode"
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function

        ' Plans of the code year as a list: Code "codeYear<parJoin>planCode", Name "planCode name", read
        ' from parTable (always "codPlanCode"); stopped plans (plnStopFlag 'Y') are left out.
        ' Positions 1, 3-6 and 8-11 are always "", Nothing, 1 or False: they change nothing.
        Public Shared Function GetPlanDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parYear As Object = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, Optional ByVal parJoin As String = ":", Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing, Optional ByVal par10 As Object = Nothing, Optional ByVal par11 As Object = Nothing, Optional ByVal parTable As String = "codPlanCode") As DataTable
            Dim strSql As String = "Select LTRIM(STR(A.codCodeVer))+@parJoin+A.plnPlanCode As Code, A.plnPlanCode+' '+A.plnPlanName As Name From " & parTable & " A" & _
                                   " Where A.codCodeVer=@parYear And IsNull(A.plnStopFlag,'N')<>'Y' Order By A.plnPlanCode"
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parJoin", parJoin & ""))
            Params.Add(New SqlParameter("@parYear", CInt(Val(parYear & ""))))
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function
    End Class
End Namespace
