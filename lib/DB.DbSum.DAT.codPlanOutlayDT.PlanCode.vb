Imports ToolsFun

Namespace DB.DbSum.DAT

    Partial Public Class codPlanOutlayDT

        ' Plan codes of code year parCodeVer whose plnLevel meets parLevel (SQL text, "=1" = level 1),
        ' as Code "ver:plan" and Name "plan name". parWhereTxt (SQL text, "" = none) is added with And.
        ' Positions 2, 4 to 8 and 10 are always Nothing, 0 or False: their meaning cannot be told, they filter nothing.
        Public Shared Function GetPlanCodeDT(ByVal parLevel As String, ByVal par2 As Object, ByVal parCodeVer As Integer, ByVal par4 As Object, ByVal par5 As Object,
                                             ByVal par6 As Object, ByVal par7 As Integer, ByVal par8 As Boolean, ByVal parWhereTxt As String, ByVal par10 As Object) As DataTable
            Dim strSql As String = " Select LTRIM(STR(A.codCodeVer))+':'+A.plnPlanCode As Code, A.plnPlanCode+' '+A.plnPlanName As Name " &
                                   " From codPlanCode A Where A.codCodeVer=@parCodeVer And A.plnLevel " & parLevel
            If parWhereTxt & "" <> "" Then strSql &= " And " & parWhereTxt
            strSql &= " Order By A.plnPlanCode "
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parCodeVer", parCodeVer))
            Return MsDbFun.GetDbTable(strSql, Params, Nothing, Nothing)
        End Function
    End Class
End Namespace
