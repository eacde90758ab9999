' Fills the department, plan and outlay drop-down lists from code tables and rebuilds the lists
' that depend on them when the department or plan selection changes. On first load the department
' list drives the rest. Plans come from GetAccPlanCodeDT for the selected department, and
' GetProviesPlan then appends plans reached through carried-over budgets. Outlays follow the
' selected department and plan. GetLastPlanCodeSQL builds the carried-over plan query as a SQL
' string from optional filters, and GetProviesPlan runs it through GetDbTable.
Imports DB.DbSum.DAT.BaseCodeDT
Imports DB.DbSum.DAT.codPlanOutlayDT
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDDListFun
Imports ToolsFun.WebDateFun

Partial Public Class FrmSortBudget
    Inherits System.Web.UI.Page
    Dim strModFlag As String
    Dim strShowType As String
    ''' <summary>
    ''' Set to "display:none" when the ShowType query value is 2; otherwise it is left unset.
    ''' </summary>
    Public ShowFlag As String
    Dim bolDDLCount As Boolean
    Public strShowPath As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Both query values are read on every request, including postbacks, so ShowFlag is set
        ' again each time.
        strShowType = Request.QueryString("ShowType")
        strModFlag = Request.QueryString("mod")
        If strShowType = 2 Then
            ShowFlag = "display:none"
        End If
        If Not IsPostBack Then
            ' With mod=2 every department is listed after a "不區分" entry; otherwise only the
            ' session's default unit is offered, so the lists below start from that unit.
            If strModFlag = "2" Then
                WebDDListFun.SetItems(DDLDep, GetDepCodeDT(Nothing, Nothing, Nothing, Nothing), "不區分")
            Else
                Me.DDLDep.Items.Clear()
                WebDDListFun.SetItems(DDLDep, GetDepCodeDT(Nothing, Session("default_UnitNo"), Nothing, Nothing))
            End If
            ' Plans are listed before the carried-over plans are appended, and outlays are filled
            ' last so they use the plan selection that results.
            WebDDListFun.SetItems(Me.DDLPlan, GetAccPlanCodeDT(Me.DDLDep.SelectedValue, , , 1, , 0, , , , 2, , ":"), "......")
            GetProviesPlan()
            ' Passes its own select list so each outlay value reads version:code, for example
            ' version 110 and code 5101 give "110:5101".
            WebDDListFun.SetItems(DDLOutlay, GetAccOutlayCodeDT(Me.DDLDep.SelectedValue,
                                                               Session("Default_TeamNo"),
                                                               Me.DDLPlan.SelectedValue,
                                                               , , 0, ,
                                                               " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ",
                                                               , 2, , ":"), "不區分")
        End If

    End Sub

    ''' <summary>
    ''' Here outlays are refreshed before the carried-over plans are appended, so they use the plan
    ''' selected right after the plan list is rebuilt.
    ''' </summary>
    Private Sub DDLDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLDep.SelectedIndexChanged
        WebDDListFun.SetItems(Me.DDLPlan, GetAccPlanCodeDT(Me.DDLDep.SelectedValue, , , 1, , 0, , , , 2, , ":"), "......")
        WebDDListFun.SetItems(DDLOutlay, GetAccOutlayCodeDT(Me.DDLDep.SelectedValue,
                                                           Session("Default_TeamNo"),
                                                           Me.DDLPlan.SelectedValue, 3, ,
                                                           0, , , , 2, , ":"), "不區分")
        GetProviesPlan()
    End Sub

    ''' <summary>
    ''' Only the outlay list depends on the plan, so the department and plan lists stay as they are.
    ''' </summary>
    Private Sub DDLPlan_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        WebDDListFun.SetItems(DDLOutlay, GetAccOutlayCodeDT(Me.DDLDep.SelectedValue,
                                                           Session("Default_TeamNo"),
                                                           Me.DDLPlan.SelectedValue,
                                                           3, , 0, , , , 2, , ":"), "不區分")

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

    End Sub

    Private Sub GetProviesPlan()
        Dim SQLstr As String
        Dim i As Integer
        Dim oDT As DataTable
        ' Uses the current working year, the chosen department and GetFlag 2, so child codes of
        ' carried-over plans count too.
        SQLstr = GetLastPlanCodeSQL(0, Me.DDLDep.SelectedValue, , , , , 0, , , , 2)
        oDT = GetDbTable(SQLstr, Nothing)
        ' Each result row is appended to the plan list, passing column 0 and then column 1 to
        ' AddItem.
        For i = 0 To oDT.Rows.Count - 1
            AddItem(DDLPlan.Items, oDT.Rows(i).Item(0), oDT.Rows(i).Item(1))
        Next
    End Sub

    ''' <summary>
    ''' Returns SQL listing plan codes tied to budget rows of the working year whose outlay year is
    ''' zero or earlier than the budget year. GetFlag picks the levels returned: 0 adds no level
    ''' filter, 1 keeps codes without a child (or, with FullNameFlag, codes with a parent), and 2
    ''' also returns codes whose child matches the filters.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL(
            Optional WorkYear As Integer = 0,
            Optional ByVal DepCode As String = Nothing,
            Optional ByVal TeamKind As String = Nothing,
            Optional ByVal OutlayCode As String = Nothing,
            Optional ByVal LevelStr As String = Nothing,
            Optional ByVal DateStr As String = Nothing,
            Optional ByVal oulYear As Integer = 0,
            Optional ByVal Code As String = Nothing,
            Optional ByVal SelectField As String = Nothing,
            Optional ByVal Filter As String = Nothing,
            Optional ByVal GetFlag As Integer = 1,
            Optional ByVal FullNameFlag As Boolean = False,
            Optional ByVal JoinCodeFlag As String = ":") As String

        Dim strSQL As String

        ' A SelectField that does not start with a comma replaces the whole select list; one that
        ' starts with a comma is appended as extra columns after Code and Name.
        If SelectField <> Nothing AndAlso SelectField.StartsWith(",") = False Then
            strSQL = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                strSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strSQL = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                ' For plan A01, version 110 and name X the Name is "A01 (110年度)X"; when a parent C
                ' exists, the parent's name and "－" come before X.
                strSQL &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                strSQL &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then
                strSQL &= SelectField
            End If
        End If
        ' A budget row with an empty plan code or outlay year 0 matches every plan or every
        ' version, and plans otherwise match by code prefix.
        strSQL &= " FROM bgtBudget W JOIN codPlanCode A ON (W.bgtOutlayYear=0 or W.bgtOutlayYear=A.codCodeVer) AND (W.bgtPlanCode='' or  W.bgtPlanCode Like A.plnPlanCode+'%')     And (W.bgtOutlayYear <W.bgtYear)"
        If GetFlag > 0 Then
            ' B is any deeper code of the same version whose code starts with A's code followed by
            ' at least one more character.
            strSQL &= " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                ' A non-zero StrFun.atoi result is used as a minimum level; any other text is
                ' appended as written after A.plnLevel.
                If StrFun.atoi(LevelStr) <> 0 Then
                    strSQL = strSQL & " AND A.plnLevel >=" & StrFun.atoi(LevelStr) & " "
                Else
                    strSQL = strSQL & " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If

        If FullNameFlag Then
            ' C is the direct parent: same version, a prefix of A's code, and exactly one level
            ' up.
            strSQL &= " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If
        Dim strWhere As String = ""
        If JoinCodeFlag <> "" Then
            Dim intCodeVer As Integer = 0
            ' A version taken from a Code or OutlayCode that holds the join flag, such as
            ' "110:A01", overrides oulYear.
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intCodeVer = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                intCodeVer = StrFun.atoi(OutlayCode)
            End If
            If intCodeVer <> 0 Then oulYear = intCodeVer
        End If
        If WorkYear = 0 Then WorkYear = GetWorkCYear(DateStr)
        strWhere = " W.bgtYear=" & WorkYear & ""
        ' An outlay year (given, or taken from a version:code value) keeps only that code version.
        If oulYear <> 0 Then strWhere &= " AND A.codCodeVer=" & oulYear
        If DateStr <> Nothing Then
            Dim DateSt As String
            Dim DateEd As String
            ' A "d1,d2" value sets the start from d1 and the end from d2, while a single value
            ' sets both ends from itself; plans must be created by the end and not stopped before
            ' the start.
            If DateStr.IndexOf(",") >= 0 Then
                Dim Datestrs As String() = DateStr.Split(",")
                DateSt = StrToDate(Datestrs(0))
                DateEd = StrToDate(Datestrs(1), 31)
            Else
                DateSt = StrToDate(DateStr)
                DateEd = StrToDate(DateStr, 31)
            End If
            strWhere &= "  AND (ISNULL( A.plnCreateDate,'')<='" & DateEd & "' AND ( ISNULL( A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & DateSt & "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere &= " AND A.plnPlanCode Like '" & Code.Split(JoinCodeFlag)(1) & "' "
            Else
                strWhere &= " AND A.plnPlanCode Like '" & Code & "' "
            End If
        End If

        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                strWhere = strWhere & " AND A.plnLevel >=" & StrFun.atoi(LevelStr) & " "
            Else
                strWhere = strWhere & " AND A.plnLevel " & LevelStr & " "
            End If
        End If

        If DepCode <> Nothing Then
            ' An empty or null budget department falls back to the budget's work unit number.
            strWhere &= " AND (IsNull(NullIF(W.bgtDepCode,''),W.bgtWorkUnitNo)='" & DepCode & "')"
        End If

        If OutlayCode <> Nothing Then
            ' Budget rows with no outlay code match any outlay.
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere &= " AND (W.bgtOutlayCode='' OR W.bgtOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1) & "')"
            Else
                strWhere &= " AND (W.bgtOutlayCode='' OR W.bgtOutlayCode Like '" & OutlayCode & "')"
            End If

        End If

        If Filter <> Nothing Then
            ' Filter is appended verbatim as one more condition.
            strWhere &= " AND " & Filter
        End If
        If strWhere <> Nothing Then
            strSQL &= " WHERE (" & strWhere & ")"
        Else
            strSQL &= " WHERE 1=1 "
        End If
        If GetFlag = 2 Then
            ' The OR repeats the same conditions with " A." turned into " B.", so a plan also
            ' comes back when one of its child codes matches. Only references preceded by a space
            ' change, for example "W.bgtYear=113 AND A.codCodeVer=110" becomes "W.bgtYear=113 AND
            ' B.codCodeVer=110".
            strSQL &= " OR (" & strWhere.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            ' With GetFlag 1 only codes that have no child remain; with FullNameFlag, a code that
            ' has a parent is kept even if it has children.
            If FullNameFlag Then
                strSQL &= " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                strSQL &= " AND B.plnPlanCode IS NULL"
            End If

        End If
        Return strSQL

    End Function

End Class
