' Copies every row of the DataTable kept in view state under "BudgetDT" into the bgtBudget table,
' running one parameterized INSERT per row on a SqlCommand the caller supplies. The method sets
' the SQL text and declares all 27 parameters once, then for each row overwrites every parameter
' value and executes. The caller owns the command's connection and any transaction, so the
' connection must be open before the call. If a row fails, the exception leaves the loop and rows
' already executed stay sent unless the caller rolls back. Blank optional columns are written as
' database NULL.
Imports System.Data.SqlClient

Partial Public Class FrmBgtAdj
    Inherits System.Web.UI.Page

#Region "函数定义"

    ''----修改增加--
    Private Sub UpdateAddgbgtBudget(ByVal parSqlCm As SqlCommand)
        Dim i As Integer
        With parSqlCm
            ' Clearing first lets a command that was used for other statements be reused, so its
            ' old parameters do not stay in the collection alongside the ones added below.
            If .Parameters.Count > 0 Then .Parameters.Clear()
            .CommandText = " Insert Into bgtBudget " & _
            "(   bgtYear, bgtNo  , bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo  , bgtDepCode, bgtWorkUnitNo  , " & _
            "bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtBgtSourceCode, bgtAccKind  , bgtBizCode, " & _
            "bgtKind, bgtIndepFlag, bgtMoney  , bgtDate, bgtMemo, PassFlag, PassDTime, PassUser  , bgsNo , " & _
            "CreateDTime, CreateUser, ModifyDTime, ModifyUser, bgtSubKind  " & _
            ") Values " & _
            "(  @parbgtYear, @parbgtNo  , @parbgtTeaCode, @parbgtMarkUnitNo, @parbgtMarkUserNo  , @parbgtDepCode, @parbgtWorkUnitNo  , " & _
            "@parbgtOutlayYear, @parbgtPlanCode, @parbgtOutlayCode, @parbgtBgtSourceCode, @parbgtAccKind  , @parbgtBizCode, " & _
            "@parbgtKind, @parbgtIndepFlag, @parbgtMoney  , @parbgtDate, @parbgtMemo, @parPassFlag, @parPassDTime, @parPassUser , @parbgsNo, " & _
            "@parCreateDTime, @parCreateUser, @parModifyDTime, @parModifyUser, @parBgtSubKind" & _
            ")"
            ' Parameters get types but no sizes, so SqlClient takes the size of each VarChar from
            ' the value assigned on each row.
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
            ' The view-state table is reached late-bound, so a missing column fails only at run
            ' time. A table with zero rows inserts nothing. Every parameter is reassigned on each
            ' pass, so no value carries over from the previous row.
            For i = 0 To Me.ViewState("BudgetDT").Rows.Count - 1
                .Parameters("@parbgtYear").Value = Me.ViewState("BudgetDT").Rows(i)("bgtYear")
                .Parameters("@parbgtNo").Value = Me.ViewState("BudgetDT").Rows(i)("bgtNo")
                .Parameters("@parbgtTeaCode").Value = Me.ViewState("BudgetDT").Rows(i)("bgtTeaCode")
                .Parameters("@parbgtMarkUnitNo").Value = Me.ViewState("BudgetDT").Rows(i)("bgtMarkUnitNo")
                .Parameters("@parbgtMarkUserNo").Value = Me.ViewState("BudgetDT").Rows(i)("bgtMarkUserNo")
                .Parameters("@parbgtDepCode").Value = Me.ViewState("BudgetDT").Rows(i)("bgtDepCode")
                ' The work unit is stored as NULL when it matches the trimmed department code. For
                ' example, department "A01 " and work unit "A01" both give "A01", so NULL is
                ' written, while work unit "B02" is stored. A DBNull work unit becomes "" after &
                ' "", so it is nulled only when the department code trims to "".
                If Trim(Me.ViewState("BudgetDT").Rows(i)("bgtDepCode")) = Me.ViewState("BudgetDT").Rows(i)("bgtWorkUnitNo") & "" Then
                    .Parameters("@parbgtWorkUnitNo").Value = DBNull.Value
                Else
                    .Parameters("@parbgtWorkUnitNo").Value = Me.ViewState("BudgetDT").Rows(i)("bgtWorkUnitNo")
                End If
                .Parameters("@parbgtOutlayYear").Value = Me.ViewState("BudgetDT").Rows(i)("bgtOutlayYear")
                .Parameters("@parbgtPlanCode").Value = Me.ViewState("BudgetDT").Rows(i)("bgtPlanCode")
                .Parameters("@parbgtOutlayCode").Value = Me.ViewState("BudgetDT").Rows(i)("bgtOutlayCode")
                .Parameters("@parbgtBgtSourceCode").Value = Me.ViewState("BudgetDT").Rows(i)("bgtBgtSourceCode")
                .Parameters("@parbgtAccKind").Value = Me.ViewState("BudgetDT").Rows(i)("bgtAccKind")
                .Parameters("@parbgtBizCode").Value = Me.ViewState("BudgetDT").Rows(i)("bgtBizCode")
                .Parameters("@parbgtKind").Value = Me.ViewState("BudgetDT").Rows(i)("bgtKind")
                ' The flag is always written as "0", whatever the row holds.
                .Parameters("@parbgtIndepFlag").Value = "0"
                .Parameters("@parbgtMoney").Value = Me.ViewState("BudgetDT").Rows(i)("bgtMoney")
                .Parameters("@parbgtDate").Value = Me.ViewState("BudgetDT").Rows(i)("bgtDate")
                .Parameters("@parbgtMemo").Value = Me.ViewState("BudgetDT").Rows(i)("bgtMemo")
                ' Appending "" turns DBNull or Nothing into "", so a null or empty value goes in
                ' as DBNull.Value. For example, "" becomes NULL and "1" stays "1". A value of only
                ' spaces is not blank here and is kept. IIf evaluates both branches before
                ' choosing one.
                .Parameters("@parPassFlag").Value = IIf(Me.ViewState("BudgetDT").Rows(i)("PassFlag") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i)("PassFlag"))
                .Parameters("@parPassDTime").Value = IIf(Me.ViewState("BudgetDT").Rows(i)("PassDTime") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i)("PassDTime"))
                .Parameters("@parPassUser").Value = IIf(Me.ViewState("BudgetDT").Rows(i)("PassUser") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i)("PassUser"))
                .Parameters("@parbgsNo").Value = IIf(Me.ViewState("BudgetDT").Rows(i)("bgsNo") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i)("bgsNo"))
                ' The creation fields are passed as they are, without the blank-to-NULL mapping
                ' used for the pass and modify fields.
                .Parameters("@parCreateDTime").Value = Me.ViewState("BudgetDT").Rows(i)("CreateDTime")
                .Parameters("@parCreateUser").Value = Me.ViewState("BudgetDT").Rows(i)("CreateUser")
                .Parameters("@parModifyDTime").Value = IIf(Me.ViewState("BudgetDT").Rows(i)("ModifyDTime") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i)("ModifyDTime"))
                .Parameters("@parModifyUser").Value = IIf(Me.ViewState("BudgetDT").Rows(i)("ModifyUser") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i)("ModifyUser"))
                .Parameters("@parBgtSubKind").Value = IIf(Me.ViewState("BudgetDT").Rows(i)("bgtSubKind") & "" = "", DBNull.Value, Me.ViewState("BudgetDT").Rows(i)("bgtSubKind"))
                ' There is one database round trip per row, in the order of the table's rows.
                .ExecuteNonQuery()
            Next i
        End With
    End Sub

#End Region

End Class
