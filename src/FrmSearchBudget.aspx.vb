' Fills the search page's filter drop-downs on the first request, using defaults that the session
' supplies on every request. Most lists are filtered by the session's default year or today's
' date. The code-keyed lists lead with "All", and the department and outlay lists lead with
' "Please select". The outlay list is refilled whenever the plan selection changes, filtered by
' the outlay entry that is currently selected.
Imports InformationSecurityDefenseFramework20
Imports System
Imports System.Data.SqlClient
Imports DB.Base.BIZ
Imports ToolsFun


Public Class FrmSearchBudget
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These are read from the session on every load, so postback handlers, which run after
    ''' Page_Load, also see them.
    ''' </summary>
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim BindFlag As Boolean = False '绑定标记

    Dim strAddYear, strAddNo As String
    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        intDefYear = Session.Item("Default_Year")
        intDefMonth = Session.Item("Default_Month")
        strDefDepNo = Session.Item("Default_UnitNo")
        strDefUserNo = Session.Item("Default_UserNo")
        strDefUserName = Session.Item("Default_UserName")
        strDefDepName = Session.Item("Default_UnitName")
        strDefRankNo = Session.Item("Default_RankNo")

        ' Lists are filled only on the first request; on postbacks, view state keeps their items
        ' and the user's selections.
        If Not IsPostBack Then
            WebDDListFun.SetItems(DDLAccKind _
                                  , DB.BasicData.DAT.BasicDataDT.GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing) _
                                  , Wording.All, Nothing, False, True)
            WebDDListFun.SetItems(DDLBgtSource _
                                  , DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, ":", Nothing, Nothing) _
                                  , Wording.All, Nothing, False, True)
            WebDDListFun.SetItems(DDLWorkUnit _
                                  , DB.BasicData.DAT.BasicDataDT.GetBizNameDT("", intDefYear, Nothing, Nothing, Nothing, ":", Nothing, Nothing) _
                    , Wording.All, Nothing, False, True)
            WebDDListFun.SetItems(DDLPlan _
                                , DB.BasicData.DAT.BasicDataDT.GetPlanDT("", intDefYear, Nothing, Nothing, 1, Nothing, ":", False, Nothing, Nothing, Nothing, "codPlanCode") _
                                , Wording.All, Nothing, False, True)
            WebDDListFun.SetItems(DDLBgtDep _
                                  , DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, DateTime.Today, 0, False, Nothing, Nothing) _
                                  , Wording.PleaseSelect, Nothing, False, False)
            WebDDListFun.SetItems(DDLWorkDep _
                                  , DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, DateTime.Today, 0, False, Nothing, Nothing) _
                                  , Wording.PleaseSelect, Nothing, False, False)
            ' Outlay values are stored as "number:name". With exactly two parts, such as
            ' "012:Travel", Val turns "012" into 12, stored as "12", and "Travel" becomes the name
            ' filter. Any other shape leaves both filters Nothing.
            Dim strTmpSet As String() = DDLOul.SelectedValue.Split(":")
            Dim strTmpOulNo As String
            Dim strTmpOulName As String
            If UBound(strTmpSet) = 1 Then
                strTmpOulNo = Val(strTmpSet(0))
                strTmpOulName = strTmpSet(1)
            End If
            ' The outlay list is filled last. Its own current selection has already been read
            ' above and is passed in as the filter.
            WebDDListFun.SetItems(DDLOul _
                                    , DB.LSBAct.DAT.BasicData.GetOutlayDT(Nothing, intDefYear, DateTime.Today, strTmpOulName, strTmpOulNo, Nothing, Nothing, 0, ":", True, Nothing, Nothing) _
                                    , Wording.PleaseSelect, Nothing, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the outlay list with the same number:name parsing as Page_Load. Only the current
    ''' outlay selection and the default year filter it; the chosen plan's value is not passed to
    ''' the query.
    ''' </summary>
    Private Sub DDLPlan_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        Dim strTmpSet As String() = DDLOul.SelectedValue.Split(":")
        Dim strTmpOulNo As String
        Dim strTmpOulName As String
        If UBound(strTmpSet) = 1 Then
            strTmpOulNo = Val(strTmpSet(0))
            strTmpOulName = strTmpSet(1)
        End If
        WebDDListFun.SetItems(DDLOul _
                            , DB.LSBAct.DAT.BasicData.GetOutlayDT(Nothing, intDefYear, DateTime.Today, strTmpOulName, strTmpOulNo, Nothing, Nothing, 0, ":", True, Nothing, Nothing) _
                            , Wording.PleaseSelect, Nothing, False, False)
    End Sub

    Private Sub BtnOK_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.ServerClick

    End Sub
End Class
