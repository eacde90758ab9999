' Saves a new budget adjustment. One header row goes into bgtBudgetSet, then month and detail rows
' are replaced and an over-budget check runs, all on one connection and one transaction. The
' header command is built from page fields, and the same command object is passed to the month and
' detail methods after the insert. A snapshot of the prior data is taken first so that changed
' subjects can be compared afterwards. Any exception rolls everything back, shows its message and
' returns "N"; success commits and returns "Y".
Imports DB.SystemData.DAT
Imports DB.Budget.DAT
Imports DB.DbSum.DAT
Imports DB.LSBAct.DAT
Imports DB.BaseSql.DAT

Partial Public Class FrmBgtAdj
    Inherits System.Web.UI.Page

#Region "修改資料 (連資料庫)"
    ''' <summary>更新新增資料(連資料庫)</summary>
    Private Function UpdateAddData()
        Dim vsDate As String
        Dim vsDay As Integer
        Dim vsMonth As Integer

        '宣告Connection
        Dim mySqlconnect As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Dim mySqlcommand As SqlClient.SqlCommand
        Dim mySqltransaction As SqlClient.SqlTransaction

        ' The command's Transaction must be set because SqlClient rejects commands on a connection
        ' that has a pending transaction unless they are enlisted in it.
        With mySqlconnect
            .Open()
            mySqltransaction = .BeginTransaction()
            mySqlcommand = .CreateCommand

            With mySqlcommand
                .CommandType = CommandType.Text
                .Connection = mySqlconnect
                .Transaction = mySqltransaction
            End With
        End With

        With mySqlcommand
            .CommandText = " Insert Into bgtBudgetSet " _
                         & " (  bgsYear, bgsNo, bgsDate  " _
                         & "  , bgsTeaCode, bgsMarkUnitNo,  bgsMarkUserNo  " _
                         & "  , bgsBgtSourceCode, bgsKind  " _
                         & "  , bgsTotal, bgsMemo, bgsEditName, bgsEditDtime, bgsSubKind  ) " _
                         & " Values (  @parbgsYear, @parbgsNo, @parbgsDate  " _
                         & "  , @parbgsTeaCode, @parbgsMarkUnitNo, @parbgsmarkUser  " _
                         & "  , @parbgsBgtSourceCode, @parbgtKind  " _
                         & "  , @parbgsTotal, @parbgsMemo,  @parbgsEditName, @parbgsEditDtime, @parBgsSubKind  ) "

            With .Parameters
                .Add(New SqlClient.SqlParameter("@parbgsYear", intDefYear))
                .Add(New SqlClient.SqlParameter("@parbgsNo", LBBudgetNo.Text))

                ' Only vsDate is read after this call, and it decides the value of the date
                ' parameter.
                BaseFun.GetAcmWorkDate(intDefYear, TBDate.Text, vsMonth, vsDay, vsDate)

                ' Without a date vsDate is "", which VB treats as equal to Nothing, so NULL is stored.
                If vsDate = Nothing Then
                    .Add(New SqlClient.SqlParameter("@parbgsDate", DBNull.Value))
                Else
                    .Add(New SqlClient.SqlParameter("@parbgsDate", vsDate))
                End If

                .Add(New SqlClient.SqlParameter("@parbgsTeaCode", strDefTeamNo)) '承辦小組 目前沒有顯示小組 所以寫死
                .Add(New SqlClient.SqlParameter("@parbgsMarkUnitNo", strLoginDepNo)) '承辦單位
                .Add(New SqlClient.SqlParameter("@parbgsmarkUser", strLoginUserNo)) '承辦人

                .Add(New SqlClient.SqlParameter("@parbgsBgtSourceCode", DDLBgtSource.SelectedValue))
                .Add(New SqlClient.SqlParameter("@parbgtKind", DDLKind.SelectedValue))
                ' Commas are stripped first because Val stops at the first comma. "1,200" read
                ' directly would give 1, while "1200" gives 1200, which is then multiplied by
                ' intUnitDol. Non-numeric text yields 0.
                .Add(New SqlClient.SqlParameter("@parbgsTotal", Val(Replace(TBBudget.Text, ",", "")) * intUnitDol))
                .Add(New SqlClient.SqlParameter("@parbgsMemo", TBMemo.Text))
                .Add(New SqlClient.SqlParameter("@parbgsEditName", DBNull.Value))                     '修改人
                .Add(New SqlClient.SqlParameter("@parbgsEditDtime", DBNull.Value))                    '修改時間
                .Add(New SqlClient.SqlParameter("@parBgsSubKind", IIf(strBgtSubKind = "", DBNull.Value, strBgtSubKind)))
            End With

            Try
                ' The snapshot is read before the insert and inside the same transaction, so it
                ' reflects the state before this save. CollectData compares against it later.
                Dim dtOldData As DataTable = GetOldData(mySqlconnect, mySqltransaction) '舊資料
                .ExecuteNonQuery()

                '新增月份(抓出本支程式的資料 比對資料庫 '就執行新增/刪除)
                UpdateDeletegbgtMonth(mySqlcommand, 0, Nothing) '刪除
                UpdateAddgbgtMonth(mySqlcommand, 0, Nothing) '新增  
                '新增明細資料(抓出本支程式的資料 比對資料庫 '就執行新增/刪除)

                UpdateDeletegbgtBudget(mySqlcommand, 0, Nothing, 0) '刪除
                UpdateAddgbgtBudget(mySqlcommand) '新增

                '檢查是否因為調整而使編列大於流用,假如大於寫入gbgtOverBudget
                Dim dt As DataTable = CollectData(dtOldData) '收集變動後有異動的課目
                CheckOverBudgetAfterSave(dt, mySqlconnect, mySqltransaction)

                ' The commit comes only after the over-budget check, so a failure there also
                ' undoes the insert and the month and detail changes.
                mySqltransaction.Commit()
                Return "Y"
            Catch se As SqlClient.SqlException
                ToolsFun.WebMsgFun.Show(se.Message)
                mySqltransaction.Rollback()
                Return "N"
            Catch ex As Exception
                ToolsFun.WebMsgFun.Show(ex.Message)
                mySqltransaction.Rollback()
                Return "N"
            Finally
                ' The Finally block runs after either Commit or Rollback, even when Return has
                ' already executed, so the command is disposed and the connection closed on every
                ' path.
                .Parameters.Clear()
                .Dispose()
                .Connection.Close()
            End Try
        End With
    End Function
#End Region

End Class
