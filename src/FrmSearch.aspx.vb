' Serves a search dialog. On first load it fills the drop-down lists for budget and work units,
' account kind, budget source, business unit, plan and outlay, all keyed on the session's default
' year. Changing the plan reloads the outlay list for that plan. The shared FindWhere turns the
' dialog's URL-encoded choices into a WHERE fragment on the opener's table M. Main-row conditions
' go in directly; line conditions go into one Exists subquery on the visa table picked by
' stageflag.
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
        ' If(…, "") turns a missing query key, which comes back as Nothing, into "".
        strModFlag = If(Request.QueryString("mod"), "")
        ''取得預設年月
        intDefYear = Session("Default_Year")
        ''取得每筆預設時間
        strLoadDate = intDefYear + 1911 & "/" & Format(Date.Today.Date, "MM/dd")

        ''取得單據所處流程關卡標誌
        strStageFlag = If(Request.QueryString("stageflag"), "")

        ''取得登入人員所屬大單位
        strDefDepNo = Session("Default_UnitNo")

        ' Lists are filled only on the first request, so a postback keeps the user's selections.
        If IsPostBack = False Then
            ' In mode 2 every unit is listed with a "......" entry. Otherwise the list is filtered
            ' by the default unit number and gets no "......" text.
            If strModFlag = "2" Then '修改模式,列出全部
                WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(, , , strLoadDate), "......")
            Else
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
            Dim oulary() As String = DDLOul.SelectedValue.Split(":")
            ' Only a value with exactly one colon sets both parts; otherwise both stay Nothing.
            If UBound(oulary) = 1 Then
                strCodeVer = Val(oulary(0)) : strOulCode = oulary(1)
            End If
            ' Each outlay code is built as "version:outlay code", the shape FindWhere splits on
            ' ":".
            WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT( _
                                 " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", strCodeVer, _
                                                                  DDLBgtDep.SelectedValue, strOulCode, Nothing, Nothing, Nothing, ":", False, 2, Nothing, Nothing, True), "......", , )

        End If
    End Sub

#Region "最細更新事件"
    Protected Sub DDLPlan_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        ' The outlays are reloaded for the chosen plan (every outlay of the year for "......").
        WebDDListFun.SetItems(DDLOul, _
                       DB.LSBAct.DAT.BasicData.GetOutlayDT(DDLPlan.SelectedValue, intDefYear, CStr(Date.Today), Nothing, Nothing, Nothing, Nothing, 0, ":", True, Nothing, Nothing), "......", , , False)

    End Sub
#End Region

#Region "查詢條件"
    ''' <summary>
    ''' The WHERE fragment, on the opener's main table aliased M, of what the dialog's OK hands the opener in its
    ''' TBFindSql: the chosen values by control ID, URL-encoded, with the stageflag the opener gave ("" when none
    ''' is chosen). Each value goes in as a quoted literal or a number; conditions on budget lines look into the
    ''' visa table of that stage.
    ''' </summary>
    Public Shared Function FindWhere(ByVal strFind As String) As String
        ' & "" turns Nothing into "" before parsing. A key that is absent comes back Nothing,
        ' which VB's <> treats as equal to "".
        Dim q As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(strFind & "")
        Dim strWhere As String = "", strVisa As String = ""
        ' When M.acmBgtUnitNo is null, the work unit is matched instead.
        If q("DDLBgtDep") <> "" Then strWhere &= " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)=" & SqlText(q("DDLBgtDep"))
        If q("DDLWorkDep") <> "" Then strWhere &= " And M.acmWorkUnitNo=" & SqlText(q("DDLWorkDep"))
        ' Val keeps the value numeric; text with no leading digits becomes 0.
        If q("DDLMonth") <> "" Then strWhere &= " And M.acmMonth=" & CInt(Val(q("DDLMonth")))
        ' The % on both sides matches the typed text anywhere in the field.
        If q("TBStaff") <> "" Then strWhere &= " And M.acmWorkUserNo Like " & SqlText("%" & q("TBStaff") & "%")
        If q("TBMemo") <> "" Then strWhere &= " And M.acmMemo Like " & SqlText("%" & q("TBMemo") & "%")
        ' "1,200" is written as 1200; text that is not a number adds no condition.
        If SqlNum(q("TBMoney")) <> "" Then strWhere &= " And M.acmMoney=" & SqlNum(q("TBMoney"))
        If q("DDLAccKind") <> "" Then strVisa &= " And P.ackCode=" & SqlText(q("DDLAccKind"))
        If q("DDLBgtSource") <> "" Then strVisa &= " And P.bgsCode=" & SqlText(q("DDLBgtSource"))
        If q("DDLWorkUnit") <> "" Then strVisa &= " And P.bizCode=" & SqlText(q("DDLWorkUnit"))
        If q("DDLPlan") <> "" Then strVisa &= " And V.acvPlanCode=" & SqlText(q("DDLPlan"))
        Dim oulary() As String = (q("DDLOul") & "").Split(":")
        ' "3:5101" adds V.codCodeVer=3 And V.oulOutlayCode='5101'. A value with no colon, such as
        ' "", is skipped.
        If UBound(oulary) = 1 Then strVisa &= " And V.codCodeVer=" & CInt(Val(oulary(0))) & " And V.oulOutlayCode=" & SqlText(oulary(1))
        If q("TBAcvMemo") <> "" Then strVisa &= " And V.acvMemo Like " & SqlText("%" & q("TBAcvMemo") & "%")
        If SqlNum(q("TBacvMoney")) <> "" Then strVisa &= " And V.acvMoney=" & SqlNum(q("TBacvMoney"))
        If strVisa <> "" Then
            ' Stageflag "1", "2" and "P" pick their own tables; any other value, "" included, uses
            ' actVisa.
            Dim strTable As String = If(q("stageflag") = "1", "actVisa1", If(q("stageflag") = "2", "actVisa2", If(q("stageflag") = "P", "actPayVisa", "actVisa")))
            ' With Exists, a main row matches if any one of its lines matches, and never appears
            ' twice. A line with no codPlan row stays in the join but fails any P condition.
            strWhere &= " And Exists (Select * From " & strTable & " V Left Join codPlan P On P.plnYear=V.acmYear And P.plnCode=V.acvPlanCode" & _
                        " Where V.acmYear=M.acmYear And V.acmNo=M.acmNo" & strVisa & ")"
        End If
        ' Every condition starts with " And", so the caller appends this after its own condition;
        ' it returns "" when nothing is chosen.
        Return strWhere
    End Function

    Private Shared Function SqlText(ByVal strVal As String) As String
        ' Doubling quotes keeps the text one literal: a'b becomes 'a''b'.
        Return "'" & Replace(strVal, "'", "''") & "'"
    End Function

    ' A money as a number (thousands separators dropped); "" when it is none.
    Private Shared Function SqlNum(ByVal strVal As String) As String
        Dim decVal As Decimal
        ' Commas are stripped first because Float style does not accept thousands separators. The
        ' invariant culture fixes "." as the decimal point, so "1,200.5" gives "1200.5".
        If Decimal.TryParse(Replace(strVal & "", ",", ""), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, decVal) Then Return decVal.ToString(Globalization.CultureInfo.InvariantCulture)
        Return ""
    End Function
#End Region
End Class
