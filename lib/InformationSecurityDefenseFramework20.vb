Namespace InformationSecurityDefenseFramework20

    Public Class Defense_XSS_Net20
        ' Mode 99 is where- or order-text that goes into SQL: only markup is taken out, quotes and comparisons stay.
        ' Modes 0 and 1 (and none) HTML-encode the text; codes, digits and ":" pass unchanged.
        Public Shared Function XSSHtmlEncode_20(ByVal parText As String, Optional ByVal parMode As Integer = 0) As String
            If parMode = 99 Then Return (parText & "").Replace("<", "").Replace(">", "")
            Return HttpUtility.HtmlEncode(parText & "")
        End Function

        ' A copy of the table with every text cell encoded; same columns, same row order.
        Public Shared Function XSSHtmlEncode_20_DT(ByVal parDT As DataTable, Optional ByVal parMode As Integer = 0) As DataTable
            Dim DT As DataTable = parDT.Copy()
            For Each Row As DataRow In DT.Rows
                For Each Col As DataColumn In DT.Columns
                    If Col.DataType Is GetType(String) AndAlso Not IsDBNull(Row(Col)) Then Row(Col) = XSSHtmlEncode_20(Row(Col), parMode)
                Next
            Next
            Return DT
        End Function
    End Class
End Namespace
