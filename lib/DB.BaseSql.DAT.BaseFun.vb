Namespace DB.BaseSql.DAT

    Public Class BaseFun
        ' Reads the month and day of the ROC date text into parMonth and parDay (Nothing when it is no date)
        ' and its Western date text into parDate. The year is the caller's working year.
        Public Shared Sub GetAcmWorkDate(ByVal parYear As Integer, ByVal parText As String, ByRef parMonth As Object, ByRef parDay As Object, ByRef parDate As String)
            Dim D As Object = ToolsFun.WebDateFun.StrToDate(parText)
            If D Is Nothing Then
                parMonth = Nothing : parDay = Nothing : parDate = ""
            Else
                parMonth = CDate(D).Month : parDay = CDate(D).Day
                parDate = (parYear + 1911) & "/" & parMonth & "/" & parDay
            End If
        End Sub

        ' The closing date of the working year and month: the month's last day as yyyy/MM/dd.
        Public Shared Function GetBasicDataStopDate(ByVal parYear As Integer, ByVal parMonth As Integer) As String
            If parMonth < 1 OrElse parMonth > 12 Then parMonth = 12
            Dim D As New Date(parYear + 1911, parMonth, Date.DaysInMonth(parYear + 1911, parMonth))
            Return D.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
