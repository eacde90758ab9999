Namespace DB.BaseSql.DAT

    ' Pay headers (actPay) and pay lines (actPayVisa). Every member runs on the caller's command,
    ' transaction and open connection; the caller commits or rolls back.
    Public Class BasePayMDL

        ' Binds the caller's command to its connection and transaction and gives it the statement.
        Private Shared Sub SetCmd(ByVal parCmd As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parConn As SqlConnection, ByVal parSql As String)
            ' Called first by every statement method, so the one command object the caller passes
            ' can carry each statement in turn on the caller's connection and transaction.
            parCmd.Connection = parConn
            parCmd.Transaction = parTrans
            parCmd.CommandType = CommandType.Text
            parCmd.CommandText = parSql
            ' Parameters left from an earlier statement on the same command would otherwise be
            ' sent again alongside the new ones. The statement methods therefore add their
            ' parameters only after this call.
            parCmd.Parameters.Clear()
        End Sub

        ''' <summary>
        ''' Turns Nothing into DBNull.Value so the column gets SQL NULL; a parameter whose value is
        ''' Nothing is not sent at all by ADO.NET. Any other value, an empty string included, is
        ''' passed through unchanged.
        ''' </summary>
        Private Shared Function DBValue(ByVal parValue As Object) As Object
            If parValue Is Nothing Then Return DBNull.Value
            Return parValue
        End Function

        ' Removes the pay header parAcmYear/parAcmNo, pay year parPayYear, number parPayNo.
        ' parUserName (the signed-in user) has no column to go to: it is not used.
        Public Shared Sub DeleteActPayData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer, ByVal parPayNo As Integer,
                                           ByVal parUserName As String, ByVal parCmd As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parConn As SqlConnection)
            ' Only the header row goes; the pay's lines in actPayVisa are removed separately
            ' through DeleteActPayVisaData. A key that matches no row deletes nothing and raises
            ' no error.
            Dim strSql As String = " Delete From actPay Where acmYear=@acmYear And acmNo=@acmNo And acpPayYear=@acpPayYear And acpPayNo=@acpPayNo "
            SetCmd(parCmd, parTrans, parConn, strSql)
            With parCmd.Parameters
                .Add(New SqlParameter("@acmYear", parAcmYear))
                .Add(New SqlParameter("@acmNo", parAcmNo))
                .Add(New SqlParameter("@acpPayYear", parPayYear))
                .Add(New SqlParameter("@acpPayNo", parPayNo))
            End With
            ' The affected-row count is not checked, so deleting a header that is already gone
            ' passes silently.
            parCmd.ExecuteNonQuery()
            ' Leaves the shared command without this statement's parameters for whatever the
            ' caller runs next on it.
            parCmd.Parameters.Clear()
        End Sub

        ' Removes every line of the pay under parAcmNo1.
        ' Positions 6 and 7 (always 0) cannot be told from the callers: they filter nothing.
        Public Shared Sub DeleteActPayVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer, ByVal parPayNo As Integer,
                                               ByVal parAcmNo1 As Integer, ByVal parNo6 As Integer, ByVal parNo7 As Integer,
                                               ByVal parCmd As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parConn As SqlConnection)
            ' The key includes acmNo1 but no line number, so one call clears every line of that
            ' pay under that acmNo1, whatever its acvNo.
            Dim strSql As String = " Delete From actPayVisa Where acmYear=@acmYear And acmNo=@acmNo And acmNo1=@acmNo1 And acpPayYear=@acpPayYear And acpPayNo=@acpPayNo "
            SetCmd(parCmd, parTrans, parConn, strSql)
            With parCmd.Parameters
                .Add(New SqlParameter("@acmYear", parAcmYear))
                .Add(New SqlParameter("@acmNo", parAcmNo))
                .Add(New SqlParameter("@acmNo1", parAcmNo1))
                .Add(New SqlParameter("@acpPayYear", parPayYear))
                .Add(New SqlParameter("@acpPayNo", parPayNo))
            End With
            parCmd.ExecuteNonQuery()
            parCmd.Parameters.Clear()
        End Sub

        ' Writes a pay header. Stored: keys (1-4), pay date (7), kind (8), work unit (9), team (11),
        ' marking unit (12) and user (14), amount (15), memo (16), created time and user (21, 22),
        ' pass flag (25). The other positions cannot be told from the one caller: they are not stored.
        Public Shared Sub InsertActPayData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer, ByVal parPayNo As Integer,
                                           ByVal par5 As Object, ByVal par6 As Object, ByVal parPayDate As Object, ByVal parPayKind As String,
                                           ByVal parWorkUnitNo As String, ByVal par10 As Object, ByVal parTeaCode As String, ByVal parMarkUnitNo As String,
                                           ByVal par13 As Object, ByVal parMarkUserNo As String, ByVal parMoney As Object, ByVal parMemo As String,
                                           ByVal par17 As Object, ByVal par18 As Object, ByVal par19 As Object, ByVal par20 As Object,
                                           ByVal parCreateDTime As Object, ByVal parCreateUser As String, ByVal par23 As Object, ByVal par24 As Object,
                                           ByVal parPassFlag As String, ByVal par26 As Object, ByVal par27 As Object, ByVal par28 As Object,
                                           ByVal par29 As Object, ByVal par30 As Object, ByVal par31 As Object, ByVal par32 As Object,
                                           ByVal par33 As Object, ByVal par34 As Object, ByVal par35 As Object, ByVal par36 As Object,
                                           ByVal par37 As Object, ByVal par38 As Object,
                                           ByVal parCmd As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parConn As SqlConnection,
                                           ByVal par42 As Object, ByVal par43 As Object, ByVal par44 As Object, ByVal par45 As Object,
                                           ByVal par46 As Object, ByVal par47 As Object, ByVal par48 As Object)
            ' Parameters are bound by name, so the order of the Add calls below need not follow
            ' this column list of fifteen.
            Dim strSql As String = " Insert Into actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayKind, acpPayDate, acpWorkUnitNo, acpTeaCode, " &
                                   " acpMarkUnitNo, acpMarkUserNo, acpMoney, acpMemo, acpPassFlag, CreateDTime, CreateUser) " &
                                   " Values (@acmYear, @acmNo, @acpPayYear, @acpPayNo, @acpPayKind, @acpPayDate, @acpWorkUnitNo, @acpTeaCode, " &
                                   " @acpMarkUnitNo, @acpMarkUserNo, @acpMoney, @acpMemo, @acpPassFlag, @CreateDTime, @CreateUser) "
            SetCmd(parCmd, parTrans, parConn, strSql)
            With parCmd.Parameters
                .Add(New SqlParameter("@acmYear", parAcmYear))
                .Add(New SqlParameter("@acmNo", parAcmNo))
                .Add(New SqlParameter("@acpPayYear", parPayYear))
                .Add(New SqlParameter("@acpPayNo", parPayNo))
                .Add(New SqlParameter("@acpPayKind", DBValue(parPayKind)))
                ' Nothing stores NULL. Otherwise the value is turned into text and parsed with the
                ' invariant culture; a Western year/month/day text such as GetAcmWorkDate builds
                ' parses this way, while text that is no date makes Date.Parse throw. CObj gives
                ' both branches of If the type Object.
                .Add(New SqlParameter("@acpPayDate", SqlDbType.DateTime)).Value = If(parPayDate Is Nothing, DBNull.Value, CObj(Date.Parse(parPayDate & "", Globalization.CultureInfo.InvariantCulture)))
                .Add(New SqlParameter("@acpWorkUnitNo", DBValue(parWorkUnitNo)))
                .Add(New SqlParameter("@acpTeaCode", DBValue(parTeaCode)))
                .Add(New SqlParameter("@acpMarkUnitNo", DBValue(parMarkUnitNo)))
                .Add(New SqlParameter("@acpMarkUserNo", DBValue(parMarkUserNo)))
                ' Val reads digits up to the first character it cannot use, so "1200" gives 1200
                ' but "1,200" gives 1. Nothing or non-numeric text gives 0, never NULL.
                .Add(New SqlParameter("@acpMoney", SqlDbType.Money)).Value = Val(parMoney & "")
                .Add(New SqlParameter("@acpMemo", DBValue(parMemo)))
                .Add(New SqlParameter("@acpPassFlag", DBValue(parPassFlag)))
                ' A Nothing creation time stores NULL; any other value is handed to the DateTime
                ' parameter as given.
                .Add(New SqlParameter("@CreateDTime", SqlDbType.DateTime)).Value = If(parCreateDTime Is Nothing, DBNull.Value, parCreateDTime)
                .Add(New SqlParameter("@CreateUser", DBValue(parCreateUser)))
            End With
            parCmd.ExecuteNonQuery()
            parCmd.Parameters.Clear()
        End Sub

        ' Writes a pay line. Stored: keys (1-9, sub number 10), acmNoPrv (11), plan, outlay year, outlay
        ' code, source, account kind, work item (12-17), pre-pay flag (18), line amount (20), memo (22)
        ' and adjustment amount (25). The other positions cannot be told from the callers: they are not stored.
        Public Shared Sub InsertActPayVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer, ByVal parPayNo As Integer,
                                               ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer,
                                               ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer,
                                               ByVal parAcmNoPrv As Integer, ByVal parPlanCode As String, ByVal parOutlayYear As String,
                                               ByVal parOutlayCode As String, ByVal parBgtSourceCode As String, ByVal parAccKind As String,
                                               ByVal parBizCode As String, ByVal parPrePayFlag As String, ByVal par19 As Object,
                                               ByVal parMoney As Double, ByVal par21 As Object, ByVal parMemo As String,
                                               ByVal par23 As Object, ByVal par24 As Object, ByVal parAdjustMoney As Double,
                                               ByVal par26 As Object, ByVal par27 As Object, ByVal par28 As Object, ByVal par29 As Object,
                                               ByVal par30 As Object, ByVal par31 As Object, ByVal par32 As Object, ByVal par33 As Object,
                                               ByVal parCmd As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parConn As SqlConnection,
                                               ByVal par37 As Object, ByVal par38 As Object, ByVal par39 As Object, ByVal par40 As Object,
                                               ByVal par41 As Object)
            ' Twenty-one columns are written; parameters are again bound by name, not by position.
            Dim strSql As String = " Insert Into actPayVisa (acmYear, acmNo, acmNo1, acmNo2, acmNoPrv, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, " &
                                   " acvMoney, acvAdjustMoney, acvPrePayFlag, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMemo) " &
                                   " Values (@acmYear, @acmNo, @acmNo1, @acmNo2, @acmNoPrv, @acvNo, @acvNo1, @acvNo2, @acpPayYear, @acpPayNo, @acvSubNo, " &
                                   " @acvMoney, @acvAdjustMoney, @acvPrePayFlag, @acvPlanCode, @acvOutlayYear, @acvOutlayCode, @acvBgtSourceCode, @acvAccKind, @acvBizCode, @acvMemo) "
            SetCmd(parCmd, parTrans, parConn, strSql)
            With parCmd.Parameters
                .Add(New SqlParameter("@acmYear", parAcmYear))
                .Add(New SqlParameter("@acmNo", parAcmNo))
                .Add(New SqlParameter("@acmNo1", parAcmNo1))
                .Add(New SqlParameter("@acmNo2", parAcmNo2))
                .Add(New SqlParameter("@acmNoPrv", parAcmNoPrv))
                .Add(New SqlParameter("@acvNo", parAcvNo))
                .Add(New SqlParameter("@acvNo1", parAcvNo1))
                .Add(New SqlParameter("@acvNo2", parAcvNo2))
                .Add(New SqlParameter("@acpPayYear", parPayYear))
                .Add(New SqlParameter("@acpPayNo", parPayNo))
                .Add(New SqlParameter("@acvSubNo", parAcvSubNo))
                ' Both amounts arrive as Double and are stored in Money columns; the adjustment
                ' amount is stored alongside the line amount.
                .Add(New SqlParameter("@acvMoney", SqlDbType.Money)).Value = parMoney
                .Add(New SqlParameter("@acvAdjustMoney", SqlDbType.Money)).Value = parAdjustMoney
                .Add(New SqlParameter("@acvPrePayFlag", DBValue(parPrePayFlag)))
                .Add(New SqlParameter("@acvPlanCode", DBValue(parPlanCode)))
                ' The outlay year arrives as text: "115" stores 115, while Nothing, "" or
                ' non-numeric text stores NULL. Numeric text with a fraction is rounded by CInt,
                ' so "115.5" stores 116.
                .Add(New SqlParameter("@acvOutlayYear", SqlDbType.Int)).Value = If(IsNumeric(parOutlayYear), CObj(CInt(parOutlayYear)), DBNull.Value)
                .Add(New SqlParameter("@acvOutlayCode", DBValue(parOutlayCode)))
                .Add(New SqlParameter("@acvBgtSourceCode", DBValue(parBgtSourceCode)))
                .Add(New SqlParameter("@acvAccKind", DBValue(parAccKind)))
                .Add(New SqlParameter("@acvBizCode", DBValue(parBizCode)))
                .Add(New SqlParameter("@acvMemo", DBValue(parMemo)))
            End With
            parCmd.ExecuteNonQuery()
            parCmd.Parameters.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' Reads values a pay needs before it is written, such as the number the next actPay header
    ''' takes.
    ''' </summary>
    Public Class BasePayVal
        ' The next pay number of commitment parAcmYear/parAcmNo in pay year parPayYear.
        ' Positions 4 and 5 (always Nothing) are taken as connection and transaction (Nothing = own
        ' connection); position 6 cannot be told from the caller and is not used.
        Public Shared Function GetNewPayNoVal(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer,
                                              Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing,
                                              Optional ByVal par6 As Object = Nothing) As Integer
            ' The three keys pick the pays of one commitment in one pay year; the number sequence
            ' restarts for each such group.
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@acmYear", parAcmYear))
            Params.Add(New SqlParameter("@acmNo", parAcmNo))
            Params.Add(New SqlParameter("@acpPayYear", parPayYear))
            ' Max plus one does not fill gaps: with pays 1, 2 and 5 the next is 6. With no pay
            ' yet, IsNull turns the empty Max into 0, so the first number is 1. The number is only
            ' read here, not reserved; it counts as taken once the caller inserts a header with
            ' it.
            Dim DT As DataTable = ToolsFun.MsDbFun.GetDbTable("Select IsNull(Max(acpPayNo),0) As MaxNo From actPay Where acmYear=@acmYear And acmNo=@acmNo And acpPayYear=@acpPayYear", Params, parConn, parTrans)
            ' An aggregate with no Group By always returns exactly one row, so row 0 exists even
            ' when the group has no pays.
            Return CInt(DT.Rows(0)(0)) + 1
        End Function
    End Class
End Namespace
