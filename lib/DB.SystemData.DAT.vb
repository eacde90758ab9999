Namespace DB.SystemData.DAT

    Public Class SysDataDT
        ' The menu row's PK_MnuNo and mnuMode; an empty list when the menu number is unknown.
        ' The second argument is always Nothing.
        Public Shared Function GetMenuModeDT(ByVal parMnuNo As String, Optional ByVal parUserNo As Object = Nothing) As SortedList
            Dim Result As New SortedList
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@MnuNo", parMnuNo & ""))
            Dim DT As DataTable = ToolsFun.MsDbFun.GetDbTable("Select PK_MnuNo, mnuMode From sysMenu Where PK_MnuNo=@MnuNo", Params)
            If DT.Rows.Count > 0 Then
                Result("PK_MnuNo") = DT.Rows(0)("PK_MnuNo") & ""
                Result("mnuMode") = DT.Rows(0)("mnuMode") & ""
            End If
            Return Result
        End Function
    End Class
End Namespace
