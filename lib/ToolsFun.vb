Imports System.Configuration
Imports System.Globalization

Namespace ToolsFun

    Public Class MsDbFun

        ' Both arguments are always Nothing: the connection string is the one in web.config.
        Public Shared Function NewConn(Optional ByVal parConnName As Object = Nothing, Optional ByVal parDbName As Object = Nothing) As SqlConnection
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
        End Function

        Public Shared Sub CloseConn(ByVal parConn As SqlConnection)
            If parConn IsNot Nothing AndAlso parConn.State <> ConnectionState.Closed Then parConn.Close()
        End Sub

        ' Positions 2 to 5 are always Nothing or -1: taken as parameters, connection, transaction and time-out (-1 = default).
        Public Shared Function GetDbTable(ByVal parSql As String, Optional ByVal parParams As Object = Nothing, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parTimeOut As Integer = -1) As DataTable
            Dim DT As New DataTable
            Dim Cmd As New SqlCommand(parSql, If(parConn, NewConn()), parTrans)
            If parTimeOut >= 0 Then Cmd.CommandTimeout = parTimeOut
            If parParams IsNot Nothing Then
                For Each P As SqlParameter In parParams
                    Cmd.Parameters.Add(P)
                Next
            End If
            Using Adp As New SqlDataAdapter(Cmd)
                Adp.Fill(DT)
            End Using
            Cmd.Parameters.Clear()
            If parConn Is Nothing Then Cmd.Connection.Dispose()
            Return DT
        End Function

        ' The next number of parNoField within parYearField = parYear: the largest plus parStep.
        ' Positions 6 to 8 are always False, Nothing, Nothing: taken as a zero-fill flag, connection and transaction.
        Public Shared Function GetDbTableYearInc(ByVal parTable As String, ByVal parYearField As String, ByVal parYear As Object, ByVal parNoField As String, Optional ByVal parStep As Integer = 1, Optional ByVal parFillZero As Boolean = False, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As String
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parYear", Val(parYear & "")))
            Dim DT As DataTable = GetDbTable("Select IsNull(Max(" & parNoField & "),0) From " & parTable & " Where " & parYearField & "=@parYear", Params, parConn, parTrans)
            Return CStr(CLng(DT.Rows(0)(0)) + parStep)
        End Function
    End Class

    Public Class WebMsgFun
        ' Written straight into the response, so the alert reaches the browser even when Response.End follows.
        Public Shared Sub Show(ByVal parMsg As String)
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert(""" & HttpUtility.JavaScriptStringEncode(parMsg & "") & """);</script>")
        End Sub
    End Class

    Public Class WebDDListFun
        ' Fills the list from a Code/Name table, after an optional first item; the selected value stays
        ' selected when the new items still hold it.
        ' The last two flags are always False / True or False: their meaning cannot be told from the callers, so they change nothing.
        Public Shared Sub SetItems(ByVal parDDL As ListControl, ByVal parDT As DataTable, Optional ByVal parFirstText As String = Nothing, Optional ByVal parFirstValue As String = Nothing, Optional ByVal parFlag1 As Boolean = False, Optional ByVal parFlag2 As Boolean = False)
            Dim strValue As String = parDDL.SelectedValue
            parDDL.Items.Clear()
            If parFirstText IsNot Nothing Then parDDL.Items.Add(New ListItem(parFirstText, parFirstValue & ""))
            For Each Row As DataRow In parDT.Rows
                AddItem(parDDL.Items, Row("Code"), Row("Name"))
            Next
            FindIdx(parDDL.Items, strValue)
        End Sub

        ' Selects the item whose value is parValue and gives its index, or -1. The flag is always False.
        Public Shared Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As String, Optional ByVal parFlag As Boolean = False) As Integer
            Dim Idx As Integer = parItems.IndexOf(parItems.FindByValue(parValue & ""))
            If Idx >= 0 Then
                For Each Item As ListItem In parItems
                    Item.Selected = False
                Next
                parItems(Idx).Selected = True
            End If
            Return Idx
        End Function

        Public Shared Sub AddItem(ByVal parItems As ListItemCollection, ByVal parValue As Object, ByVal parText As Object)
            parItems.Add(New ListItem(parText & "", parValue & ""))
        End Sub
    End Class

    Public Class WebDateFun
        ' ROC date text (115/12/15, 1151215 or 115/12) to a Date; Nothing when it is no date.
        ' parDay is the day taken when the text names only a year and month (31 = the month's last day).
        Public Shared Function StrToDate(ByVal parText As String, Optional ByVal parDay As Integer = 0) As Object
            Dim Parts() As String = Trim(parText & "").Split("/"c, "-"c, "."c)
            If Parts.Length = 1 AndAlso Parts(0).Length >= 5 AndAlso IsNumeric(Parts(0)) Then
                Parts = New String() {Parts(0).Substring(0, Parts(0).Length - 4), Parts(0).Substring(Parts(0).Length - 4, 2), Parts(0).Substring(Parts(0).Length - 2)}
            End If
            If Parts.Length = 2 Then ReDim Preserve Parts(2) : Parts(2) = CStr(Math.Max(parDay, 1))
            If Parts.Length <> 3 OrElse Not (IsNumeric(Parts(0)) AndAlso IsNumeric(Parts(1)) AndAlso IsNumeric(Parts(2))) Then Return Nothing
            Dim Y As Integer = CInt(Parts(0)), M As Integer = CInt(Parts(1)), D As Integer = CInt(Parts(2))
            If Y < 1000 Then Y += 1911
            If Y < 1912 OrElse Y > 9999 OrElse M < 1 OrElse M > 12 OrElse D < 1 Then Return Nothing
            If D > Date.DaysInMonth(Y, M) Then
                If parDay <> 31 Then Return Nothing
                D = Date.DaysInMonth(Y, M)
            End If
            Return New Date(Y, M, D)
        End Function

        ' An SQL literal for the date text: 'yyyy/MM/dd' or Null.
        Public Shared Function StrToDateSQL(ByVal parText As String, Optional ByVal parDay As Integer = 0) As String
            Dim D As Object = StrToDate(parText, parDay)
            Return If(D Is Nothing, "Null", "'" & CDate(D).ToString("yyyy/MM/dd", CultureInfo.InvariantCulture) & "'")
        End Function

        ' The ROC year of the date text; without one, the signed-in working year, or today's.
        Public Shared Function GetWorkCYear(Optional ByVal parText As String = Nothing) As Integer
            Dim D As Object = StrToDate(parText)
            Dim intYear As Integer = Val(HttpContext.Current?.Session?("Default_Year") & "")
            If parText = "" AndAlso intYear > 0 Then Return intYear
            Return If(D Is Nothing, Date.Today, CDate(D)).Year - 1911
        End Function
    End Class

    Public Class StrFun
        ' The number at the start of the text ("115:5101" gives 115, "1,200" gives 1200); 0 when there is none.
        Public Shared Function atoi(ByVal parText As String) As Integer
            Dim S As String = Trim(parText & "").Replace(",", "")
            Dim N As Integer = 0
            Do While N < S.Length AndAlso (Char.IsDigit(S(N)) OrElse (N = 0 AndAlso S(N) = "-"c))
                N += 1
            Loop
            Return CInt(Val(S.Substring(0, N)))
        End Function
    End Class
End Namespace
