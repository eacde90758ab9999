Imports ToolsFun

Namespace DB.DbSum.DAT

    ' Carry-over of commitments (actMain, actMain1/2, actVisa, actVisa1/2 and their "More" lines)
    ' into the next year. The members taking a connection and transaction run inside the caller's
    ' transaction; the caller commits or rolls back.
    Partial Public Class BudgetDT

        ' Columns every visa table has besides its keys.
        Private Const VisaCols As String = "acvMoney, acvMemo, acvPlanCode, acvOutlayCode, acvOutlayYear, acvBgtSourceCode, acvBizCode, acvAccKind, acvBgtKindSet"

        ' Record M has word number @parAcmWordNum: its own, or the one the pages list (top, else source, else own).
        Private Const WordNumSql As String = " @parAcmWordNum In (M.acmWordNum, IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)) "

        ''' <summary>
        ''' Runs one Insert, Update or Delete on the caller's connection inside the caller's
        ''' transaction and returns the affected-row count. Every statement in this class goes
        ''' through here.
        ''' </summary>
        Private Shared Function ExecSql(ByVal parSql As String, ByVal parParams As List(Of SqlParameter), ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction) As Integer
            Dim cmd As New SqlCommand(parSql, parConn, parTrans)
            For Each P As SqlParameter In parParams
                cmd.Parameters.Add(P)
            Next
            Try
                ' For Insert, Update and Delete this is the number of rows written.
                ' ActNoToNextYearRestV1 uses it to tell whether any top-level line was carried.
                Return cmd.ExecuteNonQuery()
            Finally
                ' A SqlParameter can belong to only one command's collection at a time. Clearing
                ' detaches the caller's parameters, even when the statement throws, so the same
                ' list can be passed to the next ExecSql call.
                cmd.Parameters.Clear()
                cmd.Dispose()
            End Try
        End Function

        ' What is still open on a visa line V of level 0, 1 or 2: its amount less every payment on its key.
        Private Shared Function RestSql(ByVal parLevel As Integer) As String
            ' Needs the visa table aliased as V. Payments are matched on the full key, and levels
            ' below parLevel must be 0 in the payment. Example at level 1: amount 1000 with
            ' payments (300, adjust 0) and (200, adjust -50) gives 1000 - 450 = 550. A line with
            ' no payments gets a Null sum, turned into 0, so its rest is its full amount.
            Return " (IsNull(V.acvMoney,0) - IsNull((Select Sum(IsNull(P.acvMoney,0)+IsNull(P.acvAdjustMoney,0)) From actPayVisa P " &
                   " Where P.acmYear=V.acmYear And P.acmNo=V.acmNo And P.acvNo=V.acvNo " &
                   " And P.acmNo1=" & If(parLevel >= 1, "V.acmNo1", "0") & " And P.acvNo1=" & If(parLevel >= 1, "V.acvNo1", "0") &
                   " And P.acmNo2=" & If(parLevel = 2, "V.acmNo2", "0") & " And P.acvNo2=" & If(parLevel = 2, "V.acvNo2", "0") & "),0)) "
        End Function

        ' The deepest visa lines of record @parAcmYear/@parAcmNo (a line with lower-level lines is left out).
        Private Shared Function LeafSql() As String
            ' Uses @parAcmYear and @parAcmNo, so the caller must supply both. Top-level rows
            ' select 0 As acmNo1 so the three parts of the Union line up. Union All keeps every
            ' leaf once, so a parent line and its children are never summed together.
            Return " Select acvNo, 0 As acmNo1, " & VisaCols & " From actVisa V Where acmYear=@parAcmYear And acmNo=@parAcmNo " &
                   "   And Not Exists (Select 1 From actVisa1 C Where C.acmYear=V.acmYear And C.acmNo=V.acmNo And C.acvNo=V.acvNo) " &
                   " Union All Select acvNo, acmNo1, " & VisaCols & " From actVisa1 V Where acmYear=@parAcmYear And acmNo=@parAcmNo " &
                   "   And Not Exists (Select 1 From actVisa2 C Where C.acmYear=V.acmYear And C.acmNo=V.acmNo And C.acmNo1=V.acmNo1 And C.acvNo=V.acvNo And C.acvNo1=V.acvNo1) " &
                   " Union All Select acvNo, acmNo1, " & VisaCols & " From actVisa2 V Where acmYear=@parAcmYear And acmNo=@parAcmNo "
        End Function

        ' Makes the record of parNextYear (0 = the year after parAcmYear) for the approved, open record
        ' with word number parAcmWordNum (WordNumSql; parAcmNo -1 = the first such record of the year not
        ' yet in the next year), holding what
        ' is still open on each visa line, marked as carried (acmBgtKind = parBgtKind) from it.
        ' parPlanCodes (the ticked "ver:plan" level-1 plans): only lines under those plans are carried ("" = all);
        ' parPassFlag True marks the new record approved.
        ' Returns the new acmNo, or
        ' -1 no such record, -2 every such record is already in the next year, -3 nothing open to carry.
        Public Shared Function ActNoToNextYearRestV1(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPassFlag As Boolean,
                                                     ByVal parConn As SqlConnection, ByVal parPlanCodes As String, ByVal parNextYear As Integer, ByVal parBgtKind As String,
                                                     ByVal parTrans As SqlTransaction) As Integer
            ' parNextYear 0 or below means the following year, e.g. parAcmYear 112 gives 113.
            Dim intNextYear As Integer = If(parNextYear > 0, parNextYear, parAcmYear + 1)
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parAcmYear", parAcmYear))
            Params.Add(New SqlParameter("@parAcmWordNum", parAcmWordNum & ""))
            Params.Add(New SqlParameter("@parNextYear", intNextYear))
            ' Carried counts records of the next year that have the same own acmWordNum as M, not
            ' its top or source number.
            Dim strSql As String = " Select M.acmNo, (Select Count(*) From actMain N Where N.acmYear=@parNextYear And N.acmWordNum=M.acmWordNum) As Carried " &
                                   " From actMain M Where M.acmYear=@parAcmYear And " & WordNumSql &
                                   " And IsNull(M.acmPassFlag,'')='1' And IsNull(M.acmFinalKind,'0')='0' "
            ' Only a positive parAcmNo restricts the search to one record. 0 or -1 leaves every
            ' matching record of the year.
            If parAcmNo > 0 Then
                strSql &= " And M.acmNo=@parAcmNo "
                Params.Add(New SqlParameter("@parAcmNo", parAcmNo))
            End If
            ' "Order By 2" sorts on Carried, so records not yet carried (0) come first, lowest
            ' acmNo first. Row 0 is therefore the record to carry.
            Dim DT As DataTable = MsDbFun.GetDbTable(strSql & " Order By 2, M.acmNo ", Params, parConn, parTrans)
            If DT.Rows.Count = 0 Then Return -1
            ' Because of that sort, a carried first row means every matching row is carried.
            If DT.Rows(0)("Carried") > 0 Then Return -2
            Dim intSrcNo As Integer = DT.Rows(0)("acmNo")

            ' The new acmNo is taken within the same connection and transaction, before anything
            ' is written.
            Dim intNewNo As Integer = MsDbFun.GetDbTableYearInc("actMain", "acmYear", intNextYear, "acmNo", 1, False, parConn, parTrans)
            ' The list is rebuilt for the inserts. Every statement below gets all of it, including
            ' parameters it does not reference.
            Params.Clear()
            Params.Add(New SqlParameter("@parAcmYear", parAcmYear))
            Params.Add(New SqlParameter("@parSrcNo", intSrcNo))
            Params.Add(New SqlParameter("@parNextYear", intNextYear))
            Params.Add(New SqlParameter("@parNewNo", intNewNo))
            Params.Add(New SqlParameter("@parBgtKind", parBgtKind & ""))
            Params.Add(New SqlParameter("@parPassFlag", If(parPassFlag, "1", "0")))

            ' Lines under the ticked plans (plan codes after the ":").
            Dim strPlan As String = ""
            ' Counter that gives each ticked plan its own parameter name: @parPlan0, @parPlan1,
            ' and so on.
            Dim intI As Integer = 0
            ' Example: "112:A01, 112:B02" gives "IsNull(V.acvPlanCode,'') Like @parPlan0 Or ...
            ' Like @parPlan1" with values "A01%" and "B02%". Blank entries are skipped. An entry
            ' without ":" is used whole, since IndexOf returns -1 and Substring(0) keeps
            ' everything.
            For Each strCode As String In (parPlanCodes & "").Split(",")
                If Trim(strCode) = "" Then Continue For
                If strPlan <> "" Then strPlan &= " Or "
                strPlan &= " IsNull(V.acvPlanCode,'') Like @parPlan" & intI
                ' The trailing % lets a level-1 plan also match the codes of its sub-plans that
                ' begin with it.
                Params.Add(New SqlParameter("@parPlan" & intI, strCode.Substring(strCode.IndexOf(":") + 1).Trim() & "%"))
                intI += 1
            Next
            ' With no ticked plan strPlan stays empty, so no plan condition is added and every
            ' open line qualifies.
            If strPlan <> "" Then strPlan = " And (" & strPlan & ") "

            ' Deepest lines first: a line is carried when something is open on it, a line with
            ' lower-level lines when one of those was carried.
            ExecSql(" Insert Into actVisa2 (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, " & VisaCols & ") " &
                    " Select @parNextYear, @parNewNo, V.acmNo1, V.acmNo2, V.acvNo, V.acvNo1, V.acvNo2, " & RestSql(2) & ", V.acvMemo, V.acvPlanCode, V.acvOutlayCode, V.acvOutlayYear, V.acvBgtSourceCode, V.acvBizCode, V.acvAccKind, V.acvBgtKindSet " &
                    " From actVisa2 V Where V.acmYear=@parAcmYear And V.acmNo=@parSrcNo And " & RestSql(2) & " > 0 " & strPlan, Params, parConn, parTrans)
            ' A level-1 line is carried in two cases: it has no level-2 lines and its own rest is
            ' above 0 under the plan filter, or one of its level-2 lines was just inserted under
            ' @parNewNo. The second test reads rows written by the actVisa2 insert, so that insert
            ' must run first. A carried level-1 line keeps its own rest as its amount.
            ExecSql(" Insert Into actVisa1 (acmYear, acmNo, acmNo1, acvNo, acvNo1, " & VisaCols & ") " &
                    " Select @parNextYear, @parNewNo, V.acmNo1, V.acvNo, V.acvNo1, " & RestSql(1) & ", V.acvMemo, V.acvPlanCode, V.acvOutlayCode, V.acvOutlayYear, V.acvBgtSourceCode, V.acvBizCode, V.acvAccKind, V.acvBgtKindSet " &
                    " From actVisa1 V Where V.acmYear=@parAcmYear And V.acmNo=@parSrcNo " &
                    " And ( ( Not Exists (Select 1 From actVisa2 C Where C.acmYear=V.acmYear And C.acmNo=V.acmNo And C.acmNo1=V.acmNo1 And C.acvNo=V.acvNo And C.acvNo1=V.acvNo1) " &
                    "         And " & RestSql(1) & " > 0 " & strPlan & " ) " &
                    "    Or Exists (Select 1 From actVisa2 C Where C.acmYear=@parNextYear And C.acmNo=@parNewNo And C.acmNo1=V.acmNo1 And C.acvNo=V.acvNo And C.acvNo1=V.acvNo1) ) ", Params, parConn, parTrans)
            ' Same rule one level up, checked against the level-1 rows just written. intLines
            ' counts only top-level lines.
            Dim intLines As Integer = ExecSql(" Insert Into actVisa (acmYear, acmNo, acvNo, " & VisaCols & ") " &
                    " Select @parNextYear, @parNewNo, V.acvNo, " & RestSql(0) & ", V.acvMemo, V.acvPlanCode, V.acvOutlayCode, V.acvOutlayYear, V.acvBgtSourceCode, V.acvBizCode, V.acvAccKind, V.acvBgtKindSet " &
                    " From actVisa V Where V.acmYear=@parAcmYear And V.acmNo=@parSrcNo " &
                    " And ( ( Not Exists (Select 1 From actVisa1 C Where C.acmYear=V.acmYear And C.acmNo=V.acmNo And C.acvNo=V.acvNo) " &
                    "         And " & RestSql(0) & " > 0 " & strPlan & " ) " &
                    "    Or Exists (Select 1 From actVisa1 C Where C.acmYear=@parNextYear And C.acmNo=@parNewNo And C.acvNo=V.acvNo) ) ", Params, parConn, parTrans)
            ' Returning here skips the actMain, actMain1 and actMain2 inserts, so no record header
            ' is written for -3.
            If intLines = 0 Then Return -3

            ' The header is copied last. acmFinalKind is reset to Null, while acmBgtYear and
            ' acmBgtAcmNo keep the source record's year and number.
            ExecSql(" Insert Into actMain (acmYear, acmNo, acmWordNum, acmTopWordNum, acmSourWordNum, acmMarkDate, acmWorkUserNo, acmWorkUnitNo, acmBgtUnitNo, acmMemo, " &
                    "   acmFinalKind, acmPassFlag, acmBgtKind, acmBgtYear, acmBgtAcmNo) " &
                    " Select @parNextYear, @parNewNo, acmWordNum, acmTopWordNum, acmSourWordNum, acmMarkDate, acmWorkUserNo, acmWorkUnitNo, acmBgtUnitNo, acmMemo, " &
                    "   Null, @parPassFlag, @parBgtKind, acmYear, acmNo From actMain Where acmYear=@parAcmYear And acmNo=@parSrcNo ", Params, parConn, parTrans)
            ' actMain1 and actMain2 are copied in full, whatever lines were carried. actMain1
            ' keeps its own acmFinalKind and acmPassFlag.
            ExecSql(" Insert Into actMain1 (acmYear, acmNo, acmNo1, acmMarkDate, acmWorkUserNo, acmWorkUnitNo, acmBgtUnitNo, acmMemo, acmFinalKind, acmPassFlag) " &
                    " Select @parNextYear, @parNewNo, acmNo1, acmMarkDate, acmWorkUserNo, acmWorkUnitNo, acmBgtUnitNo, acmMemo, acmFinalKind, acmPassFlag " &
                    " From actMain1 Where acmYear=@parAcmYear And acmNo=@parSrcNo ", Params, parConn, parTrans)
            ExecSql(" Insert Into actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMemo) " &
                    " Select @parNextYear, @parNewNo, acmNo1, acmNo2, acmMemo From actMain2 Where acmYear=@parAcmYear And acmNo=@parSrcNo ", Params, parConn, parTrans)
            ' ActVisaMoreToNexYear copies "More" lines only for visa lines that exist under this
            ' number, so it can only follow this call.
            Return intNewNo
        End Function

        ' The same work inside the caller's transaction; the caller's command is not needed for it.
        Public Shared Function ActNoToNextYearRest(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPassFlag As Boolean,
                                                   ByVal parConn As SqlConnection, ByVal parPlanCodes As String, ByVal parNextYear As Integer, ByVal parBgtKind As String,
                                                   ByVal parCmd As SqlCommand, ByVal parTrans As SqlTransaction) As Integer
            ' parCmd is dropped; all work uses parConn and parTrans.
            Return ActNoToNextYearRestV1(parAcmWordNum, parAcmYear, parAcmNo, parPassFlag, parConn, parPlanCodes, parNextYear, parBgtKind, parTrans)
        End Function

        ' Sets each visa line of record parAcmYear/parAcmNo that has lower-level lines to their sum.
        ' A record that is not there (a carry that failed) is an error. parCmd (always Nothing) is not needed.
        Public Shared Sub UpdateNexYearActData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parCmd As SqlCommand, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction)
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parAcmYear", parAcmYear))
            Params.Add(New SqlParameter("@parAcmNo", parAcmNo))
            ' Checks that the record exists before any update, within the caller's transaction.
            Dim DT As DataTable = MsDbFun.GetDbTable(" Select Count(*) From actMain Where acmYear=@parAcmYear And acmNo=@parAcmNo ", Params, parConn, parTrans)
            If DT.Rows(0)(0) = 0 Then Throw New Exception(parAcmYear & " 年度無此動支資料，未結轉。(原因：" & parAcmNo & ")")
            ' Level 1 is summed before level 0 so the level-0 sums read the new level-1 amounts.
            ' Example: level-2 lines of 300 and 200 set their level-1 line to 500. The Exists test
            ' leaves lines without lower lines untouched; otherwise the subquery's Null would
            ' replace their amount.
            ExecSql(" Update actVisa1 Set acvMoney=(Select Sum(C.acvMoney) From actVisa2 C Where C.acmYear=actVisa1.acmYear And C.acmNo=actVisa1.acmNo And C.acmNo1=actVisa1.acmNo1 And C.acvNo=actVisa1.acvNo And C.acvNo1=actVisa1.acvNo1) " &
                    " Where acmYear=@parAcmYear And acmNo=@parAcmNo " &
                    " And Exists (Select 1 From actVisa2 C Where C.acmYear=actVisa1.acmYear And C.acmNo=actVisa1.acmNo And C.acmNo1=actVisa1.acmNo1 And C.acvNo=actVisa1.acvNo And C.acvNo1=actVisa1.acvNo1) ", Params, parConn, parTrans)
            ' Each top-level line takes the sum of its level-1 lines, which already hold the
            ' totals from the step above.
            ExecSql(" Update actVisa Set acvMoney=(Select Sum(C.acvMoney) From actVisa1 C Where C.acmYear=actVisa.acmYear And C.acmNo=actVisa.acmNo And C.acvNo=actVisa.acvNo) " &
                    " Where acmYear=@parAcmYear And acmNo=@parAcmNo " &
                    " And Exists (Select 1 From actVisa1 C Where C.acmYear=actVisa.acmYear And C.acmNo=actVisa.acmNo And C.acvNo=actVisa.acvNo) ", Params, parConn, parTrans)
        End Sub

        ' Copies the "More" lines of record parAcmYear/parAcmNo to the carried record parNextYear/parNewNo,
        ' for the visa lines that were carried. parCmd (always Nothing) is not needed.
        Public Shared Sub ActVisaMoreToNexYear(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parNextYear As Integer, ByVal parNewNo As Integer,
                                               ByVal parCmd As SqlCommand, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction)
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parAcmYear", parAcmYear))
            Params.Add(New SqlParameter("@parAcmNo", parAcmNo))
            Params.Add(New SqlParameter("@parNextYear", parNextYear))
            Params.Add(New SqlParameter("@parNewNo", parNewNo))
            ' Replace prefixes each column with the alias, e.g. "acvMoney, acvMemo" becomes
            ' "V.acvMoney, V.acvMemo". "More" amounts are copied as they stand, not reduced to the
            ' open rest.
            ExecSql(" Insert Into actVisaMore (acmYear, acmNo, acvNo, " & VisaCols & ") Select @parNextYear, @parNewNo, V.acvNo, " & VisaCols.Replace("acv", "V.acv") &
                    " From actVisaMore V Where V.acmYear=@parAcmYear And V.acmNo=@parAcmNo " &
                    " And Exists (Select 1 From actVisa C Where C.acmYear=@parNextYear And C.acmNo=@parNewNo And C.acvNo=V.acvNo) ", Params, parConn, parTrans)
            ' Copied only when the matching level-1 line exists in the carried record, matched on
            ' its full key.
            ExecSql(" Insert Into actVisa1More (acmYear, acmNo, acmNo1, acvNo, acvNo1, " & VisaCols & ") Select @parNextYear, @parNewNo, V.acmNo1, V.acvNo, V.acvNo1, " & VisaCols.Replace("acv", "V.acv") &
                    " From actVisa1More V Where V.acmYear=@parAcmYear And V.acmNo=@parAcmNo " &
                    " And Exists (Select 1 From actVisa1 C Where C.acmYear=@parNextYear And C.acmNo=@parNewNo And C.acmNo1=V.acmNo1 And C.acvNo=V.acvNo And C.acvNo1=V.acvNo1) ", Params, parConn, parTrans)
            ' Same at level 2, with all six key columns matched.
            ExecSql(" Insert Into actVisa2More (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, " & VisaCols & ") Select @parNextYear, @parNewNo, V.acmNo1, V.acmNo2, V.acvNo, V.acvNo1, V.acvNo2, " & VisaCols.Replace("acv", "V.acv") &
                    " From actVisa2More V Where V.acmYear=@parAcmYear And V.acmNo=@parAcmNo " &
                    " And Exists (Select 1 From actVisa2 C Where C.acmYear=@parNextYear And C.acmNo=@parNewNo And C.acmNo1=V.acmNo1 And C.acmNo2=V.acmNo2 And C.acvNo=V.acvNo And C.acvNo1=V.acvNo1 And C.acvNo2=V.acvNo2) ", Params, parConn, parTrans)
        End Sub

        ' Adds to year parAcmYear the budget lines (bgtKind parBgtKind, approved) the carried money of
        ' record parAcmNo needs: one per department, outlay year, plan, outlay, source, account kind and
        ' work item, memo "結轉 <word number>" (DelActNoData finds them by it). parCmd is not needed.
        Public Shared Sub UpdateCarrayOverBgtData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parBgtKind As String,
                                                  ByVal parCmd As SqlCommand, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction)
            Dim Params As New List(Of SqlParameter)
            Params.Add(New SqlParameter("@parAcmYear", parAcmYear))
            Params.Add(New SqlParameter("@parAcmNo", parAcmNo))
            ' LeafSql reads the same @parAcmYear and @parAcmNo, so one parameter list serves both
            ' parts. DepCode falls back to acmWorkUnitNo when acmBgtUnitNo is Null. Example: two
            ' leaves with the same grouping values of 300 and 200 give one row of 500.
            Dim DT As DataTable = MsDbFun.GetDbTable(" Select M.acmWordNum, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As DepCode, M.acmWorkUnitNo, M.acmWorkUserNo, " &
                    " L.acvOutlayYear, L.acvPlanCode, L.acvOutlayCode, L.acvBgtSourceCode, L.acvAccKind, L.acvBizCode, Sum(L.acvMoney) As SumMoney " &
                    " From actMain M, (" & LeafSql() & ") L Where M.acmYear=@parAcmYear And M.acmNo=@parAcmNo " &
                    " Group By M.acmWordNum, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo), M.acmWorkUnitNo, M.acmWorkUserNo, " &
                    " L.acvOutlayYear, L.acvPlanCode, L.acvOutlayCode, L.acvBgtSourceCode, L.acvAccKind, L.acvBizCode ", Params, parConn, parTrans)
            ' A record with no visa lines yields no rows and adds no budget line.
            For Each Row As DataRow In DT.Rows
                ' Each group gets its own bgtNo, taken inside the caller's transaction.
                Dim intBgtNo As Integer = MsDbFun.GetDbTableYearInc("bgtBudget", "bgtYear", parAcmYear, "bgtNo", 1, False, parConn, parTrans)
                ' Reusing the list is possible because ExecSql detached the previous parameters.
                Params.Clear()
                Params.Add(New SqlParameter("@bgtYear", parAcmYear))
                Params.Add(New SqlParameter("@bgtNo", intBgtNo))
                Params.Add(New SqlParameter("@bgtDepCode", Row("DepCode")))
                Params.Add(New SqlParameter("@bgtMarkUnitNo", Row("acmWorkUnitNo")))
                Params.Add(New SqlParameter("@bgtMarkUserNo", Row("acmWorkUserNo")))
                Params.Add(New SqlParameter("@bgtOutlayYear", Row("acvOutlayYear")))
                Params.Add(New SqlParameter("@bgtPlanCode", Row("acvPlanCode")))
                Params.Add(New SqlParameter("@bgtOutlayCode", Row("acvOutlayCode")))
                Params.Add(New SqlParameter("@bgtBgtSourceCode", Row("acvBgtSourceCode")))
                Params.Add(New SqlParameter("@bgtAccKind", Row("acvAccKind")))
                Params.Add(New SqlParameter("@bgtBizCode", Row("acvBizCode")))
                Params.Add(New SqlParameter("@bgtKind", parBgtKind & ""))
                Params.Add(New SqlParameter("@bgtMoney", Row("SumMoney")))
                Params.Add(New SqlParameter("@bgtMemo", "結轉 " & Row("acmWordNum")))
                ' bgtTeaCode '1', bgtIndepFlag '0' and PassFlag '1' are fixed. bgtDate and
                ' CreateDTime take the server's current time.
                ExecSql(" Insert Into bgtBudget (bgtYear, bgtNo, bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo, bgtDepCode, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, " &
                        "   bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag, bgtMoney, bgtDate, bgtMemo, PassFlag, CreateDTime) " &
                        " Values (@bgtYear, @bgtNo, '1', @bgtMarkUnitNo, @bgtMarkUserNo, @bgtDepCode, @bgtOutlayYear, @bgtPlanCode, @bgtOutlayCode, " &
                        "   @bgtBgtSourceCode, @bgtAccKind, @bgtBizCode, @bgtKind, '0', @bgtMoney, GETDATE(), @bgtMemo, '1', GETDATE()) ", Params, parConn, parTrans)
            Next
        End Sub

        ' Removes the carried records (acmBgtKind '1') of year parAcmYear with word number parAcmWordNum
        ' (WordNumSql; parAcmNo -1 = all of them) with their levels and "More" lines; parBgtFlag True also removes the
        ' budget lines UpdateCarrayOverBgtData made for them. parTrans Nothing = in a transaction of its own.
        ' Returns the number of records removed, or -1 none found, -2 one of them has payments (nothing removed).
        Public Shared Function DelActNoData(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parBgtFlag As Boolean,
                                            Optional ByVal parTrans As SqlTransaction = Nothing) As Integer
            Dim conn As SqlConnection
            Dim trans As SqlTransaction = parTrans
            ' Without a caller transaction, the method opens its own connection and transaction.
            ' Otherwise it works on the connection of the given transaction.
            If parTrans Is Nothing Then
                conn = MsDbFun.NewConn()
                conn.Open()
                trans = conn.BeginTransaction()
            Else
                conn = parTrans.Connection
            End If
            Dim intResult As Integer
            Try
                Dim Params As New List(Of SqlParameter)
                Params.Add(New SqlParameter("@parAcmYear", parAcmYear))
                Params.Add(New SqlParameter("@parAcmWordNum", parAcmWordNum & ""))
                Params.Add(New SqlParameter("@parAcmNo", parAcmNo))
                ' PayCnt adds the rows of actPayVisa and actPay for each record. "@parAcmNo<=0 Or"
                ' makes 0 or -1 select every carried record of the word number.
                Dim DT As DataTable = MsDbFun.GetDbTable(" Select M.acmNo, M.acmWordNum, (Select Count(*) From actPayVisa P Where P.acmYear=M.acmYear And P.acmNo=M.acmNo) " &
                        " + (Select Count(*) From actPay P Where P.acmYear=M.acmYear And P.acmNo=M.acmNo) As PayCnt " &
                        " From actMain M Where M.acmYear=@parAcmYear And " & WordNumSql & " And IsNull(M.acmBgtKind,'')='1' " &
                        " And (@parAcmNo<=0 Or M.acmNo=@parAcmNo) ", Params, conn, trans)
                If DT.Rows.Count = 0 Then
                    intResult = -1
                ElseIf DT.Select("PayCnt>0").Length > 0 Then
                    intResult = -2
                Else
                    For Each Row As DataRow In DT.Rows
                        Params.Clear()
                        Params.Add(New SqlParameter("@parAcmYear", parAcmYear))
                        Params.Add(New SqlParameter("@parAcmNo", CInt(Row("acmNo"))))
                        ' Rows are removed "More" tables first, then visa levels from deepest,
                        ' then the main levels, with actMain last.
                        For Each strTable As String In New String() {"actVisa2More", "actVisa1More", "actVisaMore", "actVisa2", "actVisa1", "actVisa", "actMain2", "actMain1", "actMain"}
                            ExecSql(" Delete From " & strTable & " Where acmYear=@parAcmYear And acmNo=@parAcmNo ", Params, conn, trans)
                        Next
                        If parBgtFlag Then
                            Params.Clear()
                            Params.Add(New SqlParameter("@bgtYear", parAcmYear))
                            Params.Add(New SqlParameter("@bgtMemo", "結轉 " & Row("acmWordNum")))
                            ' Matching is by year and memo alone, so every budget line of that
                            ' year with this word number's memo is removed.
                            ExecSql(" Delete From bgtBudget Where bgtYear=@bgtYear And bgtMemo=@bgtMemo ", Params, conn, trans)
                        End If
                    Next
                    ' The result is the number of records removed, not the number of rows.
                    intResult = DT.Rows.Count
                End If
                ' Only a transaction opened here is committed. For -1 and -2 nothing was written,
                ' so the commit changes nothing.
                If parTrans Is Nothing Then trans.Commit()
            Catch ex As Exception
                ' Only a transaction opened here is rolled back. Throw rethrows the same exception
                ' for the caller.
                If parTrans Is Nothing Then trans.Rollback()
                Throw
            Finally
                ' A transaction and connection opened here are released on every path. The
                ' caller's are left open for the caller to finish.
                If parTrans Is Nothing Then
                    trans.Dispose()
                    MsDbFun.CloseConn(conn)
                End If
            End Try
            ' Set on each branch above; reached only when no exception was thrown.
            Return intResult
        End Function
    End Class
End Namespace
