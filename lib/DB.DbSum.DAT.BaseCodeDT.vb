Namespace DB.DbSum.DAT

    Public Class BaseCodeDT
        ' Departments (Code dptCode, Name dptName) not stopped by the closing date parStopDate ("yyyy/MM/dd"),
        ' or only parDepCode. Positions 3 and 4 are always Nothing: their meaning cannot be told, so they change nothing.
        Public Shared Function GetDepCodeDT(Optional ByVal parStopDate As String = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing) As DataTable
            Dim strSql As String = "Select dptCode As Code, dptName As Name From codDepartName Where 1=1"
            Dim Params As New List(Of SqlParameter)
            If parStopDate & "" <> "" Then
                strSql &= " And (dptStopDate Is Null Or dptStopDate>@parStopDate)"
                Params.Add(New SqlParameter("@parStopDate", CDate(parStopDate)))
            End If
            If parDepCode & "" <> "" Then
                strSql &= " And dptCode=@parDepCode"
                Params.Add(New SqlParameter("@parDepCode", parDepCode))
            End If
            strSql &= " Order By dptCode"
            Return ToolsFun.MsDbFun.GetDbTable(strSql, Params)
        End Function
    End Class
End Namespace
