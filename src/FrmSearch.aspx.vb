Imports System.Data.SqlClient
Imports ToolsFun
Imports DB.BasicData.DAT

Partial Class FrmSearch
    Inherits System.Web.UI.Page

    Dim strModFlag As String '1-新增 2-修改 3-查詢
    Dim intDefYear As Integer 'Default year
    Dim intDefMonth As Integer 'Default month
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Public strStageFlag As String
    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String
    Dim strLoadDate As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing parameter becomes an empty string, so the comparisons below never see Nothing.
        strModFlag = If(Request.QueryString("mod"), "")
        ''取得預設年月
        intDefYear = Session("Default_Year")
        ''取得每筆預設時間
        strLoadDate = intDefYear + 1911 & "/" & Format(Date.Today.Date, "MM/dd")

        ''取得單據所處流程關卡標誌
        strStageFlag = If(Request.QueryString("stageflag"), "")

        ''取得登入人員所屬大單位
        strDefDepNo = Session("Default_UnitNo")

        ' Lists are built only on the first request. Postbacks keep their items and selections
        ' from ViewState.
        If IsPostBack = False Then
            If strModFlag = "2" Then '修改模式,列出全部
                WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(, , , strLoadDate), "......")
            Else
                ' Other modes list only the login user's unit.
                WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(, strDefDepNo, , strLoadDate))
            End If
            WebDDListFun.SetItems(DDLWorkDep, BasicDataDT.GetDepDT(, , , strLoadDate), "......")

            '預算科目種類
            WebDDListFun.SetItems(DDLAccKind, BasicDataDT.GetAccKindDT(), "......")
            '預算來源
            WebDDListFun.SetItems(DDLBgtSource, BasicDataDT.GetBgtSourceDT(, intDefYear), "......")
            '業務單位
            WebDDListFun.SetItems(DDLWorkUnit, BasicDataDT.GetBizNameDT("", intDefYear), "......")
            '計畫代號
            WebDDListFun.SetItems(DDLPlan, BasicDataDT.GetPlanDT("", intDefYear, , , 1), "......")
            '用途別科目
            Dim strCodeVer, strOulCode As String
            ' On first load DDLOul has no items yet, so SelectedValue is empty, the split yields
            ' one element, and both filter values stay Nothing.
            Dim oulary() As String = DDLOul.SelectedValue.Split(":")
            ' Values have the form "version:code", so "03:A1" gives version "3" (through Val) and
            ' code "A1". Anything without exactly one colon leaves both unset.
            If UBound(oulary) = 1 Then
                strCodeVer = Val(oulary(0)) : strOulCode = oulary(1)
            End If
            ' This list is filtered by the department chosen in DDLBgtDep, so DDLBgtDep must be
            ' filled first.
            WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT( _
                                 " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", strCodeVer, _
                                                                  DDLBgtDep.SelectedValue, strOulCode, Nothing, Nothing, Nothing, ":", False, 2, Nothing, Nothing, True), "......", , )

        End If
    End Sub

#Region "最細更新事件"
    Protected Sub DDLPlan_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        Dim strCodeVer, strOulCode As String
        ' The current outlay selection is reused as the filter for the reloaded list.
        Dim oulary() As String = DDLOul.SelectedValue.Split(":")
        If UBound(oulary) = 1 Then
            strCodeVer = Val(oulary(0)) : strOulCode = oulary(1)
        End If
        WebDDListFun.SetItems(DDLOul, _
                       DB.LSBAct.DAT.BasicData.GetOutlayDT(Nothing, intDefYear, CStr(Date.Today), strOulCode, strCodeVer, Nothing, Nothing, 0, ":", True, Nothing, Nothing), "......", , , False)

    End Sub
#End Region
End Class
