Imports System.Globalization

Namespace DB.Base.BIZ

    Public Module BaseBiz
        ' A Western date (a Date, or date text as the database or a grid gives it) as ROC text: 115/12/15.
        ' Text that is no date (an empty grid cell) gives "".
        Public Function WDateToCDate(ByVal parDate As Object) As String
            Dim D As Date
            If TypeOf parDate Is Date Then
                D = parDate
            ElseIf Not Date.TryParse(parDate & "", D) Then
                Return ""
            End If
            Return (D.Year - 1911) & "/" & D.ToString("MM/dd", CultureInfo.InvariantCulture)
        End Function
    End Module

    Public Class DataSetHelper
        ' The distinct combinations of the named columns, in the order they first appear.
        Public Function SelectDistinct(ByVal parDT As DataTable, ByVal ParamArray parColumns() As String) As DataTable
            Return parDT.DefaultView.ToTable(True, parColumns)
        End Function
    End Class

    Public Class Wording
        Public Const All As String = "全部"
        Public Const PleaseSelect As String = "請選擇"
    End Class
End Namespace
