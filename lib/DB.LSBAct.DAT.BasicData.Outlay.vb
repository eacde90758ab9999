Namespace DB.LSBAct.DAT

    Partial Public Class BasicData
        ' Outlay codes of code year parYear as a list: Code "codeYear<parJoin>outlayCode", Name "outlayCode name".
        ' The current choice (parOulName, parOulNo) and the other positions (Nothing, today, 0, True) leave the
        ' list unchanged: their meaning cannot be told from the callers.
        Public Shared Function GetOutlayDT(Optional ByVal par1 As Object = Nothing, Optional ByVal parYear As Object = Nothing, Optional ByVal parDate As Object = Nothing, Optional ByVal parOulName As String = Nothing, Optional ByVal parOulNo As String = Nothing, Optional ByVal par6 As Object = Nothing, Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing, Optional ByVal parJoin As String = ":", Optional ByVal par10 As Object = Nothing, Optional ByVal par11 As Object = Nothing, Optional ByVal par12 As Object = Nothing) As DataTable
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parJoin", parJoin & ""))
            Params.Add(New SqlParameter("@parYear", CInt(Val(parYear & ""))))
            Return ToolsFun.MsDbFun.GetDbTable("Select LTRIM(STR(codCodeVer))+@parJoin+oulOutlayCode As Code, oulOutlayCode+' '+oulOutlayName As Name" & _
                                               " From codOutlayCode Where codCodeVer=@parYear Order By oulOutlayCode", Params)
        End Function
    End Class
End Namespace
