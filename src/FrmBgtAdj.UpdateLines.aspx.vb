' Writes every row of the DataTable held in view state under "BudgetDT" back to the bgtBudget
' table, running one parameterized UPDATE per row. The caller passes in a SqlCommand; this code
' replaces its text and parameters and then executes it repeatedly, so the caller owns the
' connection and any transaction around the loop. The view-state table is the only shared state
' and must carry every column read below, since each is fetched by name for every row.
Imports System.Data.SqlClient

Partial Public Class FrmBgtAdj
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reuses the caller's command: the statement text and parameter list are built once, then only
    ''' the parameter values change from row to row before each execute.
    ''' </summary>
    Private Sub UpdatebgtBudget(ByVal parSqlCm As SqlClient.SqlCommand)
        Dim i As Integer
        With parSqlCm
            ' The command may arrive holding parameters from an earlier statement, and those would
            ' otherwise be sent along with the ones added below.
            If .Parameters.Count > 0 Then
                .Parameters.Clear()
            End If
            ' Rows are matched on bgtYear, bgtNo and bgsNo together; these three appear only in
            ' the WHERE clause, so the statement never changes a row's key.
            .CommandText = " Update bgtBudget  Set  " & vbCrLf & "   bgtTeaCode=@parbgtTeaCode, bgtMarkUnitNo=@parbgtMarkUnitNo, bgtMarkUserNo = @parbgtMarkUserNo " & vbCrLf _
                            & " , bgtDepCode=@parbgtDepCode, bgtWorkUnitNo=@parbgtWorkUnitNo  " & vbCrLf _
                            & " , bgtOutlayYear=@parbgtOutlayYear, bgtPlanCode=@parbgtPlanCode, bgtOutlayCode=@parbgtOutlayCode  " & vbCrLf _
                            & " , bgtBgtSourceCode=@parbgtBgtSourceCode, bgtAccKind=@parbgtAccKind  " & vbCrLf _
                            & " , bgtBizCode=@parbgtBizCode, bgtKind=@parbgtKind, bgtIndepFlag=@parbgtIndepFlag, bgtMoney=@parbgtMoney  " & vbCrLf _
                            & " , bgtDate=@parbgtDate, bgtMemo=@parbgtMemo, PassFlag=@parPassFlag, PassDTime=@parPassDTime, PassUser=@parPassUser  " & vbCrLf _
                            & " , ModifyDTime=@parModifyDTime, ModifyUser=@parModifyUser, bgtSubKind=@parBgtSubKind  " & vbCrLf _
                            & " Where  bgtYear=@parbgtYear And bgtNo=@parbgtNo And bgsNo=@parbgsNo  " & vbCrLf

            ' Parameters are added here without values; the loop below fills every one before each
            ' ExecuteNonQuery, so the order of these Add calls does not matter.
            .Parameters.Add(New SqlParameter("@parbgtYear", SqlDbType.SmallInt))
            .Parameters.Add(New SqlParameter("@parbgtNo", SqlDbType.Int))
            .Parameters.Add(New SqlParameter("@parbgtTeaCode", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtMarkUnitNo", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtMarkUserNo", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtDepCode", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtWorkUnitNo", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtOutlayYear", SqlDbType.SmallInt))
            .Parameters.Add(New SqlParameter("@parbgtPlanCode", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtOutlayCode", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtBgtSourceCode", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtAccKind", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtBizCode", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtKind", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtIndepFlag", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgtMoney", SqlDbType.Money))
            .Parameters.Add(New SqlParameter("@parbgtDate", SqlDbType.DateTime))
            .Parameters.Add(New SqlParameter("@parbgtMemo", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parPassFlag", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parPassDTime", SqlDbType.DateTime))
            .Parameters.Add(New SqlParameter("@parPassUser", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parbgsNo", SqlDbType.Int))
            .Parameters.Add(New SqlParameter("@parCreateDTime", SqlDbType.DateTime))
            .Parameters.Add(New SqlParameter("@parCreateUser", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parModifyDTime", SqlDbType.DateTime))
            .Parameters.Add(New SqlParameter("@parModifyUser", SqlDbType.VarChar))
            .Parameters.Add(New SqlParameter("@parBgtSubKind", SqlDbType.VarChar))
            ' ViewState returns Object, so these row and column accesses are late-bound. An empty
            ' table runs no statement at all. Each row is sent on its own, so a failure partway
            ' leaves the earlier rows already updated unless the caller's transaction is rolled
            ' back.
            For i = 0 To Me.ViewState("BudgetDT").Rows.Count - 1
                .Parameters("@parbgtYear").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtYear")
                .Parameters("@parbgtNo").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtNo")
                .Parameters("@parbgtTeaCode").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtTeaCode")
                .Parameters("@parbgtMarkUnitNo").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtMarkUnitNo")
                .Parameters("@parbgtMarkUserNo").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtMarkUserNo")
                .Parameters("@parbgtDepCode").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtDepCode")
                ' A work unit equal to the trimmed department code is stored as NULL rather than
                ' repeated. For example, bgtDepCode "A01 " with bgtWorkUnitNo "A01" compares "A01"
                ' = "A01" and binds DBNull. Appending "" makes a null work unit compare as an
                ' empty string.
                If Trim(Me.ViewState("BudgetDT").Rows(i).Item("bgtDepCode")) = Me.ViewState("BudgetDT").Rows(i).Item("bgtWorkUnitNo") & "" Then
                    .Parameters("@parbgtWorkUnitNo").Value = DBNull.Value
                Else
                    .Parameters("@parbgtWorkUnitNo").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtWorkUnitNo")
                End If
                .Parameters("@parbgtOutlayYear").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtOutlayYear")
                .Parameters("@parbgtPlanCode").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtPlanCode")
                .Parameters("@parbgtOutlayCode").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtOutlayCode")
                .Parameters("@parbgtBgtSourceCode").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtBgtSourceCode")
                .Parameters("@parbgtAccKind").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtAccKind")
                .Parameters("@parbgtBizCode").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtBizCode")
                .Parameters("@parbgtKind").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtKind")
                ' The flag is fixed at "0" for every row, whatever value the view-state row holds.
                .Parameters("@parbgtIndepFlag").Value = "0"
                .Parameters("@parbgtMoney").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtMoney")
                .Parameters("@parbgtDate").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtDate")
                .Parameters("@parbgtMemo").Value = Me.ViewState("BudgetDT").Rows(i).Item("bgtMemo")
                ' Appending "" turns both DBNull and an empty string into "", so either one is
                ' written as NULL. IIf evaluates both branches, but neither branch has side
                ' effects here.
                .Parameters("@parPassFlag").Value = IIf(Me.ViewState("BudgetDT").Rows(i).Item("PassFlag") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i).Item("PassFlag"))
                .Parameters("@parPassDTime").Value = IIf(Me.ViewState("BudgetDT").Rows(i).Item("PassDTime") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i).Item("PassDTime"))
                .Parameters("@parPassUser").Value = IIf(Me.ViewState("BudgetDT").Rows(i).Item("PassUser") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i).Item("PassUser"))
                ' When bgsNo is empty, it is bound as NULL. With SQL Server's default ANSI_NULLS
                ' setting, "bgsNo = NULL" matches no row, so that row's update changes nothing.
                .Parameters("@parbgsNo").Value = IIf(Me.ViewState("BudgetDT").Rows(i).Item("bgsNo") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i).Item("bgsNo"))
                .Parameters("@parCreateDTime").Value = Me.ViewState("BudgetDT").Rows(i).Item("CreateDTime")
                .Parameters("@parCreateUser").Value = Me.ViewState("BudgetDT").Rows(i).Item("CreateUser")
                .Parameters("@parModifyDTime").Value = IIf(Me.ViewState("BudgetDT").Rows(i).Item("ModifyDTime") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i).Item("ModifyDTime"))
                .Parameters("@parModifyUser").Value = IIf(Me.ViewState("BudgetDT").Rows(i).Item("ModifyUser") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i).Item("ModifyUser"))
                .Parameters("@parBgtSubKind").Value = IIf(Me.ViewState("BudgetDT").Rows(i).Item("bgtSubKind") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i).Item("bgtSubKind"))
                ' The affected-row count is not checked, so a row whose key matches nothing in
                ' bgtBudget passes without any error.
                .ExecuteNonQuery()
            Next
        End With
    End Sub

End Class
