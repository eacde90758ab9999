Imports System.Web.UI.WebControls
Imports InformationSecurityDefenseFramework20

Partial Class FrmBudget
    Inherits System.Web.UI.Page

#Region " Web Form 設計工具產生的程式碼 "

    '注意: 下列預留位置宣告是 Web Form 設計工具所需要的。
    '請不要使用程式碼編輯器進行修改。

#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session.Item("default_UserName"), 1)

        Dim strMenuID As String
        strDefDepCode = Session.Item("default_UnitNo")
        strMenuID = Request.QueryString("MenuID")

        ' Without a MenuID the user gets a no-permission message. Response.End then stops the
        ' request, so none of the setup below runs.
        If strMenuID <> Nothing Then
            Dim Row_Session As Collections.SortedList
            Row_Session = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID)
            '防止直接給程式路徑進入系統
            If (Row_Session.Item("PK_MnuNo") & "") = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' mnuMode is a set of key=value pairs joined by "&". Keys match case-insensitively
                ' and unknown keys are ignored. For example, "mod=2&unitdollar=1000&showtype=3"
                ' sets strModFlag to "2", intUnitDol to 1000 and strShowType to "3". A matching
                ' key must have a "=" after it, or index (1) is out of range.
                Dim strMnuMode As String = Row_Session.Item("mnuMode") & ""
                Dim Arr_Mode = Split(strMnuMode, "&")
                Dim i As Integer
                For i = 0 To UBound(Arr_Mode)
                    If (LCase(Split(Arr_Mode(i), "=")(0)) = "mod") Then
                        strModFlag = Split(Arr_Mode(i), "=")(1)
                    ElseIf (LCase(Split(Arr_Mode(i), "=")(0)) = "unitdollar") Then
                        intUnitDol = Split(Arr_Mode(i), "=")(1)
                    ElseIf (LCase(Split(Arr_Mode(i), "=")(0)) = "showtype") Then
                        strShowType = Split(Arr_Mode(i), "=")(1)
                    ElseIf (LCase(Split(Arr_Mode(i), "=")(0)) = "funtype") Then
                        strFunType = Split(Arr_Mode(i), "=")(1)
                    ElseIf (LCase(Split(Arr_Mode(i), "=")(0)) = "datatype") Then
                        strDataType = Split(Arr_Mode(i), "=")(1)
                        '是否與錢有關是否為0
                    ElseIf (LCase(Split(Arr_Mode(i), "=")(0)) = LCase("MoneyFlag")) Then
                        strMoneyFlag = Split(Arr_Mode(i), "=")(1)
                        '是否顯示外層級
                    ElseIf (LCase(Split(Arr_Mode(i), "=")(0)) = LCase("ShowOulLevel")) Then
                        strShowOulLevelFlag = Split(Arr_Mode(i), "=")(1)
                    ElseIf (LCase(Split(Arr_Mode(i), "=")(0)) = LCase("PlanCateCode")) Then
                        strPlanCateCode = Split(Arr_Mode(i), "=")(1)

                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' Val turns a missing or non-numeric unitdollar into 0, which is then treated as 1. A
        ' value of 1000 labels amounts in thousands, and any other value such as 500 shows
        ' "(單位：500元)". Every amount on the page is divided by this number.
        intUnitDol = Val(intUnitDol & "")
        If intUnitDol = 0 Then
            intUnitDol = 1
            LBUnitName.Text = "(單位：元)"
        Else
            If intUnitDol = 1000 Then
                LBUnitName.Text = "(單位：千元)"
            ElseIf intUnitDol = 1 Then
                LBUnitName.Text = "(單位：元)"
            Else
                LBUnitName.Text = "(單位：" & intUnitDol & "元)"
            End If
        End If
        ' The year box is reset to the current working year on every request, postbacks included.
        tb_year.Text = ToolsFun.WebDateFun.GetWorkCYear()

        ' Lists, grid data and button states are built only on the first request. After that,
        ' ViewState keeps them.
        If Not IsPostBack Then
            If strShowType = "0" Then

            ElseIf strShowType = "1" Then  '顯示個人預算編列

            ElseIf strShowType = "2" Then  '顯示暫計數
                '不顯示月編列數
                BtnWholeYear.Visible = False
                BtnHalfYear.Visible = False
                BtnSeason.Visible = False
                BtnMonth.Visible = False
                BtnMonthTotalUp.Visible = False

            ElseIf strShowType = "3" Then  '顯示單位人員編列
            End If

            ' DDLKind must be filled before DataGrid1_SelectedIndexChanged sets its SelectedValue
            ' from a record's bgtKind.
            LoadDDLKind()    '決定明細檔是哪一種型態
            LoadDDLRpt()    '決定報表為何
            LoadDDLOulYearData()   'get codPlancode
            ' IIf gives 0 (False) when funtype is missing. Otherwise the text converts to Boolean,
            ' so "1" enables the box and "0" disables it.
            CBAccount.Enabled = IIf(strFunType = Nothing, 0, strFunType)

            ' LoadDataSet only sets the data source and the BindData flag. The grid itself is
            ' bound later in Page_PreRender.
            LoadDataSet()

            BtnSaveStatus()

            ' Deleting needs two confirmations in a row. Returning false from either one cancels
            ' the postback.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            '顯示報表本身的人員及列印按鈕
            If DDLRpt.Items.Count > 0 Then
                BtnPrint.Visible = True
                DDLRpt.Visible = True
                DDLPassKind.Visible = True
            Else
                BtnPrint.Visible = False
                DDLRpt.Visible = False
                DDLPassKind.Visible = False
            End If

            ' When MoneyFlag is 0, the budget amount is locked at 0 for new entries.
            If strMoneyFlag = 0 Then
                TBBudget.Enabled = False
                TBBudget.Text = 0
            End If
        End If
        ' The selected row's checkbox is ticked again on every load, so the single-select state
        ' survives postbacks.
        If DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
            Dim CBSTmp_select As CheckBox = DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("CBdgSelect")
            CBSTmp_select.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' An empty parMod yields "2" for unit "I" and "0" for any other unit. Any non-empty parMod is
    ''' returned unchanged.
    ''' </summary>
    Private Function GetAuthenation(ByVal parMod As String) As String
        If parMod = "" Then
            If Session("Default_UnitNo") = "I" Then
                Return "2"
            Else
                Return "0"
            End If
        Else
            Return parMod
        End If
    End Function

    ''' <summary>
    ''' Each show type gets its own kinds, and item values are bgtKind codes. An unrecognised show
    ''' type leaves the list empty.
    ''' </summary>
    Private Sub LoadDDLKind()
        DDLKind.Items.Clear()
        Dim Item As ListItem
        '顯示經費總表
        If strShowType = "0" Then
            Item = New ListItem
            Item.Text = "經費調整"
            Item.Value = "0"
            DDLKind.Items.Add(Item)


            '顯示編列之個人預算表
            Item = New ListItem
            Item.Text = "個人預算及分配"
            Item.Value = "1"
            DDLKind.Items.Add(Item)
            Item = New ListItem
            Item.Text = "流出流入"
            Item.Value = "4"
            DDLKind.Items.Add(Item)
            DDLKind.SelectedIndex = 0
        ElseIf strShowType = "1" Then
            Item = New ListItem
            Item.Text = "個人經費及分配"
            Item.Value = "1"
            DDLKind.Items.Add(Item)
            DDLKind.SelectedIndex = 0
        ElseIf strShowType = "2" Then    '顯示暫計數

            Item = New ListItem
            Item.Text = "經費暫列數"
            Item.Value = "2"

            DDLKind.Items.Add(Item)
            DDLKind.SelectedIndex = 0

        ElseIf strShowType = "3" Then   '顯示單位預算表
            Item = New ListItem
            Item.Text = "單位經費及分配"
            Item.Value = "3"

            DDLKind.Items.Add(Item)
            DDLKind.SelectedIndex = 0
        End If
    End Sub
    '處理報表
    Private Sub LoadDDLRpt()
        ' Only show types 2 and 3 add report choices. Type 3 defaults to the allocation detail
        ' report (value "3").
        DDLRpt.Items.Clear()
        If strShowType = "0" Then
        ElseIf strShowType = "1" Then   '顯示個人預算表
        ElseIf strShowType = "2" Then    '顯示暫計數
            Dim Item As ListItem
            Item = New ListItem
            Item.Text = "預算暫列數"
            Item.Value = "1"
            DDLRpt.Items.Add(Item)
            DDLRpt.SelectedIndex = 0
        ElseIf strShowType = "3" Then   '顯示單位預算表
            Dim Item As ListItem
            Item = New ListItem
            Item.Text = "經費分配明細表"
            Item.Value = "3"
            DDLRpt.Items.Add(Item)

            Item = New ListItem
            Item.Text = "各課、室經費需求表"
            Item.Value = "2"
            DDLRpt.Items.Add(Item)
            DDLRpt.SelectedIndex = 0
        End If

    End Sub
    '取得bgtKind 的 sql string
    '
    Private Function GetDataKind() As String
        ' The result is a run of " and ..." fragments appended to the budget query's WHERE clause.
        ' For example, show type 3 with mod 1 and unit A01 gives " and ( bgtKind='3')  and
        ' bgtDepCode='A01' ".
        Dim strRtn As String
        If strShowType = "0" Then
            If strDataType = "0" Then
                strRtn = " and ( bgtKind='0') "
            ElseIf strDataType = "1" Then
                strRtn = " and ( bgtKind='1') "
            Else
                strRtn = " and ( bgtKind='0' or bgtKind ='1')  "
            End If
        ElseIf strShowType = "1" Then
            strRtn = " and ( bgtKind='1') "
        ElseIf strShowType = "2" Then
            strRtn = " and ( bgtKind='2') "
        ElseIf strShowType = "3" Then
            strRtn = " and ( bgtKind='3') "
        End If
        ' Only mod 2 lifts the restriction to the user's own unit, which lets other units' records
        ' be listed.
        If strModFlag <> 2 Then
            strRtn &= " and bgtDepCode='" & Session.Item("default_unitno") & "' "
        End If
        ' The search dialog hands its choices over as name=value pairs (FrmSortBudget.aspx); each
        ' goes into the query as a parameter, kept in FindParams for GetBudgetDT.
        Dim Find As Specialized.NameValueCollection = HttpUtility.ParseQueryString(TBFindSql.Value)
        ' FindParams is rebuilt on every call, so it always matches the fragment just returned.
        ' Arguments are evaluated left to right, so a caller that passes GetDataKind() and then
        ' FindParams in one call hands over the new list.
        FindParams = New List(Of SqlParameter)
        If Find("dep") <> "" Then strRtn &= " and bgtDepCode=@FindDep" : FindParams.Add(New SqlParameter("@FindDep", Find("dep")))
        ' Plan values use the form "year:code". Val stops at the colon, so "100:A12" searches
        ' outlay year 100 with plan codes starting "A12".
        If Find("plan") Like "*:*" Then
            strRtn &= " and bgtOutlayYear=@FindOulYear and bgtPlanCode like @FindPlan+'%'"
            FindParams.Add(New SqlParameter("@FindOulYear", CInt(Val(Find("plan"))))) : FindParams.Add(New SqlParameter("@FindPlan", Find("plan").Split(":")(1)))
        End If
        If Find("oul") Like "*:*" Then strRtn &= " and bgtOutlayCode like @FindOutlay+'%'" : FindParams.Add(New SqlParameter("@FindOutlay", Find("oul").Split(":")(1)))
        If Find("name") <> "" Then strRtn &= " and bgtPlanCode in (select plnPlanCode from codPlanCode where plnPlanName like '%'+@FindName+'%')" : FindParams.Add(New SqlParameter("@FindName", Find("name")))
        Return strRtn
    End Function

    ''' <summary>
    ''' Filled by GetDataKind and handed to each list query together with the fragment it matches.
    ''' </summary>
    Private FindParams As New List(Of SqlParameter)

    Private Function LoadDataSet() As DataTable
        Dim DT As New DataTable

        Dim strPlanCateWhere As String

        ' The menu's plan category narrows only the grid listing built here.
        If strPlanCateCode <> "" Then
            strPlanCateWhere &= " And A.bgtPlanCateCode ='" & strPlanCateCode & "'"
        End If

        ' The order text comes back from the page, so only what DataGrid1_SortCommand writes is used.
        If Not Text.RegularExpressions.Regex.IsMatch(TBOrderTxt.Value, "^ Order By (bgtNo|bgtYear|DepName|PlanName|OulName|bgtMoney|bgtDate|bgtMemo) (ASC|DESC)$") Then TBOrderTxt.Value = ""
        ' The order text is appended to the list query as its ORDER BY clause. When it is blank,
        ' no sort is applied.
        DT = DB.LSBAct.DAT.BudgetDAT.GetBudgetDT(1, , , , GetDataKind() & strPlanCateWhere, Defense_XSS_Net20.XSSHtmlEncode_20(TBOrderTxt.Value, 99), FindParams)
        DataGrid1.DataSource = DT
        ' The DataSource is not kept across requests, so this flag makes Page_PreRender bind in
        ' the same request.
        Me.ViewState("BindData") = True
        Return DT
    End Function

    ''' <summary>
    ''' The monthly detail rows for the current record are loaded into DataList1, and their
    ''' displayed amounts are summed into TBTotal.
    ''' </summary>
    Private Sub LoadDataSetDetail()
        Dim Loop1 As Integer = 0
        Dim DTDetail As New DataTable   '計入用暫存資料
        '新增狀況
        If Me.ViewState("strWorkStatus") = "add" Then
            ' In add mode, and when no row is selected, the fixed key "-100" is queried instead of
            ' a real record.
            DTDetail = DB.LSBAct.DAT.BudgetDAT.GetBudgetDT(2, "-100")


        ElseIf DataGrid1.SelectedIndex >= 0 And DataGrid1.SelectedIndex < DataGrid1.Items.Count Then
            ' Cells(1) and Cells(2) of the selected row supply bgtNo and bgtYear for the detail
            ' lookup.
            DTDetail = DB.LSBAct.DAT.BudgetDAT.GetBudgetDT(2, Defense_XSS_Net20.XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, 0), Defense_XSS_Net20.XSSHtmlEncode_20(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, 0))
        Else
            DTDetail = DB.LSBAct.DAT.BudgetDAT.GetBudgetDT(2, "-100")
        End If


        If DTDetail.Rows.Count > 0 Then

        Else
            ' Blank month rows are created only while adding or editing, and only when the query
            ' returned nothing. When only viewing, an empty result leaves the list empty.
            If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Then
                '增加十二筆資料
                '暫列數只要三筆
                Dim intLoopMax As Integer

                ' The loop is zero-based and bgtmMonth is Loop1 + 1. Show type 2 therefore gets
                ' months 1 to 3, and other types get months 1 to 12, each starting at 0.
                If strShowType = "2" Then
                    intLoopMax = 2
                Else
                    intLoopMax = 11
                End If

                For Loop1 = 0 To intLoopMax
                    Dim Row As DataRow
                    Row = DTDetail.NewRow
                    Row.Item("bgtYear") = tb_year.Text
                    Row.Item("bgtNo") = LBBgtNo.Text
                    Row.Item("bgtmMonth") = Loop1 + 1
                    Row.Item("bgtmMoney") = 0
                    DTDetail.Rows.Add(Row)

                Next
            End If
        End If
        ' Sorting by month keeps the list items in month order. LoadTmpBudget relies on items 0 to
        ' 2 being months 1 to 3.
        DTDetail.DefaultView.Sort = " bgtmMonth "


        DataList1.DataSource = DTDetail.DefaultView
        DataList1.DataBind()

        Dim dblTotal As Double = 0
        ' The total is read from the text boxes after ItemDataBound has divided by the unit, so it
        ' is in display units. For example, "120" plus "1,500" gives "1,620".
        For Loop1 = 0 To DataList1.Items.Count - 1
            '12個月的資料加起
            dblTotal = dblTotal + Replace(CType(DataList1.Items(Loop1).FindControl("TBMonthMoney"), TextBox).Text, ",", "")
        Next
        TBTotal.Text = FormatNumber(dblTotal, 0, , , True)
    End Sub

    '99.3.25顯示*年度計畫
    Private Sub LoadDDLOulYearData(Optional ByVal parPrvValue As Integer = 0)

        Dim strExec As String
        strExec = " Select Distinct codCodeVer  From codPlanCode  "

        ' A plan category starting with "1" limits the choices to the session's default year
        ' version.
        If Strings.Left(Trim(strPlanCateCode & ""), 1) = "1" Then
            strExec &= " Where codCodeVer=" & Session.Item("Default_Year")
        End If


        Dim DT As New DataTable
        DT = ToolsFun.MsDbFun.GetDbTable(strExec)
        With DDLOulYear
            .DataTextField = "codCodeVer"
            .DataValueField = "codCodeVer"

            .DataSource = DT
            .DataBind()
        End With

        Dim loop1 As Integer
        Dim intSelYear As Integer = 0

        ' A positive parPrvValue takes priority over the session year as the year to select.
        If parPrvValue > 0 Then
            intSelYear = parPrvValue
        Else
            intSelYear = Session.Item("default_Year")
        End If

        ' If no item matches, the session year is appended when the last item is reached and then
        ' selected. An empty list skips the loop, so nothing is added or selected.
        For loop1 = 0 To DDLOulYear.Items.Count - 1
            If DDLOulYear.Items(loop1).Value = intSelYear Then
                DDLOulYear.SelectedIndex = loop1
                Exit For
            End If
            If loop1 = DDLOulYear.Items.Count - 1 Then
                Dim Itm As New ListItem
                Itm.Value = Session.Item("default_Year")
                Itm.Text = Session.Item("default_Year")
                DDLOulYear.Items.Add(Itm)
                DDLOulYear.SelectedIndex = loop1 + 1
            End If
        Next

    End Sub


    Private Sub GetDetailDT(ByVal parDT As DataTable)

    End Sub

    ''' <summary>
    ''' The saved page number is what DataGrid1_PageIndexChanged restores while adding or editing.
    ''' </summary>
    Private Sub GetRecrodStatus()
        Me.ViewState("intRcdIndex") = DataGrid1.SelectedIndex
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex


    End Sub
    '當選為 單位資料的估算型態時----99.03.25
    '將估算資料table顯示在datalist 中  hiden
    '
    Private Sub LoadTmpBudget()
        ' Only for show type 3, the provisional amounts (bgtKind '2') for the session year and
        ' selected plan are shown as tooltips on months 1 to 3. DataList1 must already hold at
        ' least three items. BtnAddDetail_Click makes sure of this by calling LoadDataSetDetail
        ' first.
        If strShowType = "3" Then
            Dim DT As New DataTable
            DT = DB.LSBAct.DAT.BudgetDAT.GetBudgetDT(2, , Session.Item("default_Year"), DDLPlan.SelectedValue, " and bgtKind ='2' ")
            With DT
                Dim Loop1 As Integer
                For Loop1 = 0 To .Rows.Count - 1
                    If Not IsDBNull(.Rows(Loop1).Item("bgtmMonth")) Then
                        If .Rows(Loop1).Item("bgtmMonth") = 1 Then
                            ' Tooltips show the stored amount without grouping and without
                            ' dividing by the unit. For example, 120000 shows as "120000".
                            CType(DataList1.Items(0).FindControl("TBMonthMoney"), TextBox).ToolTip = FormatNumber(.Rows(Loop1).Item("bgtmMoney"), 0, , , False)
                        ElseIf .Rows(Loop1).Item("bgtmMonth") = 2 Then
                            CType(DataList1.Items(1).FindControl("TBMonthMoney"), TextBox).ToolTip = FormatNumber(.Rows(Loop1).Item("bgtmMoney"), 0, , , False)
                        ElseIf .Rows(Loop1).Item("bgtmMonth") = 3 Then
                            CType(DataList1.Items(2).FindControl("TBMonthMoney"), TextBox).ToolTip = FormatNumber(.Rows(Loop1).Item("bgtmMoney"), 0, , , False)
                        End If
                    End If
                Next
            End With
        End If

    End Sub


End Class
